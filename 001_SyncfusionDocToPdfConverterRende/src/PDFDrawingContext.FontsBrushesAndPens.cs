/*
 * Computes the drawing resources the PDF renderer needs for document content: arrow-head geometry
 * for line shapes, fonts, text colors, string formats, brushes, border pens, scaled images and
 * bookmark cross-reference records. Arrow heads are built in stages: FindArrowHeadPoints gets
 * length, angle and offset from the open or closed arrow defaults, moves the line end, then places
 * the two side points with GetEndPoint. Both GetFont overloads take style flags from the character
 * format and adjust them for TOC, hyperlink, list and whitespace cases. They then create the font
 * through CreateFont and the document's font substitution table. Several methods read the current
 * paragraph, current text range and current bookmark that the class holds.
 */
using System;
using System.Collections.Generic;
using Syncfusion.Pdf.Graphics;
using Syncfusion.DocIO.DLS;
using System.Drawing;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.DocToPdfConverter;
using Syncfusion.DocIO;
using Syncfusion.Drawing;
using System.Drawing.Imaging;
using Syncfusion.DocIO.ReportingEngine;
using Syncfusion.Layouting;
using Syncfusion.Office;
using Syncfusion.Pdf;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        /// <summary>
        /// Returns four points: index 0 is the moved base-line end, index 2 repeats that point as
        /// the tip, and indexes 1 and 3 are the two side points of the head.
        /// </summary>
        private PointF[] FindArrowHeadPoints(Shape shape, PdfPen pen, RectangleF bounds, PointF[] linePoints, bool isFromOpenArrow,bool isFromBeginArrow)
        {
            PointF[] arrowHeadPoints = new PointF[4];
            float ArrowLength = 0f;
            float ArrowAngle = 0f;
            float adjustValue = 0f;

            // The values are filled by reference, so they stay 0 until the open or closed arrow
            // defaults set them for this pen width and arrow end.
            GetArrowDefaultValues(shape, pen, ref ArrowLength, ref ArrowAngle, ref adjustValue, isFromOpenArrow, isFromBeginArrow);
            arrowHeadPoints[0]= FindBaseLineEndPoint(shape, linePoints, adjustValue, isFromBeginArrow);
            FindLeftRightHeadPoints(shape, linePoints, ref arrowHeadPoints, ArrowAngle, ArrowLength, isFromBeginArrow);
            return arrowHeadPoints;
        }

        /// <summary>
        /// Measures the direction of the base line and places the side points arrowLength away from
        /// the tip. They sit at that direction minus and plus arrowAngle in degrees. For example, a
        /// line angle of 30 with an arrowAngle of 20 gives side points along 10 and 50 degrees.
        /// </summary>
        private void FindLeftRightHeadPoints(Shape shape, PointF[] linePoints, ref PointF[] points, float arrowAngle, float arrowLength, bool isFromBeginArrow)
        {
            PointF point1 = new PointF();
            PointF point2 = new PointF();
           
            // point2 always becomes the already computed tip (points[0]), so the arrow is anchored
            // there.
            ConstructBaseLine(isFromBeginArrow, points[0], linePoints, ref point1, ref point2);
            double angle = FindAngleToLeftAndRightHeadPoint(shape, point1, point2,isFromBeginArrow);
            float end_x = 0;
            float end_y = 0;
            // GetEndPoint works in radians, so the degree sum is converted first.
            GetEndPoint(Degree2Radian(angle - arrowAngle), arrowLength, point2.X, point2.Y, out end_x, out end_y);
            points[1] = new PointF(end_x, end_y);
            points[2] = new PointF(point2.X, point2.Y);
            GetEndPoint(Degree2Radian(angle + arrowAngle), arrowLength, point2.X, point2.Y, out end_x, out end_y);
            points[3] = new PointF(end_x, end_y);
        }

        /// <summary>
        /// Picks the reference end of the line. A begin arrow measures from linePoints[1] and an
        /// end arrow from linePoints[0]. In both cases the second point is the tip passed in.
        /// </summary>
        private void ConstructBaseLine(bool isFromBeginArrow, PointF points, PointF[] linePoints, ref PointF point1, ref PointF point2)
        {

            if (isFromBeginArrow)
            {
                point1 = new PointF(linePoints[1].X, linePoints[1].Y);
                point2 = points;
            }
            else
            {
                point1 = new PointF(linePoints[0].X, linePoints[0].Y);
                point2 = points;
            }
        }

        private void GetArrowDefaultValues(Shape shape, PdfPen pen, ref float  arrowLength, ref float arrowAngle, ref float adjustValue, bool isFromOpenArrow,bool isFromBeginArrow)
        {
            // Only the pen width is passed on, so arrow size scales with the stroke thickness.
            if (isFromOpenArrow)
                GetOpenArrowDefaultValues(shape, pen.Width, ref arrowLength, ref arrowAngle, ref adjustValue,isFromBeginArrow);
            else
                GetCloseArrowDefaultValues(shape, pen.Width, ref arrowLength, ref arrowAngle, ref adjustValue,isFromBeginArrow);
        }

        private double RadianToDegree(double angle)
        {
            return angle * (180.0 / Math.PI);
        }

        private double Degree2Radian(double a)
        {
            // Multiplies by a truncated value of pi/180, so 180 degrees gives about 3.14159.
            return (a * 0.017453292519);
        }

        /// <summary>
        /// Plain polar-to-Cartesian step from the start point. For example, angle 0, length 10 and
        /// start (5,5) give (15,5).
        /// </summary>
        private void GetEndPoint(double angle, float len, float start_x, float start_y, out float end_x, out float end_y)
        {
            end_x = (float)(start_x + len * Math.Cos(angle));
            end_y = (float)(start_y + len * Math.Sin(angle));
        }

        /// <summary>
        /// Builds the line's start and end corners from the bounds and the flip flags, so the arrow
        /// direction follows the flip. With bounds x=10, y=20, width 100, height 50 and no flip,
        /// the result is (10,20) to (110,70). Flipping both axes swaps them to (110,70) to (10,20).
        /// </summary>
        private PointF[] GetLinePointsBasedOnFlip(Shape shape, RectangleF bounds)
        {
            PointF[] points = new PointF[2];

            if (shape.FlipHorizantal && shape.FlipVertical)
            {
                points[0] = new PointF(bounds.Right, bounds.Bottom);
                points[1] = new PointF(bounds.X, bounds.Y);
            }
            else if (shape.FlipVertical)
            {
                points[0] = new PointF(bounds.X, bounds.Bottom);
                points[1] = new PointF(bounds.Right,bounds.Y);
            }
            else if (shape.FlipHorizantal)
            {
                points[0] = new PointF(bounds.Right, bounds.Y);
                points[1] = new PointF(bounds.X, bounds.Bottom);
            }
            else
            {
                points[0] = new PointF(bounds.X, bounds.Y);
                points[1] = new PointF(bounds.Right,bounds.Bottom);
            }
            return points;
        }

        private bool IsSoftHyphen(LayoutedWidget ltWidget)
        {
            bool isSoftHyphen = false;
            // A null widget simply yields false.
            if (ltWidget != null)
            {
                // Accepts either a text range directly or the text range behind a split string
                // widget. Any other widget type gives null and therefore false.
                WTextRange txtRange = ltWidget.Widget is WTextRange ? ltWidget.Widget as WTextRange :
                ltWidget.Widget is Syncfusion.Layouting.SplitStringWidget ? (((Syncfusion.Layouting.SplitStringWidget)ltWidget.Widget).RealStringWidget as WTextRange) : null;
                if (txtRange != null)
                {
                    // The text must be exactly this single control character, and the widget must
                    // have laid out with positive width. A zero-width occurrence is not counted.
                    if (txtRange.Text == "\x1f")
                    {
                        if (ltWidget.Bounds.Width > 0)
                        {
                            isSoftHyphen = true;
                        }
                    }
                }
            }
            return isSoftHyphen;
        }

        /// <summary>
        /// Starts from a copy of the typographic format. It drops the line limit, keeps trailing
        /// spaces in measurements, disables clipping and trims at word boundaries. Right-to-left
        /// direction is added only for bidi character formats.
        /// </summary>
        private System.Drawing.StringFormat GetStringFormat(WCharacterFormat charFormat)
        {
            StringFormat sf = new StringFormat(StringFormat.GenericTypographic);
            sf.FormatFlags &= ~StringFormatFlags.LineLimit;
            sf.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
            sf.FormatFlags |= StringFormatFlags.NoClip;
            sf.Trimming = StringTrimming.Word;
            if (charFormat.Bidi)
                sf.FormatFlags |= StringFormatFlags.DirectionRightToLeft;

            return sf;
        }
        private SolidBrush GetBrush(Color color)
        {
            return new SolidBrush(color);
        }
        private PdfSolidBrush GetPDFBrush(Color color)
        {
            return new PdfSolidBrush(color);
        }

        /// <summary>
        /// Resolution order: TOC paragraphs use the paragraph style's text color, then the run's
        /// own color, then the owning text box theme color, then the owning shape's font color.
        /// When none applies, a contrast fallback is used.
        /// </summary>
        private Color GetTextColor(WCharacterFormat charFormat)
        {
            Color textColor = Color.Black;
            bool noColor = false;

            WParagraph para = currParagraph;
            // The run's own paragraph takes precedence over the current paragraph when a text
            // range is being drawn.
            if (currTextRange != null)
                para = currTextRange.OwnerParagraph;

            Entity ownerShape = null;
            if (para != null)
                ownerShape = para.GetOwnerEntity();

            if (IsTOC(currTextRange))
            {
                textColor = para.ParaStyle != null ? para.ParaStyle.CharacterFormat.TextColor : Color.Black;
                // An empty style color in a TOC entry falls through to the contrast fallback
                // rather than rendering as an empty color.
                if (textColor == Color.Empty)
                    noColor = true;
            }
            else
            {
                Color crFormatTextColor = charFormat.TextColor;
                if (!crFormatTextColor.IsEmpty)
                {
                    textColor = charFormat.TextColor;
                }
                else
                {
                    if (ownerShape is WTextBox && !((ownerShape as WTextBox).TextBoxFormat.TextThemeColor).IsEmpty)
                        textColor = (ownerShape as WTextBox).TextBoxFormat.TextThemeColor;
                    else if (ownerShape is Shape)
                    {
                        Shape shape = ownerShape as Shape;
                        Color fontColor = shape.FontRefColor;
                        if (fontColor != Color.Empty)
                            textColor = fontColor;
                        else
                            noColor = true;
                    }
                    else
                        noColor = true;

                }
            }

            // Contrast fallback starts at black, and each later check can override the earlier
            // ones. A very dark cell background, a very dark patterned cell foreground and a very
            // dark paragraph background each switch to white. An explicit text background is
            // decided last and alone.
            if (noColor && para != null)
            {
                textColor = Color.Black;
                if (para.IsInCell)
                {
                    // IsInCell is checked first, so the owner entity is expected to be a table
                    // cell here.
                    WTableCell cell = (para.GetOwnerEntity() as WTableCell);
                    CellFormat cellFormat = cell.CellFormat;

                    var cellColor = cellFormat.BackColor;
                    if (!cellColor.IsEmpty && !WordColor.IsNotVeryDarkColor(cellFormat.BackColor))
                        textColor = Color.White;

                    // Texture styles whose names contain "Percent" are skipped, so only the other
                    // pattern styles let the cell foreground color influence the text color.
                    if (cellFormat.TextureStyle != TextureStyle.TextureNone && !cellFormat.TextureStyle.ToString().Contains("Percent"))
                    {
                        var cellFormatForeColor = cellFormat.ForeColor;
                        if (!cellFormatForeColor.IsEmpty && !WordColor.IsNotVeryDarkColor(cellFormat.ForeColor))
                            textColor = Color.White;
                    }
                }

                var paraFormatBackColor = para.ParagraphFormat.BackColor;
                if (!paraFormatBackColor.IsEmpty && !WordColor.IsNotVeryDarkColor(para.ParagraphFormat.BackColor))
                    textColor = Color.White;

                // A set text background always wins, with black on light backgrounds and white on
                // very dark ones.
                if (!charFormat.TextBackgroundColor.IsEmpty)
                {
                    if (WordColor.IsNotVeryDarkColor(charFormat.TextBackgroundColor))
                        textColor = Color.Black;
                    else
                        textColor = Color.White;
                }
            }
            return textColor;
        }

        #region GetFont
        /// <summary>
        /// Without a text range or its owner paragraph, the work is delegated to the format-only
        /// overload. Otherwise the font name comes from the range's own character format, while
        /// size and style come from charFormat.
        /// </summary>
        internal System.Drawing.Font GetFont(WTextRange txtRange, WCharacterFormat charFormat, string text)
        {
            Font font = null;
            string fontName = null;
            float size = 0;
            System.Drawing.FontStyle fStyle = System.Drawing.FontStyle.Regular;
            if (txtRange == null)
                return GetFont(charFormat, text);
            WParagraph wp = txtRange.OwnerParagraph;
            if (wp == null)
                return GetFont(charFormat, text);
            fontName = txtRange.CharacterFormat.FontName;
            size = charFormat.FontSize;
            if (txtRange != null && txtRange.CharacterFormat != null)
            {
                string charStyleName = txtRange.CharacterFormat.CharStyleName;
                System.Drawing.FontStyle txtFontStyle = GetFontStyle(charFormat);
                // Hyperlink-styled runs inside a TOC do not take the computed style directly; the
                // TOC branch below decides their style.
                if (!(charStyleName == "Hyperlink" && IsTOC(txtRange)))
                    fStyle = txtFontStyle;
                // In a TOC, runs with a hyperlink character style or style id 85 lose every style
                // flag their character style itself sets. For example, Bold|Underline text over an
                // Underline style ends up Bold only.
                if (IsTOC(txtRange))
                    fStyle = (txtRange.CharacterFormat.CharStyle != null && (charStyleName != null && charStyleName.ToLower() == "hyperlink" || ((Style)txtRange.CharacterFormat.CharStyle).StyleId == 85)) ? (txtFontStyle & ~GetFontStyle(((Style)txtRange.CharacterFormat.CharStyle).CharacterFormat)) : txtFontStyle;
            }
            string txt = txtRange.Text;
            // Space-only runs that are not tabs lose underline and strikeout when no text follows
            // them. The sibling walk skips further space-only, non-tab ranges. The flags are
            // stripped unless the first entity after them is a text range with non-space text or
            // tab layout.
            if (txt.Trim(' ') == string.Empty && !(((IWidget)txtRange).LayoutInfo is TabsLayoutInfo))
            {
                if (charFormat.UnderlineStyle != UnderlineStyle.None || charFormat.Font.Strikeout)
                {
                    if (txtRange.NextSibling == null)
                    {
                        fStyle &= ~System.Drawing.FontStyle.Underline;
                        fStyle &= ~System.Drawing.FontStyle.Strikeout;
                    }
                    else if (txtRange.NextSibling != null)
                    {
                        Entity ent = txtRange.NextSibling as Entity;
                        while (ent is WTextRange && (ent as WTextRange).Text.Trim(' ') == string.Empty && !((ent as WTextRange).m_layoutInfo is TabsLayoutInfo))
                            ent = ent.NextSibling as Entity;
                        if (!(ent is WTextRange && ((ent as WTextRange).Text.Trim(' ') != string.Empty || (ent as WTextRange).m_layoutInfo is TabsLayoutInfo)))
                        {
                            fStyle &= ~System.Drawing.FontStyle.Underline;
                            fStyle &= ~System.Drawing.FontStyle.Strikeout;
                        }
                    }
                }
            }
            // When the format has a value under key 72 and the text counts as Unicode, the font
            // name comes from the format's hint instead of the run's font name.
            if (charFormat.HasValue(72) && IsUnicodeText(text))
                fontName = charFormat.GetFontNameFromHint();
            if (fontName == "Times New Roman Bold")
                fontName = "Times New Roman";
            // A zero size is replaced by 0.5, so a font can still be created.
            if (size == 0f)
                size = 0.5f;
            // This name is replaced by the document's substitution entry if one exists, otherwise
            // by Arial.
            if (fontName == "ArialUnicodeMS")
            {
                if (charFormat.Document.FontSubstitutionTable.ContainsKey(fontName))
                    font = new System.Drawing.Font(charFormat.Document.FontSubstitutionTable[fontName], size, fStyle);
                else
                    font = CreateFont("Arial", size, fStyle);
            }
            else
            {
                font = CreateFont(fontName, size, fStyle);
                // May swap in the document's substitute when the created font reports a different
                // name than requested.
                UpdateAlternateFont(charFormat, fontName, ref font);
            }
            // For bidi runs with a distinct, non-empty bidi font name, that font is returned
            // instead. Its style is recomputed from the range's character format, so the TOC and
            // whitespace adjustments above do not apply to it.
            if (txtRange.CharacterFormat.Bidi && txtRange.CharacterFormat.FontNameBidi != null
                 && txtRange.CharacterFormat.FontNameBidi != string.Empty && txtRange.CharacterFormat.FontName != txtRange.CharacterFormat.FontNameBidi)
                return CreateFont(txtRange.CharacterFormat.FontNameBidi, size, GetFontStyle(txtRange.CharacterFormat));

            return font;
        }
        /// <summary>
        /// Maps the four character flags onto the matching font style bits. Any underline style
        /// other than None counts as underline.
        /// </summary>
        private System.Drawing.FontStyle GetFontStyle(WCharacterFormat charFormat)
        {
            System.Drawing.FontStyle fStyle = System.Drawing.FontStyle.Regular;

            //Set Bold
            if (charFormat.Bold)
                fStyle |= System.Drawing.FontStyle.Bold;

            //Set Italic
            if (charFormat.Italic)
                fStyle |= System.Drawing.FontStyle.Italic;

            //Set Underline
            if (charFormat.UnderlineStyle != UnderlineStyle.None)
                fStyle |= System.Drawing.FontStyle.Underline;

            //Set strike out
            if (charFormat.Strikeout)
                fStyle |= System.Drawing.FontStyle.Strikeout;

            return fStyle;
        }
        /// <summary>
        /// Replaces the font only when the document has a substitution entry for the requested name
        /// and the created font's name differs from it. Size and style are kept.
        /// </summary>
        private void UpdateAlternateFont(WCharacterFormat charFormat, string fontName, ref Font font)
        {
            if (charFormat.Document != null && charFormat.Document.FontSubstitutionTable.ContainsKey(fontName) && fontName != font.Name )
                font = new Font(charFormat.Document.FontSubstitutionTable[fontName], font.Size, font.Style);
        }
        /// <summary>
        /// Check whether TextRange belongs to TOC and contain hyperlink or TOC field.
        /// </summary>
        /// <param name="txtRange">current text range</param>
        /// <returns>result</returns>
        internal bool IsTOC(WTextRange txtRange)
        {
            // Only the paragraph's first child is examined, so a TOC entry is recognised by its
            // leading field or TOC element.
            if (txtRange != null && txtRange.OwnerParagraph != null && txtRange.OwnerParagraph.ChildEntities.FirstItem != null)
                if (txtRange.OwnerParagraph.ChildEntities.FirstItem is TableOfContent || (txtRange.OwnerParagraph.ChildEntities.FirstItem is WField
              && ((txtRange.OwnerParagraph.ChildEntities.FirstItem as WField).FieldType == FieldType.FieldHyperlink)
              && new Hyperlink((txtRange.OwnerParagraph.ChildEntities.FirstItem as WField)).BookmarkName != null
              && new Hyperlink((txtRange.OwnerParagraph.ChildEntities.FirstItem as WField)).BookmarkName.StartsWith("_Toc")))
                    return true;
            return false;
        }
        /// <summary>
        /// Format-only path used when no owning text range is available. Its hyperlink and list
        /// adjustments read the context's current text range and current paragraph.
        /// </summary>
        internal System.Drawing.Font GetFont(WCharacterFormat charFormat, string text)
        {
            Font font = null;
            string fontName = charFormat.FontName;
            float size = charFormat.FontSize;
                System.Drawing.FontStyle fStyle = GetFontStyle(charFormat);
            // A hyperlink character style adds underline unless the current range is in a TOC or
            // the format has key 7 set.
            if (charFormat.CharStyleName != null && charFormat.CharStyleName.ToLower().Equals("hyperlink"))
            {
                if (currTextRange == null || !IsTOC(currTextRange))
                {
                    if (!(charFormat as FormatBase).HasKey(7))
                        fStyle |= System.Drawing.FontStyle.Underline;
                }
            }
            // When drawing a numbered list's number, underline follows the current list level's
            // font exactly, set if the level underlines and cleared otherwise.
            if (this.IsListCharacter && currParagraph != null && currParagraph.ListFormat.ListType == ListType.Numbered
                && currParagraph.ListFormat.CurrentListLevel != null)
            {
                if (currParagraph.ListFormat.CurrentListLevel.CharacterFormat.Font.Underline)
                {
                    if ((fStyle & System.Drawing.FontStyle.Underline) == 0)
                        fStyle |= System.Drawing.FontStyle.Underline;
                }
                else if ((fStyle & System.Drawing.FontStyle.Underline) != 0)
                    fStyle &= ~System.Drawing.FontStyle.Underline;
            }
            if (charFormat.HasValue(72) && IsUnicodeText(text))
                fontName = charFormat.GetFontNameFromHint();
            if (fontName == "Times New Roman Bold")
                fontName = "Times New Roman";
            if (size == 0f)
                size = 0.5f;
            if (fontName == "ArialUnicodeMS")
            {
                if (charFormat.Document.FontSubstitutionTable.ContainsKey(fontName))
                    font = CreateFont(charFormat.Document.FontSubstitutionTable[fontName], size, fStyle);
                else
                    font = CreateFont("Arial", size, fStyle);
            }
            else
            {
                font = CreateFont(fontName, size, fStyle);
                UpdateAlternateFont(charFormat, fontName, ref font);
            }
            // Unlike the text-range overload, the bidi font here keeps the style flags computed
            // above.
            if (charFormat.Bidi && charFormat.FontNameBidi != null
                && charFormat.FontNameBidi != string.Empty && charFormat.FontName != charFormat.FontNameBidi)
                return CreateFont(charFormat.FontNameBidi, size, fStyle);
            return font;
        }
        /// <summary>
        /// If the family rejects the requested style, the fallback adds every style the family
        /// reports as available and creates the font again. A failure there is not caught.
        /// </summary>
        private Font CreateFont(string fontName, float fontSize, FontStyle fontStyle)
        {
            try
            {
                Font font = new Font(fontName, fontSize, fontStyle);
                return font;
            }
            catch
            {
                FontFamily family = new FontFamily(fontName);

                if (family.IsStyleAvailable(FontStyle.Bold))
                    fontStyle |= FontStyle.Bold;
                if (family.IsStyleAvailable(FontStyle.Italic))
                    fontStyle |= FontStyle.Italic;
                if (family.IsStyleAvailable(FontStyle.Underline))
                    fontStyle |= FontStyle.Underline;
                if (family.IsStyleAvailable(FontStyle.Strikeout))
                    fontStyle |= FontStyle.Strikeout;

                return new Font(fontName, fontSize, fontStyle);
            }
        }
        #endregion
        #region GetStringAlignment
        /// <summary>
        /// Right maps to Far and Center to Center. Every other alignment, including justified, is
        /// drawn as Near.
        /// </summary>
        private StringAlignment GetStringAlignment(WParagraphFormat paraFormat)
        {
            StringAlignment strAlignment = StringAlignment.Near;
            HorizontalAlignment alignment = paraFormat.GetAlignmentToRender();
            if (alignment == HorizontalAlignment.Right)
                strAlignment = StringAlignment.Far;
            else if (alignment == HorizontalAlignment.Center)
                strAlignment = StringAlignment.Center;
            return strAlignment;
        }

        #endregion
        #region GetPen
        /// <summary>
        /// An empty or fully zero ARGB border color falls back to black. Custom dash patterns are
        /// set for the dashed and dotted types; other types get no pattern from this method.
        /// </summary>
        private PdfPen GetPen(Border border, bool isParagraphBorder)
        {
            float borderWidth = border.LineWidth;
            PdfPen pen = null;
            Color color = Color.Black;
            Color borderColor = border.Color;
            if (!borderColor.IsEmpty)
            {
                if (border.Color.ToArgb() != 0)
                    color = border.Color;
            }
            pen = new PdfPen(color, border.LineWidth);
            pen.DashStyle = PdfDashStyle.Custom;
            switch (border.BorderType)
            {
                case BorderStyle.DashLargeGap:
                    pen.DashPattern = new float[] { 3, 5 };
                    break;
                case BorderStyle.DashSmallGap:
                    pen.DashPattern = new float[] { 3, 3 };
                    break;
                case BorderStyle.Dot:
                    pen.DashPattern = new float[] { 1, 2 };
                    break;
                case BorderStyle.DotDash:
                    pen.DashPattern = new float[] { 4, 3, 1, 3 };
                    break;
                case BorderStyle.DotDotDash:
                    pen.DashPattern = new float[] { 8, 3, 1, 3, 1, 3 };
                    break;
                // For non-paragraph borders the pen is widened to three times the line width and
                // split into thirds. A 0.5 width gives a 1.5-wide pen drawn as two 0.5 lines with
                // a 0.5 gap.
                case BorderStyle.Double:
                    if (!isParagraphBorder)
                    {
                        pen.Width = borderWidth * 3;
                        pen.CompoundArray = new float[] { 0, 0.3333333f, 0.6666667f, 1 };
                    }
                    break;

                // Triple uses five times the width split into sixths, so 0.5 gives a 2.5-wide pen
                // drawn as three lines with two gaps.
                case BorderStyle.Triple:
                    pen.Width = borderWidth * 5;
                    pen.CompoundArray = new float[] { 0, 0.1666667f, 0.3333333f, 0.6666667f, 0.8333333f, 1 };
                    break;
            }
            // Square caps extend non-paragraph border lines past their ends; paragraph borders
            // keep the default caps.
            if (!isParagraphBorder)
            {
                pen.StartCap = PdfLineCap.Square;
                pen.EndCap =  PdfLineCap.Square;
            }
            return pen;
        }
        /// <summary>
        /// Same color fallback and dash patterns as the Border overload, but with no double or
        /// triple compounding and no cap changes.
        /// </summary>
        private PdfPen GetPen(BorderStyle borderType, float borderLineWidth, Color borderColor)
        {
            PdfPen pen = null;
            Color color = Color.Black;
            if(!borderColor.IsEmpty)
            {
                if (borderColor.ToArgb() != 0)
                    color = borderColor;
            }
            pen = new PdfPen(color, borderLineWidth);
            pen.DashStyle = PdfDashStyle.Custom;
            switch (borderType)
            {
                case BorderStyle.DashLargeGap:
                    pen.DashPattern = new float[] { 3, 5 };
                    break;
                case BorderStyle.DashSmallGap:
                    pen.DashPattern = new float[] { 3, 3 };
                    break;
                case BorderStyle.Dot:
                    pen.DashPattern = new float[] { 1, 2 };
                    break;
                case BorderStyle.DotDash:
                    pen.DashPattern = new float[] { 4, 3, 1, 3 };
                    break;
                case BorderStyle.DotDotDash:
                    pen.DashPattern = new float[] { 8, 3, 1, 3, 1, 3 };
                    break;
            }
            return pen;
        }
        #endregion
        /// <summary>
        /// Images that already fit within width and height are returned unchanged. Larger ones are
        /// redrawn into a new bitmap of exactly the truncated target size, with aspect ratio not
        /// preserved. For example, 200x100 into 50x40 gives 50x40.
        /// </summary>
        private System.Drawing.Image ScaleImage(System.Drawing.Image srcImage, float width, float height)
        { 
            float bitmapWidth = width;
            float bitmapHeight = height;
            if (srcImage.Width <= width && srcImage.Height <= height)
                return srcImage;

            int destX = 0;
            int destY = 0;
            int destWidth = (int)bitmapWidth;
            int destHeight = (int)bitmapHeight;
            // Targets below one pixel would make an invalid bitmap, so each side is clamped to at
            // least 1.
            if (destWidth <= 0)
                destWidth = 1;
            if (destHeight <= 0)
                destHeight = 1;
            Bitmap bitmap = new Bitmap(destWidth, destHeight);
            // Copying the source resolution keeps the physical size metadata consistent with the
            // original image.
            bitmap.SetResolution(srcImage.HorizontalResolution, srcImage.VerticalResolution);
            using (Graphics graphics = Graphics.FromImage(bitmap))
                graphics.DrawImage(srcImage, new System.Drawing.Rectangle(destX, destY, destWidth, destHeight));
            return bitmap;
        }
        /// <summary>
        /// Records a link from the current bounds and page to the bookmark named
        /// CurrentBookmarkName. The link is stored as a one-entry dictionary appended to
        /// BookmarkHyperlinksList.
        /// </summary>
        private void AddBookmarkCrossRef(RectangleF bounds)
        {
            Dictionary<string, BookmarkHyperlink> dictionary = new Dictionary<string, BookmarkHyperlink>();
            BookmarkHyperlink bookmarkCr = new BookmarkHyperlink();
            bookmarkCr.HyperlinkValue = CurrentBookmarkName;
            bookmarkCr.SourceBounds = bounds;
            bookmarkCr.SourcePageNumber = PageNumber;
            // The first bookmark with a matching name supplies the target. If none matches, the
            // target bounds and page keep their default values.
            foreach (BookmarkPosition position in PDFDrawingContext.Bookmarks)
            {
                if (position.BookmarkName == CurrentBookmarkName)
                {
                    bookmarkCr.TargetBounds = position.Bounds;
                    bookmarkCr.TargetPageNumber = position.PageNumber;
                    break;
                }
            }
            dictionary.Add(bookmarkCr.HyperlinkValue, bookmarkCr);
            BookmarkHyperlinksList.Add(dictionary);
        }
    }

}
