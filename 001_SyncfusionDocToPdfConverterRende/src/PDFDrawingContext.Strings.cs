/*
 * Turns laid-out document text runs into PDF drawing calls, and supplies pen, crop and clip
 * helpers for pictures and text. DrawString does most of the work: it cleans the text, picks a
 * font and writing direction, and finds a clip region from the owning cell, shape, text box, frame
 * or section column. It then paints the background and highlight, any emboss or engrave shadow,
 * and finally the text by one of several paths. Those helpers read the shared fields
 * currParagraph, currTextRange and IsListCharacter and change the PDFGraphics transform and clip.
 * After drawing it resets the transform, restores the saved clip and clears IsListCharacter.
 * GetPictureBorderPen and GetDashAndLineStyle both pass their dashing through GetDashStyle.
 */
#region Using directives

using System;
using Syncfusion.Pdf.Graphics;
using System.Collections.Generic;
using System.Drawing;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.Pdf.Shadow;
using Syncfusion.Pdf.Layouting;
using Syncfusion.Layouting;
using Syncfusion.Pdf.Parsing;
using System.Drawing.Drawing2D;
using Syncfusion.DocIO.ReaderWriter.Biff_Records;
using Syncfusion.Pdf.Barcode;

#endregion

namespace Syncfusion.DocToPdfConverter.Rendering
{
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region Private methods
        /// <summary>
        /// Gets the borderline pen
        /// </summary>
        /// <param name="inlineShape">InlineShapeObject</param>
        /// <param name="borderCode">Border property</param>
        /// <param name="pen">Pdf pen</param>
        /// <returns>Pdf pen</returns>
        private PdfPen GetPictureBorderPen(InlineShapeObject inlineShape, BorderCode borderCode, PdfPen pen)
        {
            // Only dashing reaches the pen here. The inline shape maps the border type to a
            // dashing, and the same pen object that came in is changed and returned. Compound line
            // bands are set only by GetDashAndLineStyle.
            LineDashing lineDashing = LineDashing.Solid;
            TextBoxLineStyle lineStyle = TextBoxLineStyle.Simple;
            lineDashing = inlineShape.GetDashStyle((BorderStyle)borderCode.BorderType, out lineStyle);
            pen = GetDashStyle(lineDashing, pen);
            return pen;
        }

        /// <summary>
        /// This method will set the border line style
        /// </summary>
        /// <param name="inlineShape">InlineShapeObject</param>
        /// <param name="pen">Pdf pen</param>
        /// <returns>Pdf pen</returns>
        private PdfPen GetDashAndLineStyle(InlineShapeObject inlineShape, PdfPen pen)
        {
            LineDashing lineDashing = LineDashing.Solid;
            TextBoxLineStyle lineStyle = TextBoxLineStyle.Simple;
            // Dashing and line style are read from the shape container's properties by numeric id.
            // The casts rely on the stored values matching the enum members.
            lineDashing = (LineDashing)inlineShape.ShapeContainer.GetPropertyValue(462);
            lineStyle = (TextBoxLineStyle)inlineShape.ShapeContainer.GetPropertyValue(461);
            pen = GetDashStyle(lineDashing, pen);
            // CompoundArray values are positions across the pen width, taken in start/end pairs
            // for each band. Double {0, 1/3, 2/3, 1} gives two bands, each a third of the width,
            // with a third-wide gap between them. ThinThick gives a thin band from 0 to 0.16666
            // and a thick one from 0.3 to 1. A style not listed, such as Simple, leaves the pen's
            // compound array as it was.
            switch (lineStyle)
            {
                case TextBoxLineStyle.Double:
                    pen.CompoundArray = new float[] { 0f, 1f / 3f, 2f / 3f, 1f };
                    break;
                case TextBoxLineStyle.ThinThick:
                    pen.CompoundArray = new float[] { 0f, 0.16666f, 0.3f, 1f };
                    break;
                case TextBoxLineStyle.ThickThin:
                    pen.CompoundArray = new float[] { 0f, 0.6f, 0.73333f, 1f };
                    break;
                case TextBoxLineStyle.Triple:
                    pen.CompoundArray = new float[] { 0f, 1f / 6f, 1f / 3f, 2f / 3f, 5f / 6f, 1f };
                    break;
            }
            return pen;
        }

        /// <summary>
        /// Gets the dash style
        /// </summary>
        /// <param name="lineDashing">LineDashing</param>
        /// <param name="pen">Pdf pen</param>
        /// <returns>Pdf pen</returns>
        private PdfPen GetDashStyle(LineDashing lineDashing, PdfPen pen)
        {
            // Custom is set first so that cases which assign only DashPattern leave the pen in
            // custom mode. A dashing value that no case matches also stays Custom, with whatever
            // pattern the pen already had.
            pen.DashStyle = PdfDashStyle.Custom;
            switch (lineDashing)
            {
                case LineDashing.Solid:
                    pen.DashStyle = PdfDashStyle.Solid;
                    break;
                case LineDashing.Dot:
                    pen.DashStyle = PdfDashStyle.Dot;
                    break;
                case LineDashing.DashGEL:
                    pen.DashStyle = PdfDashStyle.Dash;
                    break;
                case LineDashing.DashDotGEL:
                    pen.DashStyle = PdfDashStyle.DashDot;
                    break;
                case LineDashing.Dash:
                    // Patterns list dash and gap lengths in turn. {8, 2, 1, 2} is a long dash,
                    // gap, dot, gap. {8, 2, 1, 2, 1, 2} adds a second dot.
                    pen.DashPattern = new float[] { 3f, 0.5f };
                    break;
                case LineDashing.LongDashDotDotGEL:
                    pen.DashPattern = new float[] { 8f, 2f, 1f, 2f, 1f, 2f };
                    break;
                case LineDashing.LongDashGEL:
                    pen.DashPattern = new float[] { 8f, 2f };
                    break;
                case LineDashing.LongDashDotGEL:
                    pen.DashPattern = new float[] { 8f, 2f, 1f, 2f };
                    break;

            }
            return pen;
        }

        /// <summary>
        /// To crop image bounds
        /// </summary>
        /// <param name="picture">WPicture</param>
        /// <param name="bounds">RectangleF</param>
        /// <param name="size">SizeF</param>
        private void CropImageBounds(WPicture picture, ref RectangleF bounds, ref SizeF size)
        {
            // Offsets are percentages of the drawn size. Only negative offsets change bounds and
            // size here, moving the destination and shrinking it. Positive offsets pass through
            // this method untouched.
            TileRectangle fillRect = picture.FillRectangle;
            float height = (size.Height - size.Height * (fillRect.TopOffset + fillRect.BottomOffset) / 100);
            float width = (size.Width - size.Width * (fillRect.LeftOffset + fillRect.RightOffset) / 100);
            // heightPercent is the size as a percentage of the remaining height. For 200 and 150 it is
            // about 133.3, so fitToHeight is about 266.7. A combined offset of 100 makes height
            // zero and this division non-finite.
            float heightPercent = (size.Height * 100) / height;
            float widthPercent = (size.Width * 100) / width;
            float fitToWidth = (widthPercent * size.Width) / 100;
            float fitToHeight = (heightPercent * size.Height) / 100;

            // When both sides are negative, the width is refitted and the left share of the change
            // moves X. For size 200 with left and right -10: width = 200 - 200*(-20)/100 = 240 and
            // widthPercent = 83.33, so fitToWidth = 166.67. X then moves by 0.5 * (200 - 166.67) =
            // 16.67, and the width becomes 166.67.
            if (fillRect.LeftOffset < 0 && fillRect.RightOffset < 0)
            {
                bounds.X += ((fillRect.LeftOffset / (fillRect.LeftOffset + fillRect.RightOffset) * (size.Width - fitToWidth)));
                size.Width = fitToWidth;
            }
            else
            {
                // A single negative side is applied alone. With left -10 and width 200, X moves
                // right by 20 and the width drops to 180. A right offset of -10 also takes 20 off
                // the width, but X stays put.
                if (fillRect.LeftOffset < 0)
                {
                    bounds.X -= (fillRect.LeftOffset * size.Width) / 100;
                    size.Width += ((fillRect.LeftOffset * size.Width) / 100);
                }


                if (fillRect.RightOffset < 0)
                    size.Width += (fillRect.RightOffset * size.Width) / 100;

            }



            // The vertical axis repeats the horizontal rules, using top/bottom offsets, Y and
            // Height.
            if (fillRect.TopOffset < 0 && fillRect.BottomOffset < 0)
            {
                bounds.Y += ((fillRect.TopOffset / (fillRect.TopOffset + fillRect.BottomOffset) * (size.Height - fitToHeight)));
                size.Height = fitToHeight;
            }
            else
            {
                if (fillRect.TopOffset < 0)
                {
                    bounds.Y -= (fillRect.TopOffset * size.Height) / 100;
                    size.Height += ((fillRect.TopOffset * size.Height) / 100);
                }


                if (fillRect.BottomOffset < 0)
                    size.Height += (fillRect.BottomOffset * size.Height) / 100;
            }
        }

        /// <summary>
        /// To crop image position
        /// </summary>
        /// <param name="picture">WPicture</param>
        /// <returns>PdfRectangle</returns>
        private RectangleF CropPosition(WPicture picture)
        {
            // Positive offsets become a source rectangle in image units. For an image 400 by 300
            // with left 10, right 20 and bottom 5: X = 40, right = 80 and Width = 400 - 120 = 280;
            // Y = 0, bottom = 15 and Height = 285. Negative offsets count as zero here;
            // CropImageBounds is the method in this document that acts on them.
            RectangleF rectangle = new RectangleF();
            float right = 0, bottom = 0;
            TileRectangle fillRect = picture.FillRectangle;
            if (fillRect.LeftOffset > 0)
            {
                rectangle.X = (fillRect.LeftOffset * picture.Image.Width) / 100;
            }
            if (fillRect.TopOffset > 0)
            {
                rectangle.Y = (fillRect.TopOffset * picture.Image.Height) / 100;
            }
            if (fillRect.RightOffset > 0)
            {
                right = (fillRect.RightOffset * picture.Image.Width) / 100;

            }
            if (fillRect.BottomOffset > 0)
            {
                bottom = (fillRect.BottomOffset * picture.Image.Height) / 100;
            }

            // Offsets on one axis that add up to 100 or more give a width or height of zero or
            // less.
            rectangle.Width = picture.Image.Width - (rectangle.X + right);
            rectangle.Height = picture.Image.Height - (rectangle.Y + bottom);

            return rectangle;
        }
        #endregion

        #region Internal Methods

        /// <summary>
        /// Draw string in PDF
        /// </summary>
        /// <param name="text">Text to draw</param>
        /// <param name="charFormat">Character format</param>
        /// <param name="paraFormat">Paragraph format</param>
        /// <param name="bounds">Text bounds</param>
        /// <param name="clipWidth">Text need to clip width</param>
        /// <param name="ltWidget">LayoutedWidget</param>
        internal void DrawString(string text, WCharacterFormat charFormat, WParagraphFormat paraFormat, RectangleF bounds, float clipWidth, LayoutedWidget ltWidget)
        {
            // Null text, zero height or zero clip width returns before anything is drawn. The
            // transform and clip are left untouched.
            if (text == null || bounds.Height == 0 || clipWidth == 0)
                return;
            // Both characters are replaced with a plain hyphen so they print as a visible mark.
            text = text.Replace('\x001E'.ToString(), "-");
            text = text.Replace('\x00AD'.ToString(), "-");
            // List characters, or calls with no current text range, resolve the font from the
            // character format alone. Otherwise the text range also takes part.
            Font font = null;
            //To support renedering of list character
            if (!IsListCharacter && currTextRange != null)
                font = GetFont(currTextRange, charFormat, text);
            else
                font = GetFont(charFormat, text);

            Color fontColor = Color.Black;
            // A copy of the shared StringFormt is made so that changing the direction flag here
            // does not alter it for other calls.
            StringFormat format = new StringFormat(StringFormt);
            if (charFormat.Bidi)
                format.FormatFlags |= StringFormatFlags.DirectionRightToLeft;
            else
                format.FormatFlags &= ~StringFormatFlags.DirectionRightToLeft;

            // For bold Arial Narrow only, non-breaking spaces are drawn as ordinary spaces.
            if (font.Name == "Arial Narrow" && font.Style == FontStyle.Bold)
            {
                text = text.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
            }

            // A soft-hyphen widget always draws a single hyphen. If the given bounds have no
            // width, the widget's laid-out width is used so the hyphen has room.
            if (IsSoftHyphen(ltWidget))
            {
                text = "-";
                if (bounds.Width == 0)
                {
                    RectangleF ltBounds = ltWidget.Bounds;
                    bounds.Width = ltBounds.Width;
                }
            }

            // In a table of contents, the direction comes from the paragraph style's character
            // format, replacing the run's own setting.
            if (IsTOC(currTextRange) && currParagraph != null && currParagraph.ParaStyle != null)
            {
                format = new StringFormat(StringFormt);
                if (currParagraph.ParaStyle.CharacterFormat.Bidi)
                    format.FormatFlags |= StringFormatFlags.DirectionRightToLeft;
                else
                    format.FormatFlags &= ~StringFormatFlags.DirectionRightToLeft;
            }
            fontColor = GetTextColor(charFormat);
            Brush brush = GetBrush(fontColor);
            // Adjust the rectangle.
            float height = bounds.Height;
            float y = bounds.Y;
            // Adjust the rectangle based on existing borders.
            if (paraFormat != null)
            {
                height = bounds.Height - paraFormat.Borders.Bottom.LineWidth - paraFormat.Borders.Top.LineWidth;
                y = bounds.Y + paraFormat.Borders.Top.LineWidth;
                //For table border top width is included in bounds, so no need to add width again
                if (currParagraph != null && (currParagraph.OwnerTextBody).Owner is Shape)
                {
                    RectangleF shapebounds = ((currParagraph.OwnerTextBody).Owner as Shape).TextLayoutingBounds;
                    if (shapebounds.Y == y)
                    {
                        y += (float)((currParagraph.OwnerTextBody).Owner as Shape).LineFormat.Weight;
                        height -= (float)((currParagraph.OwnerTextBody).Owner as Shape).LineFormat.Weight;
                    }
                }
            }
            // The transform is reset before TransformGraphicsPosition so that rotation or scaling
            // from an earlier run does not build up.
            PDFGraphics.ResetTransform();
            float scale = charFormat.Scaling;
            // When the character scaling differs from 100, the text is later rotated and scaled
            // through RotateAndScaleTransform, using the location and angle found next.
            bool isRotateTransform = (scale != 100 && (scale >= 1 || scale <= 600));
            PointF location = PointF.Empty;
            float angle = 0;
            // The current clip is saved here so that ResetClip can restore it after this run
            // changes the clip.
            RectangleF currentClip = PDFGraphics.ClipBounds;

            TransformGraphicsPosition(ltWidget, isRotateTransform, ref location, ref angle);
            float clipTopPos = GetClipTopPosition(bounds, false);

            // Checks run in order and stop at the first true one. The X-position check can shrink
            // clipWidth through its ref argument before GetClipBounds uses it. Returning here
            // resets only the transform, because no clip has been set yet.
            if (clipWidth == 0 || IsTextNeedToClip(ltWidget) || IsWidgetNeedToClipBasedOnXPosition(ltWidget, ref clipWidth, bounds))
            {
                PDFGraphics.ResetTransform();
                return;
            }
            RectangleF clipBounds = GetClipBounds(bounds, clipWidth, clipTopPos);
            // From here on, every early exit must restore both the transform and the saved clip.
            if (IsClipBoundsNeedToBeUpdated)
            {
                clipBounds = UpdateClipBoundsBasedOnOwner(clipBounds, currentClip);
                //Checks clipBounds width is empty, if so return without drawing text.
                if (clipBounds.Width == 0)
                {
                    PDFGraphics.ResetTransform();
                    ResetClip(currentClip);
                    return;
                }
            }

            // Rotation and scaling apply only when the text has width. Both the text bounds and
            // the clip bounds are transformed together.
            if (bounds.Width > 0)
            {
                if (isRotateTransform)
                {
                    RotateAndScaleTransform(ref bounds, ref clipBounds, scale, location, angle);
                    clipWidth = clipBounds.Width;
                }
            }

            // The run's clip replaces the current one. For paragraphs outside a cell, a text box
            // clip takes its place whenever the run's clip reaches below the text box bottom.
            PDFGraphics.SetClip(clipBounds, CombineMode.Replace);
            if (IsTextBoxBoundsNeedToBeUpdated && currParagraph != null && !currParagraph.IsInCell)
            {
                if (clipBounds.Bottom > TextBoxBounds.Bottom)
                    PDFGraphics.SetClip(TextBoxBounds, CombineMode.Replace);
            }
            // The background is painted before the highlight and the text, so each later layer
            // sits on top of it.
            if (!charFormat.TextBackgroundColor.IsEmpty)
                PDFGraphics.DrawRectangle(new PdfSolidBrush(charFormat.TextBackgroundColor), bounds.X, y, bounds.Width, height);

            if (!charFormat.HighlightColor.IsEmpty)
            {
                Color highlightColor = charFormat.HighlightColor;
                if (highlightColor == Color.Green)
                {
                    //PDF converter issue. Converts "Green" as Blue color.
                    highlightColor = Color.FromArgb(255, 0, 255, 0);
                }
                else if (highlightColor == Color.Gold)
                {
                    //Assigned Arghb value for Yellow#808080 color. 
                    highlightColor = Color.FromArgb(255, 128, 128, 0);
                }
                else if (highlightColor.Name == "808080")
                {
                    // PDF converter issue. Converts "808080" as NavyBlue color.
                    highlightColor = Color.FromArgb(255, 128, 128, 128);
                }
                // The highlight covers the same border-adjusted rectangle as the background,
                // painted with the remapped color.
                PDFGraphics.DrawRectangle(GetPDFBrush(highlightColor), bounds.X, y, bounds.Width, height);
            }

            // For a list character, the width is remeasured from the glyphs so the drawing
            // rectangle fits the symbol.
            if (IsListCharacter)
                bounds.Width = MeasureString(text, font, null, charFormat, true).Width;
            // When there is no subscript or superscript, the fonts keep their size. Otherwise each
            // path divides the font size by DEF_SCRIPT_FACTOR.
            bool isCharFormatEmpty = charFormat.SubSuperScript == SubSuperScript.None;
            Font embossEngraveFont;
            // Emboss and engrave draw a gray copy moved up and left by DEF_EMBOSS_ENGRAVE_FACTOR
            // before the main text, so the main text covers most of it. They use charFormat.Font,
            // not the font resolved above. Unicode text is drawn at a point and other text in a
            // rectangle.
            if (charFormat.Emboss)
            {
                embossEngraveFont = (!isCharFormatEmpty) ? new Font(charFormat.FontName, charFormat.FontSize / DEF_SCRIPT_FACTOR, charFormat.Font.Style) : charFormat.Font;
                PdfFont pdfFont = new PdfTrueTypeFont(embossEngraveFont);
                PdfStringFormat embossStringFormat = PDFGraphics.ConvertFormat(format);
                PdfBrush pdfbrush = new PdfSolidBrush(new PdfColor(Color.Gray));

                if (this.IsUnicode(text))
                    PDFDrawString(text, pdfFont, pdfbrush, bounds.X - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y - DEF_EMBOSS_ENGRAVE_FACTOR, embossStringFormat);
                else
                    PDFGraphics.DrawString(text, pdfFont, pdfbrush, new RectangleF(bounds.X - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Width, bounds.Height), embossStringFormat, true);
            }
            if (charFormat.Engrave)
            {
                embossEngraveFont = (!isCharFormatEmpty) ? new Font(charFormat.FontName, charFormat.FontSize / DEF_SCRIPT_FACTOR, charFormat.Font.Style) : charFormat.Font;
                PdfStringFormat engraveStringFormat = PDFGraphics.ConvertFormat(format);
                PdfBrush pdfbrush = new PdfSolidBrush(new PdfColor(Color.Gray));

                if (this.IsUnicode(text))
                    PDFDrawString(text, new PdfTrueTypeFont(embossEngraveFont, true), pdfbrush, bounds.X - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y - DEF_EMBOSS_ENGRAVE_FACTOR, engraveStringFormat);
                else
                    PDFGraphics.DrawString(text, new PdfTrueTypeFont(embossEngraveFont), pdfbrush, new RectangleF(bounds.X - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Width, bounds.Height), engraveStringFormat, true);
            }

            // Upper-casing comes after the emboss and engrave shadows, so those copies keep the
            // text's original case.
            if (charFormat.AllCaps)
                text = text.ToUpper();

            if (!IsOwnerParagraphEmpty(text))
            {
                // Unicode text goes to DrawChineseText as it is. Right-to-left reversal, small
                // caps and character spacing apply only to the other path.
                if (IsUnicode(text))
                {
                    DrawChineseText(text, charFormat, font, brush, bounds, format);
                }
                else
                {
                    // Bidirectional support
                    if (charFormat.Bidi || charFormat.BiDirectionalOverride == BiDirectionalOverride.RTL)
                    {
                        // Reversing the characters puts right-to-left runs into visual order
                        // before they are drawn left to right.
                        if (text.Length > 0)
                            ReverseString(ref text);
                    }
                    if (charFormat.SmallCaps)
                    {
                        DrawSmallCapString(text, charFormat, bounds, font, format, brush, charFormat.CharacterSpacing != 0);
                    }
                    else
                    {
                        // Small caps handles subscript and superscript sizing itself for each
                        // segment. This path shrinks the font here instead.
                        font = (!isCharFormatEmpty) ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                        if (charFormat.CharacterSpacing != 0)
                        {
                            DrawStringBasedOnCharSpacing(font, brush, bounds, text, format, charFormat);
                        }
                        else
                        {
                            // The plain path builds its brush from fontColor directly. The
                            // character-spacing path uses the brush from GetBrush.
                            PdfFont pdfFont = new PdfTrueTypeFont(font);
                            PdfStringFormat embossStringFormat = PDFGraphics.ConvertFormat(format);
                            PdfBrush pdfbrush = new PdfSolidBrush(fontColor);
                            PDFGraphics.DrawString(text, pdfFont, pdfbrush, new RectangleF(bounds.X, bounds.Y, bounds.Width, bounds.Height), embossStringFormat, true);
                        }
                    }
                }
            }
            // IsListCharacter is cleared so the next call resolves its font from the text range
            // again.
            PDFGraphics.ResetTransform();
            ResetClip(currentClip);
            IsListCharacter = false;
        }


        /// <summary>
        /// Reverse the text
        /// </summary>
        /// <param name="text">Text need to reverse</param>
        private void ReverseString(ref string text)
        {
            // Characters are copied from last to first, so "abc" becomes "cba". An empty string
            // stays empty.
            char[] toReverseString = text.ToCharArray();
            string reversed = string.Empty;
            for (int i = toReverseString.Length - 1; i > -1; i--)
                reversed += toReverseString[i];
            text = reversed;
        }

        /// <summary>
        /// To draw small caps string
        /// </summary>
        /// <param name="text">Text need to draw</param>
        /// <param name="charFormat">Character format</param>
        /// <param name="bounds">Text bounds</param>
        /// <param name="font">Font used for drawng</param>
        /// <param name="format">PDF string format</param>
        /// <param name="textBrush">Text brush</param>
        /// <param name="isCharacterSpacing">Chek the character spacing</param>
        private void DrawSmallCapString(string text, WCharacterFormat charFormat, RectangleF bounds, Font font, StringFormat format, Brush textBrush, bool isCharacterSpacing)
        {
            // The small font is 80 percent of the base size, with a floor. A 12-point font gives
            // 9.6, but 3.5 points gives 2.8, which is not above 3, so 2 is used.
            Font smallFont = new Font(font.Name, (font.Size * 0.8) > 3 ? (float)(font.Size * 0.8) : 2, font.Style);
            float xPos = 0;
            SizeF size = SizeF.Empty;
            // Both ascents are capped at the line height. Their difference later lowers the
            // small-font segments so their baselines line up with the full-size capitals.
            float aAscent = GetAscent(font);
            aAscent = aAscent > bounds.Height ? bounds.Height : aAscent;
            float sAscent = GetAscent(smallFont);
            sAscent = sAscent > bounds.Height ? bounds.Height : sAscent;
            string upperText = string.Empty, lowerText = string.Empty;
            List<char> m_splittedCaseText = new List<char>();
            List<string> m_splittedStringText = new List<string>();
            // Upper-case letters, and any other character that is neither a letter nor a space, go
            // to the capital run. Lower-case letters and spaces go to the small run, which is
            // upper-cased. "Hello World" splits into c "H", s "ELLO ", c "W", s "ORLD".
            foreach (char ch in text)
            {
                if (Char.IsUpper(ch) || (!Char.IsLetter(ch) && !ch.Equals(ControlChar.SpaceChar)))
                {
                    if (lowerText.Length != 0)
                    {
                        m_splittedCaseText.Add('s');
                        m_splittedStringText.Add(lowerText.ToUpper());
                        lowerText = string.Empty;
                    }
                    upperText += ch.ToString();
                }
                else
                {
                    if (upperText.Length != 0)
                    {
                        m_splittedCaseText.Add('c');
                        m_splittedStringText.Add(upperText);
                        upperText = string.Empty;
                    }
                    lowerText += ch.ToString();
                }
            }
            // Every change of case empties the other buffer, so at most one buffer is non-empty
            // here, and only that one is flushed.
            if (lowerText.Length != 0)
            {
                m_splittedCaseText.Add('s');
                m_splittedStringText.Add(lowerText.ToUpper());
                lowerText = string.Empty;
            }
            else if (upperText.Length != 0)
            {
                m_splittedCaseText.Add('c');
                m_splittedStringText.Add(upperText);
                upperText = string.Empty;
            }

            // Segments are laid side by side from bounds.X. xPos grows by each segment's width,
            // measured in its own font: the full font for capitals and the small font for lowered
            // letters.
            for (int i = 0; i < m_splittedCaseText.Count; i++)
            {
                if (m_splittedCaseText[i] == 'c')
                {
                    size = MeasureString(m_splittedStringText[i], font, format, charFormat, false, true);
                    Font capsFont = ((charFormat != null) && charFormat.SubSuperScript != SubSuperScript.None) ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                    if (isCharacterSpacing)
                        DrawStringBasedOnCharSpacing(capsFont, textBrush, new RectangleF(bounds.X + xPos, bounds.Y, size.Width, bounds.Height), m_splittedStringText[i], format, charFormat);
                    else
                    {
                        PdfFont pdfFont = new PdfTrueTypeFont(capsFont, true);
                        PdfStringFormat embossStringFormat = PDFGraphics.ConvertFormat(format);
                        PdfBrush pdfbrush = GetPDFBrush(GetTextColor(charFormat));
                        PDFGraphics.DrawString(m_splittedStringText[i], pdfFont, pdfbrush, new RectangleF(bounds.X + xPos, bounds.Y, bounds.Width, bounds.Height), embossStringFormat, true);
                    }
                    xPos += size.Width;
                }
                else
                {
                    size = MeasureString(m_splittedStringText[i].ToUpper(), smallFont, format, charFormat, false, true);
                    Font lowerFont = (charFormat != null && charFormat.SubSuperScript != SubSuperScript.None) ? new Font(smallFont.Name, smallFont.Size / DEF_SCRIPT_FACTOR, smallFont.Style) : smallFont;
                    if (isCharacterSpacing)
                        DrawStringBasedOnCharSpacing(lowerFont, textBrush, new RectangleF(bounds.X + xPos, bounds.Y + (aAscent - sAscent), size.Width, bounds.Height), m_splittedStringText[i], format, charFormat);
                    else
                    {
                        PdfFont pdfFont = new PdfTrueTypeFont(lowerFont, true);
                        PdfStringFormat embossStringFormat = PDFGraphics.ConvertFormat(format);
                        PdfBrush pdfbrush = new PdfSolidBrush(GetTextColor(charFormat));
                        PDFGraphics.DrawString(m_splittedStringText[i], pdfFont, pdfbrush, new RectangleF(bounds.X + xPos, bounds.Y + (aAscent - sAscent), bounds.Width, bounds.Height), embossStringFormat, true);
                    }
                    xPos += size.Width;
                }
            }
        }

        /// <summary>
        /// To check whether the text is to be clipped or not
        /// </summary>
        /// <param name="ltWidget">Widget which need to verify</param>
        /// <returns>Returns true if text need to clip</returns>
        private bool IsTextNeedToClip(LayoutedWidget ltWidget)
        {
            // Only horizontal text in a table cell is checked. It returns true when the line's top
            // is at or below the row bottom, or the shape's text-layout bottom, after rounding
            // both to two decimals. So 120.004 against 120.0 counts as equal and the line is
            // clipped. Cells that start a vertical merge are not checked against the row.
            if (ltWidget != null && !ltWidget.Widget.LayoutInfo.IsVerticalText && currParagraph != null && currParagraph.IsInCell)
            {
                LayoutedWidget owner = (ltWidget as LayoutedWidget).Owner;
                LayoutedWidget cellWidget = (ltWidget as LayoutedWidget).Owner;
                // The loop climbs to the nearest row or shape, leaving cellWidget as the cell
                // directly below it.
                while (owner != null && (!(owner.Widget is WTableRow) && !(owner.Widget is Shape)))
                {
                    if (owner.Widget is WTableCell)
                        cellWidget = owner;
                    owner = owner.Owner;
                }
                if (cellWidget != null && cellWidget.Widget is WTableCell && !(cellWidget.Widget.LayoutInfo as CellLayoutInfo).IsRowMergeStart
                    && owner != null && owner.Widget is WTableRow)
                {
                    RectangleF bounds = ltWidget.Bounds;
                    return Math.Round(bounds.Y, 2) >= Math.Round(owner.Bounds.Bottom, 2);
                }
                else if (owner != null && owner.Widget is Shape)
                {
                    RectangleF bounds = ltWidget.Bounds;
                    return Math.Round(bounds.Y, 2) >= Math.Round((owner.Widget as Shape).TextLayoutingBounds.Bottom, 2);
                }
                else
                    return false;
            }
            return false;
        }

        /// <summary>
        /// To check whether the widget is to be clipped or not  based on X position
        /// </summary>
        /// <param name="ltWidget">Widget which need to verify</param>
        /// <param name="clipWidth">Text clip width</param>
        /// <param name="bounds">Text bounds</param>
        /// <returns>Returns true if text need to clip</returns>
        private bool IsWidgetNeedToClipBasedOnXPosition(LayoutedWidget ltWidget, ref float clipWidth, RectangleF bounds)
        {
            // An ownerRight of -1 means no right-hand limit was found. The owner is checked in
            // this order: table cell, shape, text box, frame, then section column.
            float ownerRight = -1;
            if (ltWidget != null && !ltWidget.Widget.LayoutInfo.IsVerticalText && currParagraph != null)
            {
                LayoutedWidget owner = (ltWidget as LayoutedWidget).Owner;
                WTextBox txtBox = (owner.Widget is Entity) ? GetBaseEntity(owner.Widget as Entity) as WTextBox : null;

                if (currParagraph.IsInCell)
                {

                    // Climbing stops at the row. owner ends up as the last cell passed, which is
                    // the one directly under that row, and its right edge becomes the limit.
                    LayoutedWidget cell = (ltWidget as LayoutedWidget).Owner;
                    while (cell != null && !(cell.Widget is WTableRow))
                    {
                        if (cell.Widget is WTableCell)
                            owner = cell;
                        cell = cell.Owner;
                    }
                    if (owner != null && owner.Widget is WTableCell)
                    {
                        ownerRight = owner.Bounds.Right;
                    }
                }
                else if ((currParagraph.OwnerTextBody).Owner is Shape)
                {
                    RectangleF shapeBounds = ((currParagraph.OwnerTextBody).Owner as Shape).TextLayoutingBounds;
                    ownerRight = shapeBounds.Right;
                }
                else if (txtBox != null)
                {
                    RectangleF txtBounds = txtBox.TextLayoutingBounds;
                    ownerRight = txtBounds.Right;
                    // A text box with a positive width also lets text run into its right internal
                    // margin.
                    if (txtBox.TextBoxFormat.Width > 0)
                        ownerRight += txtBox.TextBoxFormat.InternalMargin.Right;
                }
                else if (currParagraph.ParagraphFormat.IsInFrame())
                    ownerRight = bounds.Right;
                else
                {
                    Entity entity = GetBaseEntity(currParagraph);
                    while (owner != null && !(owner.Widget is WSection) && !(owner.Widget is SplitWidgetContainer && (owner.Widget as SplitWidgetContainer).RealWidgetContainer is WSection))
                        owner = owner.Owner;

                    // Only multi-column sections are limited, and never in the last column. The
                    // limit is the column's width plus half its spacing, measured from the section
                    // widget's X. With X 72, width 200 and space 36, the limit is 290.
                    if (owner != null && entity is WSection && (entity as WSection).Columns.Count > 1)
                    {
                        int index = GetColumnIndex(entity as WSection, owner.Bounds);
                        if (index != (entity as WSection).Columns.Count - 1)
                        {
                            ownerRight = owner.Bounds.X + (entity as WSection).Columns[index].Width + (entity as WSection).Columns[index].Space / 2;
                        }
                    }
                }
            }
            // A run that starts past the limit is not drawn at all. One that only crosses it is
            // trimmed instead: with a limit of 290, X 250 and width 60, clipWidth becomes 40.
            if (ownerRight > 0 && bounds.X > ownerRight)
                return true;
            else if (ownerRight > 0 && bounds.Right > ownerRight)
                clipWidth = ownerRight - bounds.X;
            return false;
        }

        /// <summary>
        /// Column edges are built up from the left page margin, adding each column's width and then
        /// its spacing. The first column whose right edge lies past X is chosen. With margin 72,
        /// widths 200 and 200 and space 36: the first edge is 272; X = 300 passes it, giving 308
        /// and then 508, so the index is 1. An X beyond every column gives 0.
        /// </summary>
        internal int GetColumnIndex(WSection section, RectangleF sectionBounds)
        {
            int columnIndex = 0;
            //Initial value rounded.
            float newColumnPoint = m_pageMarginLeft;
            for (int columnCount = 0; columnCount < section.Columns.Count; columnCount++)
            {
                newColumnPoint += section.Columns[columnCount].Width;
                if (sectionBounds.X < newColumnPoint)
                {
                    columnIndex = columnCount;
                    break;
                }
                //Adding column space
                newColumnPoint += section.Columns[columnCount].Space;
            }
            return columnIndex;

        }


        /// <summary>
        /// Returns how far to push the clip top down so the text stays inside its laid-out line.
        /// Exact spacing always qualifies, whatever isInlinePicture says. Multiple spacing
        /// qualifies only for text whose scaled height stays below DEF_FONT_SIZE. Spacing is taken
        /// as an absolute value.
        /// </summary>
        private float GetClipTopPosition(RectangleF bounds, bool isInlinePicture)
        {
            float offset = 0;
            float lineSpacing = 0;
            LineSpacingRule lineSpacingRule = LineSpacingRule.Multiple;
            if (currParagraph != null)
            {
                lineSpacing = Math.Abs(currParagraph.ParagraphFormat.LineSpacing);
                lineSpacingRule = currParagraph.ParagraphFormat.LineSpacingRule;
            }
            if (currParagraph != null && (lineSpacingRule == LineSpacingRule.Exactly || (bounds.Height * (lineSpacing / DEF_FONT_SIZE)) < DEF_FONT_SIZE && lineSpacingRule == LineSpacingRule.Multiple && !isInlinePicture))
            {
                //For most of the languages, text at Multiple line spacing extends to space below the bounds.Height. Due to this, need to clip the text.
                //For Chinese, the text doen't go below the computed bounds.Height at bounds.Height less than DEF_FONT_SIZE. if  line space is above that much, no clipping.
                //There will be some clipping issues relative to default line space ;It is statisfied with 5 languages.
                if (lineSpacing < bounds.Height)
                {
                    //Adjusting the rendered text under the layouted bounds using spacBefore of the current paragraph.
                    float spaceBefore = (float)((currParagraph as IWidget).LayoutInfo as ParagraphLayoutInfo).Margins.Top;
                    // Under multiple spacing, the spacing is scaled to bounds.Height * lineSpacing
                    // / DEF_FONT_SIZE before it is compared.
                    if ((bounds.Height * (lineSpacing / DEF_FONT_SIZE)) < DEF_FONT_SIZE && lineSpacingRule == LineSpacingRule.Multiple)
                        lineSpacing = bounds.Height * (lineSpacing / DEF_FONT_SIZE);
                    // Half of the height left over after line spacing and space-before becomes the
                    // offset. With height 30, spacing 12 and space-before 6, the offset is (30 -
                    // 12 - 6) / 2 = 6. If nothing is left over, the offset stays 0.
                    if (spaceBefore + lineSpacing < bounds.Height)
                        offset = (bounds.Height - lineSpacing - spaceBefore) / 2;
                }
            }
            return offset;
        }

        /// <summary>
        /// Get the default font
        /// </summary>
        /// <param name="font">Font</param>
        /// <returns></returns>
        internal Font GetDefaultFont(Font font, WCharacterFormat charFormat)
        {
            // Only when the format holds this property and its hinted font name differs from the
            // non-far-east name is a new font built. That font uses the non-far-east name with the
            // same size and style. Otherwise the given font is returned unchanged.
            if (charFormat.HasValue(0x0048))
            {
                string fontName = charFormat.GetFontNameFromHint();
                if (charFormat.FontNameNonFarEast != fontName)
                {
                    return new Font(charFormat.FontNameNonFarEast, font.Size, font.Style);
                }
            }
            return font;
        }
        #endregion
    }
}
