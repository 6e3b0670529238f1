/*
 * Measures text runs for PDF output and builds line arrowheads on a PdfPath. The measuring methods
 * split text into runs that need different fonts (small-cap lowercase, or Unicode versus default
 * script). Each run is measured with Graphics when the character format is kern-enabled, or with
 * GraphicsBmp otherwise, and the widths are summed. DrawArrowHead is the entry for shapes: it
 * handles the end arrowhead first, then the begin one, and shares an endPoint between them so that
 * when both ends have heads the shaft runs between the two arrow bases. Per-style tables map
 * arrowhead width, arrowhead length and line width to a length, angle and offset. Angle and
 * base-point helpers turn the line's points and the shape's flip flags into directions.
 */
using System;
using System.Drawing;

using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.DocIO.DLS.Convertors;
using Syncfusion.DocIO.ReaderWriter.DataStreamParser.Escher;
using Syncfusion.Layouting;
using Syncfusion.Pdf.Graphics;
using System.Drawing.Drawing2D;
using Syncfusion.OfficeChart.ChartSerialization;
using Syncfusion.DocIO.ReaderWriter;
using Syncfusion.Pdf.Shapes;
namespace Syncfusion.DocToPdfConverter.Rendering
{
    /// <summary>
    /// Provides routines for drawing items
    /// </summary>
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region Fields and Implementation

        /// <summary>
        /// Measures the size of the string.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <param name="size">The size.</param>
        /// <param name="font">The font.</param>
        /// <param name="format">The format.</param>
        private void MeasureSmallCapString(string text, ref SizeF size, Font font, StringFormat format, WCharacterFormat charFormat)
        {
            float width = 0;
            // Small caps are measured at 80% of the font size unless that is 3 points or less, in
            // which case 2 is used: a 10 pt font gives 8, while a 3 pt font gives 2.4, which is
            // not above 3, so 2 is used.
            Font smallCapFont = new Font(font.Name, font.Size * 0.8 > 3 ? (float)(font.Size * 0.8) : 2, font.Style);

            string tempString = string.Empty;
            string remainingString = string.Empty;
            foreach (char c in text)
            {
                // Uppercase letters and non-letter, non-space characters keep the full font, while
                // lowercase letters and spaces go to the small-cap run and are uppercased before
                // measuring. For "Ab 1c" the full-size run is "A1" and the small-cap run is "b c",
                // measured as "B C"; the runs are measured whole, not in text order.
                if (char.IsUpper(c) || (!char.IsLetter(c)) && !c.Equals(ControlChar.SpaceChar))
                    tempString += c.ToString();
                else
                    remainingString += c.ToString();
            }
            // Kern-enabled formats measure on Graphics and all others on GraphicsBmp; the other
            // measuring methods here make the same choice.
            if (charFormat.IsKernFont)
            {
                width = Graphics.MeasureString(tempString, font, new PointF(0, 0), format).Width;
                width += Graphics.MeasureString(remainingString.ToUpper(), smallCapFont, new PointF(0, 0), format).Width;

            }
            else
            {
                width = GraphicsBmp.MeasureString(tempString, font, new PointF(0, 0), format).Width;
                width += GraphicsBmp.MeasureString(remainingString.ToUpper(), smallCapFont, new PointF(0, 0), format).Width;
            }
            // Only the width is overwritten; the height in size stays as the caller passed it in.
            size.Width = width;
            // The temporary small-cap font is created on each call and disposed here after both
            // measurements.
            smallCapFont.Dispose();
        }

        /// <summary>
        /// Measures unicode string width as per text
        /// </summary>
        /// <param name="text">input text</param>
        /// <param name="font">font which shall be substituted for unicode text </param>
        /// <param name="defaultFont">font which shall be used for other text than unicode</param>
        /// <param name="format">string format</param>
        /// <returns></returns>
        private SizeF MeasureUnicodeString(string text, Font font, Font defaultFont, StringFormat format, WCharacterFormat charFormat)
        {
            string otherText = null, unicodeText = null;
            // Arial and Times New Roman are swapped for Arial Unicode MS for the Unicode runs;
            // only the local variable changes, not the caller's Font object.
            if (font.Name == "Arial" || font.Name == "Times New Roman")
                font = new Font("Arial Unicode MS", font.Size, font.Style);

            // For bold Arial Narrow, non-breaking spaces are measured as ordinary spaces.
            if (font.Name == "Arial Narrow" && font.Style == FontStyle.Bold)
                text = text.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
            char[] charArray = text.ToCharArray();

            float width = 0;
            int i = 0;
            // The loop keeps two pending runs, and at most one is non-null after each step: when a
            // character of the other kind arrives, the pending run is measured and cleared. For
            // "ab中c", "ab" is measured with the default font when '中' arrives, "中" with the
            // Unicode font when 'c' arrives, and "c" after the loop.
            for (; i < charArray.Length; i++)
            {
                if (!IsUnicodeText(charArray[i].ToString()))
                {
                    otherText += charArray[i];
                    if (unicodeText != null)
                    {
                        // Sub- and superscript runs are measured with a new Font whose size is
                        // divided by DEF_SCRIPT_FACTOR.
                        Font unicodefont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                        if (charFormat.IsKernFont)
                            width += Graphics.MeasureString(unicodeText, unicodefont, new PointF(0, 0), format).Width;
                        else
                            width += GraphicsBmp.MeasureString(unicodeText, unicodefont, new PointF(0, 0), format).Width;
                        unicodeText = null;
                    }
                }
                else
                {
                    unicodeText += charArray[i];
                    if (otherText != null)
                    {
                        // Non-Unicode runs use defaultFont, scaled the same way for sub- and
                        // superscript.
                        Font otherfont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(defaultFont.Name, defaultFont.Size / DEF_SCRIPT_FACTOR, defaultFont.Style) : defaultFont;
                        if (charFormat.IsKernFont)
                            width += Graphics.MeasureString(otherText, otherfont, new PointF(0, 0), format).Width;
                        else
                            width += GraphicsBmp.MeasureString(otherText, otherfont, new PointF(0, 0), format).Width;

                        otherText = null;
                    }
                }
            }
            // Because the loop flushes a run whenever the kind changes, only the last run is still
            // pending here, so one of these two branches measures it.
            if (unicodeText != null)
            {
                Font unicodefont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(font.Name, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
                if (charFormat.IsKernFont)
                    width += Graphics.MeasureString(unicodeText, unicodefont, new PointF(0, 0), format).Width;
                else
                    width += GraphicsBmp.MeasureString(unicodeText, unicodefont, new PointF(0, 0), format).Width;
            }
            else if (otherText != null)
            {
                Font otherfont = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(defaultFont.Name, defaultFont.Size / DEF_SCRIPT_FACTOR, defaultFont.Style) : defaultFont;
                if (charFormat.IsKernFont)
                    width += Graphics.MeasureString(otherText, otherfont, new PointF(0, 0), format).Width;
                else
                    width += GraphicsBmp.MeasureString(otherText, otherfont, new PointF(0, 0), format).Width;
            }
            // The height comes from measuring the first character alone with the possibly
            // substituted font; its width is then replaced by the summed run widths.
            SizeF unicodeSize = Graphics.MeasureString(text[0].ToString(), font, new PointF(0, 0), format);
            unicodeSize.Width = width;
            return unicodeSize;
        }

        /// <summary>
        /// Measures the string size.
        /// </summary>
        /// <param name="txtRange">The TextRange.</param>
        /// <param name="text">The text.</param>
        /// <returns></returns>
        internal SizeF MeasureTextRange(WTextRange txtRange, string text)
        {
            WParagraph paragraph = txtRange.OwnerParagraph;
            WCharacterFormat charFormat = txtRange.CharacterFormat;
            string temp = txtRange.Text.Trim(' ');
            // A range made only of spaces that forms the paragraph's whole text is measured with
            // the paragraph's break character format instead of its own.
            if (temp == string.Empty && paragraph != null && paragraph.Text == txtRange.Text)
                charFormat = paragraph.BreakCharacterFormat;
            // A font cached in the layout info takes precedence; otherwise it is resolved from the
            // range, the chosen format and the text.
            Font font = txtRange.m_layoutInfo != null ? txtRange.m_layoutInfo.Font.GetFont() : GetFont(txtRange, charFormat, text);
            // A copy of StringFormt is made, so setting or clearing the right-to-left flag does
            // not alter StringFormt itself.
            StringFormat format = new StringFormat(StringFormt);
            if (charFormat.Bidi)
                format.FormatFlags |= StringFormatFlags.DirectionRightToLeft;
            else
                format.FormatFlags &= ~StringFormatFlags.DirectionRightToLeft;
            // Table-of-contents ranges take their direction from the owner paragraph style's
            // character format, replacing the direction set from the range's own format above.
            if (IsTOC(txtRange))
            {
                WParagraph paraContainingStyle = (txtRange as ParagraphItem).GetOwnerParagraph();
                if (paraContainingStyle.ParaStyle != null)
                {
                    format = new StringFormat(StringFormt);
                    if (((ParagraphItem)txtRange).OwnerParagraph.ParaStyle.CharacterFormat.Bidi)
                        format.FormatFlags |= StringFormatFlags.DirectionRightToLeft;
                    else
                        format.FormatFlags &= ~StringFormatFlags.DirectionRightToLeft;
                }
            }

            // AllCaps is applied before measuring so the width reflects uppercase glyphs; a null
            // text skips this step.
            if (text != null && charFormat.AllCaps)
                text = text.ToUpper();

            Font defaultFont = GetDefaultFont(font, charFormat);
            SizeF size;
            // When the resolved font differs from the default font and the text counts as Unicode,
            // the two-font MeasureString overload measures the mixed runs; otherwise a single-font
            // measurement is made with its last argument false.
            if (font.Name != defaultFont.Name && IsUnicodeText(text))
                size = MeasureString(text, font, defaultFont, format, charFormat);
            else
                size = MeasureString(text, font, format, charFormat, false);

            return size;
        }

        internal float GetAscent(Font font)
        {
            return (float)FontMetric.Ascent(font);
        }

        #region Shapes

        /// <summary>
        /// Adds the shaft and arrowheads of a line shape to path. The end head is handled before
        /// the begin head because, when a begin head also exists, the end head records its base in
        /// endPoint and the begin head draws the shaft from there to its own base. With only one
        /// head, the shaft runs from the opposite line point. Styles other than triangle and open
        /// add nothing and leave isArrowHeadExist false.
        /// </summary>
        private void DrawArrowHead(Shape shape, PdfPen pen, RectangleF bounds, ref bool isArrowHeadExist, ref PdfPath path, PointF[] linePoints)
        {
            isArrowHeadExist = false;
            // (0,0) means no end head has recorded a base point; the begin-head methods test for
            // exactly this value.
            PointF endPoint = new PointF(0, 0); ;
            switch (shape.LineFormat.EndArrowheadStyle)
            {
                case ArrowheadStyle.ArrowheadTriangle:
                    DrawCloseEndArrowHead(shape, pen, bounds, linePoints, ref endPoint, ref isArrowHeadExist, ref path);
                    break;
                case ArrowheadStyle.ArrowheadOpen:
                    DrawOpenEndArrowHead(shape, pen, bounds, linePoints, ref endPoint, ref isArrowHeadExist, ref path);
                    break;
            }
            switch (shape.LineFormat.BeginArrowheadStyle)
            {
                case ArrowheadStyle.ArrowheadOpen:
                    DrawOpenBeginArrowHead(shape, pen, bounds, linePoints, ref endPoint, ref isArrowHeadExist, ref path);
                    break;
                case ArrowheadStyle.ArrowheadTriangle:
                    DrawCloseBeginArrowHead(shape, pen, bounds, linePoints, ref endPoint, ref isArrowHeadExist, ref path);
                    break;
            }
        }

        private void DrawOpenEndArrowHead(Shape shape, PdfPen pen, RectangleF bounds, PointF[] linePoints, ref PointF endPoint, ref bool isArrowHeadExist, ref PdfPath path)
        {
            // Head points come from FindArrowHeadPoints with the open flag set and the begin flag
            // clear; points[0] is where the shaft meets the head and points[1] to points[3] form
            // the head itself.
            PointF[] points = FindArrowHeadPoints(shape, pen, bounds, linePoints, true, false);
            // With no head at the begin end, the shaft from linePoints[0] to the base is added and
            // closed here; otherwise the base is stored so the begin head can draw the shaft
            // between both bases.
            if (shape.LineFormat.BeginArrowheadStyle != ArrowheadStyle.ArrowheadTriangle
                 && shape.LineFormat.BeginArrowheadStyle != ArrowheadStyle.ArrowheadOpen)
            {
                path.AddLine(linePoints[0].X, linePoints[0].Y, points[0].X, points[0].Y);
                path.CloseFigure();
            }
            else
                endPoint = points[0];
            AddOpenArrowHeadPoints(points, ref path);
            isArrowHeadExist = true;
        }

        private void DrawCloseEndArrowHead(Shape shape, PdfPen pen, RectangleF bounds, PointF[] linePoints, ref PointF endPoint, ref bool isArrowHeadExist, ref PdfPath path)
        {
            // Same flow as the open end head, but closed-head points are requested and the head is
            // drawn as a filled triangle.
            PointF[] points = FindArrowHeadPoints(shape, pen, bounds, linePoints, false, false);
            if (shape.LineFormat.BeginArrowheadStyle != ArrowheadStyle.ArrowheadTriangle
                 && shape.LineFormat.BeginArrowheadStyle != ArrowheadStyle.ArrowheadOpen)
            {
                path.AddLine(linePoints[0].X, linePoints[0].Y, points[0].X, points[0].Y);
                path.CloseFigure();
            }
            else
                endPoint = points[0];
            AddCloseArrowHeadPoints(points, ref path, pen);
            isArrowHeadExist = true;
        }

        private void DrawOpenBeginArrowHead(Shape shape, PdfPen pen, RectangleF bounds, PointF[] linePoints, ref PointF endPoint, ref bool isArrowHeadExist, ref PdfPath path)
        {
            PointF[] points = FindArrowHeadPoints(shape, pen, bounds, linePoints, true, true);
            // A new figure is started so this shaft is not joined to the segments the end head
            // added.
            path.StartFigure();
            // The shaft runs to this head's base from the stored end-head base, or from
            // linePoints[1] when no end head set one.
            if (endPoint.X == 0 && endPoint.Y == 0)
                path.AddLine(linePoints[1].X, linePoints[1].Y, points[0].X, points[0].Y);
            else
                path.AddLine(endPoint.X, endPoint.Y, points[0].X, points[0].Y);
            path.CloseFigure();
            AddOpenArrowHeadPoints(points, ref path);
            isArrowHeadExist = true;
        }

        private void DrawCloseBeginArrowHead(Shape shape, PdfPen pen, RectangleF bounds, PointF[] linePoints, ref PointF endPoint, ref bool isArrowHeadExist, ref PdfPath path)
        {
            // Closed counterpart of the open begin head, using closed-head points and a filled
            // triangle.
            PointF[] points = FindArrowHeadPoints(shape, pen, bounds, linePoints, false, true);
            path.StartFigure();
            if (endPoint.X == 0 && endPoint.Y == 0)
                path.AddLine(linePoints[1].X, linePoints[1].Y, points[0].X, points[0].Y);
            else
                path.AddLine(endPoint.X, endPoint.Y, points[0].X, points[0].Y);
            path.CloseFigure();
            AddCloseArrowHeadPoints(points, ref path, pen);
            isArrowHeadExist = true;
        }

        private void AddCloseArrowHeadPoints(PointF[] points, ref PdfPath path, PdfPen pen)
        {
            // The triangle from points[1] to points[3] is added to the path as a closed polygon
            // and is also filled at once on Graphics with a solid brush in the pen's color.
            PointF[] closeArrowPoints = new PointF[3] { points[1], points[2], points[3] };
            path.AddPolygon(closeArrowPoints);
            path.CloseFigure();
            Graphics.FillPolygon(new SolidBrush((Color)pen.Color), closeArrowPoints);

        }

        private void AddOpenArrowHeadPoints(PointF[] points, ref PdfPath path)
        {
            // An open head is two connected segments meeting at points[2], with no edge added
            // between points[1] and points[3].
            path.AddLine(points[1], points[2]);
            path.AddLine(points[2], points[3]);
        }

        /// <summary>
        /// Picks the begin or end arrowhead width, then passes that end's length and the line width
        /// to the open-head table for that width. For a width other than Narrow, Medium or Wide,
        /// the ref values keep whatever the caller passed in.
        /// </summary>
        private void GetOpenArrowDefaultValues(Shape shape, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue, bool isFromBeginArrow)
        {
            LineEndWidth width = shape.LineFormat.EndArrowheadWidth;
            if (isFromBeginArrow)
                width = shape.LineFormat.BeginArrowheadWidth;

            LineEndLength length;

            switch (width)
            {
                case LineEndWidth.Narrow:
                    length = GetArrowHeadLength(shape, isFromBeginArrow);
                    GetOpenNarrowArrowDefaultValues(length, lineWidth, ref arrowLength, ref arrowAngle, ref adjustValue);
                    break;
                case LineEndWidth.Medium:
                    length = GetArrowHeadLength(shape, isFromBeginArrow);
                    GetOpenMediumArrowDefaultValues(length, lineWidth, ref arrowLength, ref arrowAngle, ref adjustValue);
                    break;
                case LineEndWidth.Wide:
                    length = GetArrowHeadLength(shape, isFromBeginArrow);
                    GetOpenWideArrowDefaultValues(length, lineWidth, ref arrowLength, ref arrowAngle, ref adjustValue);
                    break;
            }
        }

        /// <summary>
        /// Closed-head counterpart of GetOpenArrowDefaultValues, dispatching to the closed tables
        /// with the same fallback of leaving the ref values unchanged.
        /// </summary>
        private void GetCloseArrowDefaultValues(Shape shape, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue, bool isFromBeginArrow)
        {
            LineEndWidth width = shape.LineFormat.EndArrowheadWidth;
            if (isFromBeginArrow)
                width = shape.LineFormat.BeginArrowheadWidth;

            LineEndLength length;

            switch (width)
            {
                case LineEndWidth.Narrow:
                    length = GetArrowHeadLength(shape, isFromBeginArrow);
                    GetCloseNarrowArrowDefaultValues(length, lineWidth, ref arrowLength, ref arrowAngle, ref adjustValue);
                    break;
                case LineEndWidth.Medium:
                    length = GetArrowHeadLength(shape, isFromBeginArrow);
                    GetCloseMediumArrowDefaultValues(length, lineWidth, ref arrowLength, ref arrowAngle, ref adjustValue);
                    break;
                case LineEndWidth.Wide:
                    length = GetArrowHeadLength(shape, isFromBeginArrow);
                    GetCloseWideArrowDefaultValues(length, lineWidth, ref arrowLength, ref arrowAngle, ref adjustValue);
                    break;
            }
        }

        private LineEndLength GetArrowHeadLength(Shape shape, bool isFromBeginArrow)
        {
            LineEndLength length = shape.LineFormat.EndArrowheadLength;
            if (isFromBeginArrow)
                length = shape.LineFormat.BeginArrowheadLength;
            return length;
        }

        /// <summary>
        /// Closed narrow table. Pens up to 1 pt use fixed lengths, while wider pens scale with the
        /// width, some through Math.Round, which rounds halves to even. In every table the angle
        /// shrinks as the head gets longer, and for the same length it grows from narrow to wide.
        /// </summary>
        private void GetCloseNarrowArrowDefaultValues(LineEndLength arrowHeadLength, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue)
        {
            switch (arrowHeadLength)
            {
                case LineEndLength.Short:
                    // Short with a 2 pt pen gives length 0.74, angle 26 and adjust 2.3; with a 1
                    // pt pen the length is 3.375 × 0.8 = 2.7.
                    if (lineWidth <= 1)
                        arrowLength = 3.375f * 0.8f;
                    else
                        arrowLength = lineWidth * 0.37f;
                    arrowAngle = 26;
                    adjustValue = lineWidth * 1.15f;
                    break;
                case LineEndLength.Medium:
                    if (lineWidth <= 1)
                        arrowLength = 5.25f * 0.8f;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 0.97f);
                    arrowAngle = 18.5f;
                    adjustValue = lineWidth * 1.59f;
                    break;
                // Long with a 4 pt pen: Math.Round(8.2) gives length 8, with adjust 10.08.
                case LineEndLength.Long:
                    if (lineWidth <= 1)
                        arrowLength = 9;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 2.05f);
                    arrowAngle = 11.3f;
                    adjustValue = lineWidth * 2.52f;
                    break;
            }
        }

        /// <summary>
        /// Closed medium table; at each length its angle lies between the narrow and wide tables'
        /// angles.
        /// </summary>
        private void GetCloseMediumArrowDefaultValues(LineEndLength arrowHeadLength, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue)
        {
            switch (arrowHeadLength)
            {
                case LineEndLength.Short:
                    if (lineWidth <= 1)
                        arrowLength = 3.5f;
                    else
                        arrowLength = lineWidth * 0.845f;
                    arrowAngle = 37;
                    adjustValue = lineWidth * .83f;
                    break;
                case LineEndLength.Medium:
                    if (lineWidth <= 1)
                        arrowLength = 5;
                    else
                        arrowLength = lineWidth * 1.5f;
                    arrowAngle = 26.5f;
                    adjustValue = lineWidth * 1.15f;
                    break;
                // Long with a 2 pt pen: Math.Round(5.74) gives length 6, angle 16.65 and adjust
                // 3.5.
                case LineEndLength.Long:
                    if (lineWidth <= 1)
                        arrowLength = 8;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 2.87f);
                    arrowAngle = 16.65f;
                    adjustValue = lineWidth * 1.75f;
                    break;
            }
        }
        /// <summary>
        /// Closed wide table, holding the largest angles among the closed heads.
        /// </summary>
        private void GetCloseWideArrowDefaultValues(LineEndLength arrowHeadLength, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue)
        {
            switch (arrowHeadLength)
            {
                case LineEndLength.Short:
                    if (lineWidth <= 1)
                        arrowLength = 4.5f;
                    else
                        arrowLength = lineWidth * 1.36f;
                    arrowAngle = 51.5f;
                    adjustValue = lineWidth * .65f;
                    break;
                case LineEndLength.Medium:
                    if (lineWidth <= 1)
                        arrowLength = 6.2f;
                    else
                        arrowLength = lineWidth * 2.24f;
                    arrowAngle = 39.7f;
                    adjustValue = lineWidth * 0.78f;
                    break;
                // Long with a 3 pt pen: Math.Round(11.34) gives length 11, with adjust 3.39.
                case LineEndLength.Long:
                    if (lineWidth <= 1)
                        arrowLength = 9.45f;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 3.78f);
                    arrowAngle = 26.55f;
                    adjustValue = lineWidth * 1.13f;
                    break;
            }
        }

        /// <summary>
        /// Open narrow table; for the same pen width, width setting and length setting, every open
        /// length here and below exceeds the closed one.
        /// </summary>
        private void GetOpenNarrowArrowDefaultValues(LineEndLength arrowHeadLength, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue)
        {
            switch (arrowHeadLength)
            {
                case LineEndLength.Short:
                    if (lineWidth <= 1)
                        arrowLength = 5;
                    else
                        arrowLength = lineWidth * 2.8f;
                    arrowAngle = 32;
                    adjustValue = lineWidth * 0.9f;
                    break;
                // Medium with a 3 pt pen: 3 × 3.5 is exactly 10.5, and Math.Round rounds it to
                // even, giving length 10.
                case LineEndLength.Medium:
                    if (lineWidth <= 1)
                        arrowLength = 7;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 3.5);
                    arrowAngle = 22;
                    adjustValue = lineWidth * 1.3f;
                    break;
                case LineEndLength.Long:
                    if (lineWidth <= 1)
                        arrowLength = 9.5f;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 5);
                    arrowAngle = 15.5f;
                    adjustValue = lineWidth * 1.83f;
                    break;
            }
        }
        /// <summary>
        /// Open medium table; a pen of 1 pt or less gets length 7 for Medium, as in the narrow
        /// table, while the angle rises from 22 to 30.
        /// </summary>
        private void GetOpenMediumArrowDefaultValues(LineEndLength arrowHeadLength, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue)
        {
            switch (arrowHeadLength)
            {
                case LineEndLength.Short:
                    if (lineWidth <= 1)
                        arrowLength = 5.5f;
                    else
                        arrowLength = lineWidth * 3f;
                    arrowAngle = 41;
                    adjustValue = lineWidth * 0.75f;
                    break;
                case LineEndLength.Medium:
                    if (lineWidth <= 1)
                        arrowLength = 7;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 3.8);
                    arrowAngle = 30f;
                    adjustValue = lineWidth * 1;
                    break;
                case LineEndLength.Long:
                    if (lineWidth <= 1)
                        arrowLength = 10;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 5);
                    arrowAngle = 21f;
                    adjustValue = lineWidth * 1.35f;
                    break;
            }
        }
        private void GetOpenWideArrowDefaultValues(LineEndLength arrowHeadLength, float lineWidth, ref float arrowLength, ref float arrowAngle, ref float adjustValue)
        {
            switch (arrowHeadLength)
            {
                case LineEndLength.Short:
                    if (lineWidth <= 1)
                        arrowLength = 6.5f;
                    else
                        arrowLength = lineWidth * 3.7f;
                    arrowAngle = 52;
                    adjustValue = lineWidth * 0.65f;
                    break;
                // Medium with a 2 pt pen: Math.Round(8.4) gives length 8, equal to the thin-pen
                // value.
                case LineEndLength.Medium:
                    if (lineWidth <= 1)
                        arrowLength = 8;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 4.2);
                    arrowAngle = 40f;
                    adjustValue = lineWidth * 1;
                    break;
                case LineEndLength.Long:
                    if (lineWidth <= 1)
                        arrowLength = 10.5f;
                    else
                        arrowLength = (float)Math.Round(lineWidth * 5.7f);
                    arrowAngle = 29f;
                    adjustValue = lineWidth * 1f;
                    break;
            }
        }

        /// <summary>
        /// Returns an angle in degrees from the two points and the shape's flip flags. With both
        /// flips, a zero-width shape subtracts from 360 and any other from 180. With one flip, the
        /// helper's reference X is 0. Begin heads on shapes of nonzero width are turned a further
        /// 180, except in the single-flip case.
        /// </summary>
        private double FindAngleToLeftAndRightHeadPoint(Shape shape, PointF point1, PointF point2, bool isFromBeginArrow)
        {
            double leftAndRightAngle = 0;
            if (shape.FlipHorizantal && shape.FlipVertical)
            {
                if (shape.Width == 0)
                    leftAndRightAngle = 360 - RadianToDegree(FindArrowHeadAngleRadians(point1, point2, true));
                else
                    leftAndRightAngle = 180 - RadianToDegree(FindArrowHeadAngleRadians(point1, point2, true));
                if (isFromBeginArrow && shape.Width != 0)
                    leftAndRightAngle -= 180;
            }
            else if (shape.FlipVertical || shape.FlipHorizantal)
            {
                leftAndRightAngle = 360 - RadianToDegree(FindArrowHeadAngleRadians(point1, point2, false));
            }
            else
            {
                // With no flip, point1 (0,0) and point2 (10,10), the helper returns 3π/4 (135°),
                // giving 225, or 45 for a begin head on a shape of nonzero width.
                leftAndRightAngle = 360 - RadianToDegree(FindArrowHeadAngleRadians(point1, point2, true));
                if (isFromBeginArrow && shape.Width != 0)
                    leftAndRightAngle -= 180;
            }
            return leftAndRightAngle;
        }

        /// <summary>
        /// Difference in radians between the direction from a reference point on point2's row (at
        /// point1's X, or at X 0) to point2 and the direction from point2 back to point1. When the
        /// reference coincides with point2, the first Atan2 is of (0,0), which is 0. Example:
        /// point1 (0,0), point2 (10,10) with the flag set gives 0 − (−3π/4) = 3π/4.
        /// </summary>
        private double FindArrowHeadAngleRadians(PointF point1, PointF point2, bool isFromSeparateOrientation)
        {
            PointF pointA = new PointF(isFromSeparateOrientation ? point1.X : 0, point2.Y);
            PointF pointB = point2;
            PointF pointC = point2;
            PointF pointD = point1;
            return Math.Atan2((pointB.Y - pointA.Y), (pointB.X - pointA.X)) - Math.Atan2((pointD.Y - pointC.Y), (pointD.X - pointC.X));
        }

        /// <summary>
        /// Finds a head's base point by passing GetEndPoint an angle, a starting line point and the
        /// distance sqrt(w² + h²) − adjustValue. A 30 by 40 shape has a diagonal of 50, so with
        /// adjust 2.3 the distance is 47.7.
        /// </summary>
        private PointF FindBaseLineEndPoint(Shape shape, PointF[] linePoints, float adjustValue, bool isFromBeginArrow)
        {
            float x = 0, y = 0;
            // The condition reduces to FlipHorizantal alone, so horizontal flips with or without a
            // vertical one take this branch; here a zero-width shape subtracts from 360 and any
            // other from 180.
            if (shape.FlipHorizantal && shape.FlipVertical || shape.FlipHorizantal)
            {
                double degree = 0;
                if (shape.Width == 0)
                    degree = 360 - RadianToDegree(FindAngleRadians(linePoints, false));
                else
                    degree = 180 - RadianToDegree(FindAngleRadians(linePoints, false));
                GetEndPointForBaseLine(isFromBeginArrow, degree, Math.Sqrt((shape.Width * shape.Width) + (shape.Height * shape.Height)), adjustValue, linePoints, ref x, ref y);
            }
            else if (shape.FlipVertical)
            {
                double degree = 360 - RadianToDegree(FindAngleRadians(linePoints, false));
                GetEndPointForBaseLine(isFromBeginArrow, degree, Math.Sqrt((shape.Width * shape.Width) + (shape.Height * shape.Height)), adjustValue, linePoints, ref x, ref y);
            }
            else
            {
                // Unflipped shapes use the line's own angle against the horizontal, with
                // bottom-to-top orientation.
                double degree = RadianToDegree(FindAngleRadians(linePoints, true));
                GetEndPointForBaseLine(isFromBeginArrow, degree, Math.Sqrt((shape.Width * shape.Width) + (shape.Height * shape.Height)), adjustValue, linePoints, ref x, ref y);
            }
            return new System.Drawing.PointF(x, y);
        }

        private void GetEndPointForBaseLine(bool isFromBeginArrow, double degree, double length, float adjustValue, PointF[] linePoints, ref float x, ref float y)
        {
            // Begin heads start from linePoints[1] with the angle turned by 180, and end heads
            // start from linePoints[0]; either way the distance is the given length less
            // adjustValue.
            if (isFromBeginArrow)
            {
                degree -= 180;
                GetEndPoint(Degree2Radian(degree), (float)length - adjustValue, linePoints[1].X, linePoints[1].Y, ref x, ref y);
            }
            else
                GetEndPoint(Degree2Radian(degree), (float)length - adjustValue, linePoints[0].X, linePoints[0].Y, ref x, ref y);
        }

        /// <summary>
        /// Angle of the line against the horizontal, in radians. With isFromBottomToTop true it is
        /// the line direction minus the horizontal, so (0,0) to (30,40) gives about 0.927 (53.13°);
        /// with false the two terms swap and the sign flips, giving about −0.927.
        /// </summary>
        private double FindAngleRadians(PointF[] linePoints, bool isFromBottomToTop)
        {
            PointF pointA = linePoints[0];
            PointF pointB = new PointF(linePoints[1].X, isFromBottomToTop ? linePoints[1].Y : linePoints[0].Y);
            PointF pointC = linePoints[0];
            PointF pointD = new PointF(linePoints[1].X, isFromBottomToTop ? linePoints[0].Y : linePoints[1].Y);
            return Math.Atan2((pointB.Y - pointA.Y), (pointB.X - pointA.X)) - Math.Atan2((pointD.Y - pointC.Y), (pointD.X - pointC.X));
        }


        #endregion Helper Methods

        #endregion
    }
}
