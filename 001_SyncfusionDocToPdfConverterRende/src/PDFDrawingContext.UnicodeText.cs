/*
 * Draws text runs into the PDF graphics. Text is split into runs by character class so that each
 * run gets a suitable font, position and direction. DrawChineseText divides its text with
 * IsUnicodeText and passes the other runs to DrawUnicodeText, which splits again at character code
 * 255. Bidi formats go to DrawUnicodeBidiText instead. Each drawn run moves its local bounds.X
 * right by its measured width, so runs follow each other in the order they are flushed. The
 * remaining helpers work out the translation and rotation for vertical text from the currTextRange
 * field, and clamp or snap clip rectangles without touching shared state.
 */
using System;
using System.Linq;
using Syncfusion.DocIO.DLS.Rendering;
using System.Drawing;
using System.Drawing.Drawing2D;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocXToPdfConverter;
using Syncfusion.Pdf.Graphics;
using Syncfusion.Pdf;
using DLS = Syncfusion.DocIO.DLS;
using Syncfusion.Pdf.Tagging;
using Syncfusion.Pdf.Barcode;
using Syncfusion.OfficeChartToImageConverter;
using Syncfusion.Pdf.Interactive;
using Syncfusion.Layouting;
using Syncfusion.Calculate;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    /// <summary>
    /// Class provide the implementations of document layouter and manage state of graphics which needs to update to pdf graphics
    /// </summary>
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region Helper methods
        /// <summary>
        /// Draw string based on character spacing.
        /// </summary>
        /// <param name="font">The font.</param>
        /// <param name="textBrush">The text brush.</param>
        /// <param name="bounds">The bounds.</param>
        /// <param name="text">The text.</param>
        /// <param name="format">The format.</param>
        /// <param name="charFormat">The char format.</param>
        public void DrawStringBasedOnCharSpacing(Font font, Brush textBrush, RectangleF bounds, string text, StringFormat format, WCharacterFormat charFormat)
        {
            // Sums the width of each character measured on its own, so kerning between pairs is
            // not included in the total.
            float totalCharWidth = 0;
            foreach (char c in text)
            {
                totalCharWidth += MeasureString(c.ToString(), font, format).Width;
            }
            // The slack left in bounds.Width is spread as one equal gap after each character. For
            // example, a width of 100, measured characters totalling 80 and 4 characters give a
            // gap of 5. A negative result means the text is wider than the bounds. With empty text
            // this division is by zero, but the loop below then draws nothing.
            float width = (bounds.Width - totalCharWidth) / text.Length;
            // Despite its name, this is the running horizontal offset from bounds.X, not a
            // vertical position.
            float top = 0;
            foreach (char c in text)
            {               
                float size = MeasureString(c.ToString(), font, format).Width;
                // A new PDF font, brush and string format are built for every character; all three
                // depend only on the arguments, so each pass builds the same values.
                PdfFont pdffont = new PdfTrueTypeFont(font);
                PdfBrush brush = new PdfSolidBrush(GetTextColor(charFormat));
                PdfStringFormat stringFormat = PDFGraphics.ConvertFormat(format);
                // This is true while the running offset is not negative. A negative gap can only
                // make the offset negative once it exceeds a character's width.
                if (bounds.X <= (bounds.X + top))
                {
                    PDFGraphics.DrawString(c.ToString(), pdffont, brush, new RectangleF(bounds.X + top, bounds.Y, size, bounds.Height), stringFormat, true);
                    // The gap is filled with a space in its own rectangle only when there is
                    // positive slack to distribute.
                    if (width > 0)
                    {
                        PDFGraphics.DrawString(" ", pdffont, brush, new RectangleF(bounds.X + top + size, bounds.Y, width, bounds.Height), stringFormat, true);
                    }
                }
                else
                {
                    // With a negative offset, the character is drawn at the left edge of the
                    // bounds instead of before it.
                    PDFGraphics.DrawString(c.ToString(), pdffont, brush, new RectangleF(bounds.X, bounds.Y, size, bounds.Height), stringFormat, true);
                }
                // Continuing the example above, with characters 20 wide and a gap of 5, the next
                // character starts 25 further right.
                top += size + width;
            }
        }
        /// <summary>
        /// Acts only when the current text range has layout info marked as vertical text; otherwise
        /// the ref outputs are left as the caller passed them. It picks an angle of 90 or 270
        /// degrees and a translation derived from the owner's bounds. When isNeedToScale is false,
        /// it also applies both to PDFGraphics, translating first and then rotating. When
        /// isNeedToScale is true, the caller receives the values and applies them itself. Owners
        /// that are neither a table cell, a text box nor a shape change nothing.
        /// </summary>
        private void TransformGraphicsPosition(LayoutedWidget ltWidget, bool isNeedToScale, ref PointF translatePoints, ref float rotationAngle)
        {
            if (currTextRange != null && currTextRange.m_layoutInfo != null && currTextRange.m_layoutInfo.IsVerticalText)
            {
                WParagraph para = currTextRange.OwnerParagraph;
                // Falls back to searching for the owning paragraph when the direct OwnerParagraph
                // link is null.
                if (para == null)
                    para = currTextRange.GetOwnerParagraph();
                Entity owner = para.GetOwnerEntity();
                if (para.IsInCell)
                {
                    WTableCell cell = para.GetOwnerEntity() as WTableCell;
                    // Uses the bounds of the layouted cell's owner widget; if no ancestor cell
                    // widget is found, no transform is set.
                    LayoutedWidget ltCell = GetOwnerCellLayoutedWidget(ltWidget);
                    if (ltCell != null)
                    {
                        RectangleF bounds = ltCell.Owner.Bounds;
                        // In cells, only VerticalBottomToTop selects 90 degrees; every other
                        // direction, including VerticalFarEast, takes the 270-degree branch.
                        if (cell.CellFormat.TextDirection == DLS.TextDirection.VerticalBottomToTop)
                        {
                            // Example: owner bounds with X=10, Y=20 and Width=30 give a
                            // translation of (60, 10) and a rotation of 90.
                            translatePoints = new PointF(bounds.X + bounds.Y + bounds.Width, bounds.Y - bounds.X);
                            rotationAngle = 90;
                            if (!isNeedToScale)
                            {
                                PDFGraphics.TranslateTransform(translatePoints.X, translatePoints.Y);
                                PDFGraphics.RotateTransform(rotationAngle);
                            }
                        }
                        else
                        {
                            // Example: owner bounds with X=10, Y=20 and Height=40 give a
                            // translation of (-10, 70) and a rotation of 270.
                            translatePoints = new PointF(bounds.X - bounds.Y, bounds.X + bounds.Y + bounds.Height);
                            rotationAngle = 270;
                            if (!isNeedToScale)
                            {
                                PDFGraphics.TranslateTransform(translatePoints.X, translatePoints.Y);
                                PDFGraphics.RotateTransform(rotationAngle);
                            }
                        }
                    }
                }
                else
                {
                    if (owner is WTextBox)
                    {
                        WTextBox txtbox = owner as WTextBox;
                        // The laid-out content height and the box's layout height give the shift
                        // for the text's vertical alignment. That shift is subtracted from the
                        // 90-degree origin and added to the 270-degree one.
                        float ownerHeight = GetLayoutedTextBoxContentHeight(ltWidget);
                        float width = this.GetWidthToShiftVerticalText(txtbox.TextBoxFormat.TextVerticalAlignment, ownerHeight, txtbox.TextLayoutingBounds.Height);
                        // In text boxes and shapes, VerticalFarEast shares the 90-degree branch
                        // with VerticalBottomToTop, unlike in the cell branch above.
                        if (txtbox.TextBoxFormat.TextDirection == DLS.TextDirection.VerticalBottomToTop ||
                            txtbox.TextBoxFormat.TextDirection == DLS.TextDirection.VerticalFarEast)
                        {
                            // The 90-degree origin here uses the layout Height, while the
                            // 270-degree origin below uses the Width; the cell branch uses them
                            // the other way round.
                            translatePoints = new PointF(txtbox.TextLayoutingBounds.X + txtbox.TextLayoutingBounds.Y + txtbox.TextLayoutingBounds.Height - width, txtbox.TextLayoutingBounds.Y - txtbox.TextLayoutingBounds.X);
                            rotationAngle = 90;
                            if (!isNeedToScale)
                            {
                                PDFGraphics.TranslateTransform(txtbox.TextLayoutingBounds.X + txtbox.TextLayoutingBounds.Y + txtbox.TextLayoutingBounds.Height - width, txtbox.TextLayoutingBounds.Y - txtbox.TextLayoutingBounds.X);
                                PDFGraphics.RotateTransform(90);
                            }
                        }
                        else
                        {
                            translatePoints = new PointF(txtbox.TextLayoutingBounds.X - txtbox.TextLayoutingBounds.Y + width, txtbox.TextLayoutingBounds.X + txtbox.TextLayoutingBounds.Y + txtbox.TextLayoutingBounds.Width);
                            rotationAngle = 270;
                            if (!isNeedToScale)
                            {
                                PDFGraphics.TranslateTransform(txtbox.TextLayoutingBounds.X - txtbox.TextLayoutingBounds.Y + width, txtbox.TextLayoutingBounds.X + txtbox.TextLayoutingBounds.Y + txtbox.TextLayoutingBounds.Width);
                                PDFGraphics.RotateTransform(270);
                            }
                        }
                    }
                    else if (owner is DLS.Shape)
                    {
                        // Shapes follow the same formulas as text boxes, but with no
                        // vertical-alignment shift.
                        DLS.Shape shape = owner as DLS.Shape;
                        if (shape.TextFrame.TextDirection == DLS.TextDirection.VerticalBottomToTop ||
                            shape.TextFrame.TextDirection == DLS.TextDirection.VerticalFarEast)
                        {
                            translatePoints = new PointF(shape.TextLayoutingBounds.X + shape.TextLayoutingBounds.Y + shape.TextLayoutingBounds.Height, shape.TextLayoutingBounds.Y - shape.TextLayoutingBounds.X);
                            rotationAngle = 90;
                            if (!isNeedToScale)
                            {
                                PDFGraphics.TranslateTransform(shape.TextLayoutingBounds.X + shape.TextLayoutingBounds.Y + shape.TextLayoutingBounds.Height, shape.TextLayoutingBounds.Y - shape.TextLayoutingBounds.X);
                                PDFGraphics.RotateTransform(90);
                            }
                        }
                        else
                        {
                            translatePoints = new PointF(shape.TextLayoutingBounds.X - shape.TextLayoutingBounds.Y, shape.TextLayoutingBounds.Width + shape.TextLayoutingBounds.X + shape.TextLayoutingBounds.Y);
                            rotationAngle = 270;
                            if (!isNeedToScale)
                            {
                                PDFGraphics.TranslateTransform(shape.TextLayoutingBounds.X - shape.TextLayoutingBounds.Y, shape.TextLayoutingBounds.Width + shape.TextLayoutingBounds.X + shape.TextLayoutingBounds.Y);
                                PDFGraphics.RotateTransform(270);
                            }
                        }
                    }
                }
            }
        }
        /// <summary>
        /// Walks up from the widget's parent, skipping the widget itself, to the first ancestor
        /// whose widget is a WTableCell or a SplitWidgetContainer wrapping one. Returns null if the
        /// root is passed without a match.
        /// </summary>
        private LayoutedWidget GetOwnerCellLayoutedWidget(LayoutedWidget ltWidget)
        {
            LayoutedWidget ltCell = null;
            while (ltWidget != null)
            {
                ltWidget = ltWidget.Owner;
                if (ltWidget != null && ((ltWidget.Widget is SplitWidgetContainer && (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer is WTableCell) || ltWidget.Widget is WTableCell))
                    break;
            }
            // The loop ends either on a match or on null, so this test sorts the two cases before
            // the match is returned.
            if (ltWidget != null)
            {
                if ((ltWidget.Widget is SplitWidgetContainer && (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer is WTableCell) || ltWidget.Widget is WTableCell)
                    ltCell = ltWidget;
            }
            return ltCell;
        }

        /// <summary>
        /// Climbs to the nearest layouted WTextBody, which can be ltWidget itself. If that body's
        /// owner is a text box, the result is the body's height plus the top and bottom internal
        /// margins, minus half the line width. For example, 100 + 3.6 + 3.6 - 0.5 = 106.7 for a
        /// line width of 1. Otherwise the result is 0.
        /// </summary>
        private float GetLayoutedTextBoxContentHeight(LayoutedWidget ltWidget)
        {
            while (ltWidget != null && !(ltWidget.Widget is WTextBody))
                ltWidget = ltWidget.Owner;
            if (ltWidget.Owner != null && ltWidget.Owner.Widget is WTextBox)
            {
                WTextBox txtbox = ltWidget.Owner.Widget as WTextBox;
                return (ltWidget.Bounds.Height + txtbox.TextBoxFormat.InternalMargin.Top + txtbox.TextBoxFormat.InternalMargin.Bottom - txtbox.TextBoxFormat.LineWidth / 2);
            }
            return 0;
        }

        /// <summary>
        /// Returns how far content must move to honour the alignment. Center gives half the free
        /// space and Bottom gives all of it; Top and any other value give 0. Example: a height of
        /// 100 with content of 60 gives 20 for Center and 40 for Bottom.
        /// </summary>
        private float GetWidthToShiftVerticalText(VerticalAlignment verticalAlignment, float cellLayoutedHeight, float cellHeight)
        {
            float width = 0.0f;
            switch (verticalAlignment)
            {
                case VerticalAlignment.Center:
                    width = (cellHeight - cellLayoutedHeight) / 2;
                    break;
                case VerticalAlignment.Bottom:
                    width = cellHeight - cellLayoutedHeight;
                    break;
            }
            // Content taller than the available height would give a negative shift, so the result
            // is clamped to 0.
            if (width < 0)
                width = 0;
            return width;
        }

        /// <summary>
        /// Gets the clip bounds.
        /// </summary>
        /// <param name="bounds">The bounds.</param>
        /// <param name="clipWidth">Width of the clip.</param>
        /// <param name="clipTop">The clip top.</param>
        /// <returns></returns>
        internal RectangleF GetClipBounds(RectangleF bounds, float clipWidth, float clipTop)
        {
            // Y starts at bounds.Y + clipTop, and the height computed later shrinks by that
            // offset, so clipTop only trims the top of the clip.
            float x = bounds.X;
            float y = bounds.Y + clipTop;
            // Remainders of 0.02 or less after rounding to two decimals count as already on the
            // grid. Example: x=10 has a remainder of 0.25, so val=9.75, which is an exact
            // multiple, and x becomes 9.75.
            if (x % 0.75 != 0 && ((Math.Round(x % 0.75, 2)) > 0.02))
            {
                float val = (float)(x - (Math.Round(x % 0.75, 2)));
                // When rounding to two decimals leaves val still off the grid by 0.03 or more, a
                // further 0.75 is subtracted, so x ends below the nearest multiple rather than
                // above it.
                if (val % 0.75 < 0.03)
                    x = (float)(Math.Round(x - (Math.Round((x % 0.75), 2)), 2));
                else
                    x = (float)(Math.Round(x - Math.Round(x % 0.75, 2) - 0.75, 2));
            }
            if (y % 0.75 != 0 && ((Math.Round(y % 0.75, 2)) > 0.02))
            {
                float val = (float)(y - (Math.Round(y % 0.75, 2)));
                if (val % 0.75 < 0.03)
                    y = (float)(Math.Round(y - (Math.Round((y % 0.75), 2)), 2));
                else
                    y = (float)(Math.Round(y - Math.Round(y % 0.75, 2) - 0.75, 2));
            }
            // Example: x snapped from 10 to 9.75 widens a clipWidth of 50 to 50.25, so the right
            // edge stays at 60.
            clipWidth = clipWidth + bounds.X - x;
            float height = bounds.Height + bounds.Y - y;
            RectangleF newBounds = new RectangleF(x, y, clipWidth, height);
            return newBounds;
        }
        /// <summary>
        /// Updates the clip bounds.
        /// </summary>
        /// <param name="clipBounds">The clip bounds.</param>
        /// <param name="ownerClipBounds">The owner clip bounds.</param>
        /// <returns></returns>
        private RectangleF UpdateClipBounds(RectangleF clipBounds, RectangleF ownerClipBounds)
        {
            if (ownerClipBounds.X > clipBounds.X)
                clipBounds.X = ownerClipBounds.X;
            if (ownerClipBounds.Y > clipBounds.Y)
                clipBounds.Y = ownerClipBounds.Y;
            if (ownerClipBounds.X + ownerClipBounds.Width < clipBounds.X + clipBounds.Width)
                clipBounds.Width = (ownerClipBounds.X + ownerClipBounds.Width) - clipBounds.X;
            if (ownerClipBounds.Y + ownerClipBounds.Height < clipBounds.Y + clipBounds.Height)
                clipBounds.Height = (ownerClipBounds.Y + ownerClipBounds.Height) - clipBounds.Y;

            // A clip wholly past the owner's far edge would get a negative size, which is clamped
            // to 0.
            clipBounds.Width = clipBounds.Width < 0 ? 0 : clipBounds.Width;
            clipBounds.Height = clipBounds.Height < 0 ? 0 : clipBounds.Height;
            return clipBounds;
        }

        /// <summary>
        /// Unlike UpdateClipBounds, moving the top edge down also reduces Height by the same
        /// amount, so the bottom edge stays where it was before it is compared with the owner's
        /// bottom. X is moved without changing Width. Example: a clip with Y=0 and Height=100
        /// inside an owner with Y=20 and Height=50 becomes Y=20 and Height=80, and is then cut to
        /// 50.
        /// </summary>
        internal RectangleF UpdateClipBoundsBasedOnOwner(RectangleF clipBounds, RectangleF ownerClipBounds)
        {
            if (ownerClipBounds.X > clipBounds.X)
                clipBounds.X = ownerClipBounds.X;
            if (ownerClipBounds.Right < clipBounds.Right)
                clipBounds.Width = ownerClipBounds.Right - clipBounds.X;
            if (ownerClipBounds.Y > clipBounds.Y)
            {
                clipBounds.Height -= ownerClipBounds.Y - clipBounds.Y;
                clipBounds.Y = ownerClipBounds.Y;
            }
            if (ownerClipBounds.Bottom < clipBounds.Bottom)
                clipBounds.Height = ownerClipBounds.Bottom - clipBounds.Y;
            clipBounds.Width = clipBounds.Width < 0 ? 0 : clipBounds.Width;
            clipBounds.Height = clipBounds.Height < 0 ? 0 : clipBounds.Height;
            return clipBounds;
        }
        /// <summary>
        /// Expects ent to be a paragraph item whose paragraph lies in a table cell, and uses the
        /// cell's layout info as CellLayoutInfo. Returns the cell width minus the left and right
        /// padding plus margin, with each side reduced by twice the table's cell spacing when that
        /// spacing is positive.
        /// </summary>
        private float GetCellHeightForVerticalText(Entity ent)
        {
            WTableCell cell = (((ent as ParagraphItem).GetOwnerParagraph()) as WParagraph).OwnerTextBody as WTableCell;
            float cellSpacing = 0;
            if (cell.OwnerRow.OwnerTable.TableFormat.CellSpacing > 0)
                cellSpacing = (cell.OwnerRow.OwnerTable.TableFormat.CellSpacing) * 2;
            // Example: a width of 100 and a spacing of 2 (doubled to 4), with padding 5 and margin
            // 0 on each side, give side amounts of 1 each and a result of 98.
            float resultWidth = cell.Width;
            float leftMargin = (float)((cell.LayoutInfo as CellLayoutInfo).Paddings.Left + (cell.LayoutInfo as CellLayoutInfo).Margins.Left - cellSpacing);
            float rightMargin = (float)((cell.LayoutInfo as CellLayoutInfo).Paddings.Right + (cell.LayoutInfo as CellLayoutInfo).Margins.Right - cellSpacing);
            resultWidth = resultWidth - leftMargin - rightMargin;
            return resultWidth;
        }
        /// <summary>
        /// Draws the chinese text.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <param name="charFormat">The char format.</param>
        /// <param name="font">The font.</param>
        /// <param name="textBrush">The text brush.</param>
        /// <param name="bounds">The bounds.</param>
        /// <param name="format">The format.</param>
        private void DrawChineseText(string text, WCharacterFormat charFormat, Font font, Brush textBrush, RectangleF bounds, StringFormat format)
        {
            // With character spacing set, the whole text is drawn in one call: as small caps, or
            // spread across bounds.Width by DrawStringBasedOnCharSpacing. No font mixing is done
            // on this path.
            if (charFormat.CharacterSpacing != 0)
            {
                if (charFormat != null && charFormat.SmallCaps)
                    this.DrawSmallCapString(text, charFormat, bounds, font, format, textBrush, true);
                else
                {
                    // For subscript or superscript, the font size is divided by DEF_SCRIPT_FACTOR.
                    Font charFont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                    this.DrawStringBasedOnCharSpacing(charFont, textBrush, bounds, text, format, charFormat);
                }
            }
            else
            {
                char[] chars = text.ToCharArray();
                string unicodeTxt = null;
                string chineseTxt = null;
                Font useFont = font;
                // Only these three font names get a substitute font for the runs that
                // IsUnicodeText accepts; any other font leaves useFont equal to the original.
                if (useFont.Name == "Arial" || useFont.Name == "Times New Roman" || useFont.Name == "Trebuchet MS")
                    useFont = new Font("Arial Unicode MS", useFont.Size, useFont.Style);
                // font is replaced by GetDefaultFont's result before the names are compared, so
                // the mix decision uses that font and not the caller's font.
                font = GetDefaultFont(font, charFormat);
                float width = 0;
                float prevAscent = GetAscent(font);
                float curAscent = GetAscent(useFont);
                float topDiff = 0;
                float bottomDiff = 0;
                // Mixing happens only when the two fonts differ and the text as a whole passes
                // IsUnicodeText; otherwise the whole string goes to DrawUnicodeText.
                bool isNeedToMixFonts = font.Name != useFont.Name && IsUnicodeText(text);
                if (isNeedToMixFonts)
                {
                    // Lines up baselines: topDiff lowers the other runs when the substitute's
                    // ascent is taller, and bottomDiff raises chineseTxt runs when it is shorter.
                    // At most one of the two is non-zero; ascents of 9 and 11 give a topDiff of 2.
                    if (curAscent > prevAscent)
                        topDiff = curAscent - prevAscent;
                    if (prevAscent > curAscent)
                        bottomDiff = prevAscent - curAscent;
                    // Characters are grouped into alternating runs. unicodeTxt collects characters
                    // that fail IsUnicodeText and is drawn with font; chineseTxt collects those
                    // that pass and is drawn with useFont. When a character of the other kind
                    // arrives, the current run is measured, drawn and cleared, and bounds.X moves
                    // past it.
                    for (int i = 0; i < chars.Length; i++)
                    {
                        if (!IsUnicodeText(chars[i].ToString()))
                        {
                            unicodeTxt += chars[i];
                            if (chineseTxt != null)
                            {
                                // Width is measured with useFont, the same font the run is drawn
                                // with, so the next run starts where this one ends.
                                width = MeasureString(chineseTxt, useFont, format, charFormat, false, true).Width;
                                if (charFormat != null && charFormat.SmallCaps)
                                    this.DrawSmallCapString(chineseTxt, charFormat, new RectangleF(new PointF(bounds.X, bounds.Y - bottomDiff), bounds.Size), font, format, textBrush, false);
                                else
                                {
                                    Font charFont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(useFont.Name, useFont.Size / DEF_SCRIPT_FACTOR, useFont.Style) : useFont;
                                    PdfTrueTypeFont pdfFont = new PdfTrueTypeFont(charFont, true);
                                    PdfSolidBrush pdfBrush = new PdfSolidBrush(GetTextColor(charFormat));
                                    PdfStringFormat pdfFormat = PDFGraphics.ConvertFormat(format);
                                    // Drawn at a point built from bounds.X and the raised top; the
                                    // bounds' size is not passed through PDFDrawString.
                                    this.PDFDrawString(chineseTxt, pdfFont, pdfBrush, bounds.X, bounds.Y - bottomDiff, pdfFormat);
                                }
                                bounds.X += width;
                                chineseTxt = null;
                            }
                        }
                        else
                        {
                            chineseTxt += chars[i];
                            if (unicodeTxt != null)
                            {
                                width = MeasureString(unicodeTxt, font, format, charFormat, false, true).Width;
                                // The other runs are pushed down by topDiff and drawn in the full
                                // bounds rectangle through DrawUnicodeText.
                                this.DrawUnicodeText(unicodeTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y + topDiff, bounds.Width, bounds.Height), format);
                                bounds.X += width;
                                unicodeTxt = null;
                            }
                        }
                    }
                    // Each flush clears the other buffer, so after the loop at most one buffer
                    // holds text. Example: with "ab", then one accepted character, then "c", the
                    // runs are flushed in order and "c" is drawn here. Empty text leaves both
                    // buffers null, and nothing is drawn.
                    if (chineseTxt != null)
                    {
                        if (charFormat != null && charFormat.SmallCaps)
                            this.DrawSmallCapString(chineseTxt, charFormat, new RectangleF(new PointF(bounds.X, bounds.Y - bottomDiff), bounds.Size), font, format, textBrush, false);
                        else
                        {
                            Font charFont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(useFont.Name, useFont.Size / DEF_SCRIPT_FACTOR, useFont.Style) : useFont;
                            PdfTrueTypeFont pdfFont = new PdfTrueTypeFont(charFont, true);
                            PdfSolidBrush pdfBrush = new PdfSolidBrush(GetTextColor(charFormat));
                            PdfStringFormat pdfFormat = PDFGraphics.ConvertFormat(format);
                            this.PDFDrawString(chineseTxt, pdfFont, pdfBrush, bounds.X, bounds.Y - bottomDiff, pdfFormat);
                        }
                    }
                    else if (unicodeTxt != null)
                        this.DrawUnicodeText(unicodeTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y + topDiff, bounds.Width, bounds.Height), format);
                }
                else
                    this.DrawUnicodeText(text, charFormat, font, textBrush, bounds, format);
            }
        }
        /// <summary>
        /// Draws at a point by passing a zero-size rectangle whose origin is (x, y).
        /// </summary>
        void PDFDrawString(string text, PdfFont font, PdfBrush brush, float x, float y, PdfStringFormat stringFormat)
        {
            PDFGraphics.DrawString(text, font, brush, new RectangleF(x, y, 0, 0), stringFormat, true);
        }
        /// <summary>
        /// Functions used to handle unicode text in both bidi and non bidi format.
        /// </summary>
        /// <param name="text"></param>
        /// <param name="charFormat"></param>
        /// <param name="font"></param>
        /// <param name="textBrush"></param>
        /// <param name="bounds"></param>
        /// <param name="format"></param>
        private void DrawUnicodeText(string text, WCharacterFormat charFormat, Font font, Brush textBrush, RectangleF bounds, StringFormat format)
        {
            if (charFormat.Bidi)
            {
                this.DrawUnicodeBidiText(text, charFormat, font, textBrush, bounds, format);
            }
            else
            {
                char[] chars = text.ToCharArray();
                string nonBidiTxt = null;
                string bidiTxt = null;
                float width = 0;
                for (int i = 0; i < chars.Length; i++)
                {
                    // Codes below 255 go to nonBidiTxt, which is drawn through DrawUnicodeString
                    // in a rectangle exactly as wide as its measured width. Code 255 and above go
                    // to bidiTxt, which is drawn at a point through PDFDrawString.
                    if (chars[i] < 255)
                    {
                        nonBidiTxt += chars[i];
                        if (bidiTxt != null)
                        {
                            width = MeasureString(bidiTxt, font, format, charFormat, false, true).Width;
                            if (charFormat.SmallCaps)
                                this.DrawSmallCapString(bidiTxt, charFormat, bounds, font, format, textBrush, false);
                            else
                            {
                                Font charFont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                                // For bold Arial Narrow, non-breaking spaces are drawn as ordinary
                                // spaces.
                                if (charFont.Name == "Arial Narrow" && charFont.Style == FontStyle.Bold)
                                    bidiTxt = bidiTxt.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
                                PdfTrueTypeFont pdfFont = new PdfTrueTypeFont(charFont, true);
                                PdfSolidBrush pdfBrush = new PdfSolidBrush(GetTextColor(charFormat));
                                PdfStringFormat pdfFormat = PDFGraphics.ConvertFormat(format);
                                PDFDrawString(bidiTxt, pdfFont, pdfBrush, bounds.X, bounds.Y, pdfFormat);
                            }
                            bounds.X += width;
                            bidiTxt = null;
                        }
                    }
                    else
                    {
                        bidiTxt += chars[i];
                        if (nonBidiTxt != null)
                        {
                            width = MeasureString(nonBidiTxt, font, format, charFormat, false, true).Width;
                            this.DrawUnicodeString(nonBidiTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y, width, bounds.Height), format);
                            bounds.X += width;
                            nonBidiTxt = null;
                        }
                    }
                }
                // The last run is drawn without moving bounds.X, since nothing follows it.
                if (bidiTxt != null)
                {
                    if (charFormat.SmallCaps)
                        this.DrawSmallCapString(bidiTxt, charFormat, bounds, font, format, textBrush, false);
                    else
                    {
                        Font charFont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                        if (charFont.Name == "Arial Narrow" && charFont.Style == FontStyle.Bold)
                            bidiTxt = bidiTxt.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
                        PdfTrueTypeFont pdfFont = new PdfTrueTypeFont(charFont, true);
                        PdfSolidBrush pdfBrush = new PdfSolidBrush(GetTextColor(charFormat));
                        PdfStringFormat pdfFormat = PDFGraphics.ConvertFormat(format);
                        PDFDrawString(bidiTxt, pdfFont, pdfBrush, bounds.X, bounds.Y, pdfFormat);
                    }
                }
                else if (nonBidiTxt != null)
                {
                    width = MeasureString(nonBidiTxt, font, format, charFormat, false, true).Width;
                    this.DrawUnicodeString(nonBidiTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y, width, bounds.Height), format);
                }
            }
        }

        /// <summary>
        /// Walks the characters from last to first, so the run that ends the logical text is drawn
        /// leftmost. Each bidiTxt run is collected backwards and reversed before drawing, so its
        /// characters keep their stored order. Example: "AB1", where A and B are at or above code
        /// 255, draws "1" first and then "AB" to its right. DrawUnicodeString also marks every run
        /// right-to-left, because the format is bidi.
        /// </summary>
        private void DrawUnicodeBidiText(string text, WCharacterFormat charFormat, Font font, Brush textBrush, RectangleF bounds, StringFormat format)
        {
            char[] chars = text.ToCharArray();
            string nonBidiTxt = null;
            string bidiTxt = null;
            float width = 0;
            for (int i = chars.Length - 1; i >= 0; i--)
            {
                if (chars[i] < 255)
                {
                    nonBidiTxt += chars[i];
                    if (bidiTxt != null)
                    {
                        // Restores the run's stored character order before it is measured and
                        // drawn.
                        char[] array = bidiTxt.ToCharArray();
                        Array.Reverse(array);
                        bidiTxt = new string(array);
                        width = MeasureString(bidiTxt, font, format, charFormat, false, true).Width;
                        this.DrawUnicodeString(bidiTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y, width, bounds.Height), format);
                        bounds.X += width;
                        bidiTxt = null;
                    }
                }
                else
                {
                    bidiTxt += chars[i].ToString();
                    if (nonBidiTxt != null)
                    {
                        width = MeasureString(nonBidiTxt, font, format, charFormat, false, true).Width;
                        this.DrawUnicodeString(nonBidiTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y, width, bounds.Height), format);
                        bounds.X += width;
                        nonBidiTxt = null;
                    }
                }
            }
            // As in the forward split, only the buffer that was filled last can be non-null here.
            if (bidiTxt != null)
            {
                char[] array = bidiTxt.ToCharArray();
                Array.Reverse(array);
                bidiTxt = new string(array);
                width = MeasureString(bidiTxt, font, format, charFormat, false, true).Width;
                this.DrawUnicodeString(bidiTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y, width, bounds.Height), format);
            }
            else if (nonBidiTxt != null)
            {
                width = MeasureString(nonBidiTxt, font, format, charFormat, false, true).Width;
                this.DrawUnicodeString(nonBidiTxt, charFormat, font, textBrush, new RectangleF(bounds.X, bounds.Y, width, bounds.Height), format);
            }
        }
        /// <summary>
        /// Draws the unicode string.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <param name="charFormat">The char format.</param>
        /// <param name="font">The font.</param>
        /// <param name="textBrush">The text brush.</param>
        /// <param name="bounds">The bounds.</param>
        /// <param name="format">The format.</param>
        internal void DrawUnicodeString(string text, WCharacterFormat charFormat, Font font, Brush textBrush, RectangleF bounds, StringFormat format)
        {
            if (charFormat != null && charFormat.SmallCaps)
                this.DrawSmallCapString(text, charFormat, bounds, font, format, textBrush, false);
            else
            {
                Font charFont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                if (charFont.Name == "Arial Narrow" && charFont.Style == FontStyle.Bold)
                    text = text.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
                PdfFont pdfFont = new PdfTrueTypeFont(charFont, true);
                PdfBrush pdfBrush = new PdfSolidBrush(GetTextColor(charFormat));
                PdfStringFormat pdfFormat = PDFGraphics.ConvertFormat(format);
                // Bidi formats ask the PDF string format to lay out the run right to left.
                if (charFormat.Bidi)
                    pdfFormat.RightToLeft = true;
                PDFGraphics.DrawString(text, pdfFont, pdfBrush, bounds, pdfFormat, true);
            }
        }

        /// <summary>
        /// True only for a single space when the current paragraph exists, has empty text and has
        /// no items. Any other text, or a null currParagraph, gives false.
        /// </summary>
        internal bool IsOwnerParagraphEmpty(string text)
        {
            bool isOwnerParaEmpty = false;
            if (text == " " && currParagraph != null && currParagraph.Text == "" && currParagraph.Items.Count == 0)
                isOwnerParaEmpty = true;
            return isOwnerParaEmpty;
        }
        #endregion
    }
}
