/*
 * Draws paragraph borders made of two or three parallel strokes into the PDF graphics for the
 * left, right, top, bottom and between sides. Each side's dispatcher uses IsDoubleBorder to choose
 * a double-line or triple-line routine. That routine expands the border's style and LineWidth into
 * stroke and gap widths with GetBorderLineWidthArray, then builds one pen per stroke with GetPen.
 * It places each stroke at the running sum of earlier entries plus half its own width, and
 * lengthens or shortens stroke ends where a neighbouring border is flagged as the same. Between
 * borders also step around differing side borders by GetLeftRightLineWidth and can draw short
 * vertical joining strokes.
 */
using System;

using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.Pdf.Graphics;
using SPDFGraphics = Syncfusion.Pdf.Graphics.PdfGraphics;

using Syncfusion.DocIO.DLS;
using System.Drawing;
using Syncfusion.Pdf;
using DrawingGraphics = System.Drawing.Graphics;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    /// <summary>
    /// Class which contains methods to Get PDF data for the document.
    /// </summary>
    internal partial class PDFDrawingContext : DocumentLayouter
    {        
        /// <summary>
        /// Determines whether the given border type is multi-line border.
        /// </summary>
        private bool IsMultiLineParagraphBorder(BorderStyle borderType)
        {
            // The eleven styles listed here are the same ones GetBorderLineWidthArray expands into
            // three or five entries; every other style gives a single entry.
            switch (borderType)
            {
                case BorderStyle.Double:
                case BorderStyle.Triple:
                case BorderStyle.ThinThickSmallGap:
                case BorderStyle.ThickThinSmallGap:
                case BorderStyle.ThinThickThinSmallGap:
                case BorderStyle.ThinThickMediumGap:
                case BorderStyle.ThickThinMediumGap:
                case BorderStyle.ThinThickThinMediumGap:
                case BorderStyle.ThinThickLargeGap:
                case BorderStyle.ThickThinLargeGap:
                case BorderStyle.ThinThickThinLargeGap:
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Returns alternating stroke and gap widths across the border: three entries (stroke, gap,
        /// stroke) for double styles, five (stroke, gap, stroke, gap, stroke) for triple styles,
        /// one entry otherwise.
        /// </summary>
        private float[] GetBorderLineWidthArray(BorderStyle borderType, float lineWidth)
        {
            // Styles not matched by the switch keep this single entry, which holds the full
            // lineWidth.
            float[] width = new float[] { lineWidth };
            switch (borderType)
            {
                case BorderStyle.Double: 
                    width = new float[] {1f, 1f, 1f};
                    break;
                case BorderStyle.ThinThickSmallGap:
                    // Non-negative entries are multiples of lineWidth; negative entries are fixed
                    // widths whose magnitude is used as is, so here the gap and the thick stroke
                    // stay 0.75 at any lineWidth.
                    width = new float[] { 1f, -0.75f, -0.75f};
                    break;
                case BorderStyle.ThickThinSmallGap:
                    width = new float[] {-0.75f, -0.75f, 1f};
                    break;
                case BorderStyle.ThinThickMediumGap:
                    width = new float[] {1f, 0.5f, 0.5f};
                    break;
                case BorderStyle.ThickThinMediumGap:
                    width = new float[] {0.5f, 0.5f, 1f};
                    break;
                case BorderStyle.ThinThickLargeGap:
                    width = new float[] {-1.5f, 1f, -0.75f};
                    break;
                case BorderStyle.ThickThinLargeGap:
                    width = new float[] {-0.75f, 1f, -1.5f};
                    break;
                case BorderStyle.Triple:
                    width = new float[] {1f, 1f, 1f, 1f, 1f};
                    break;
                case BorderStyle.ThinThickThinSmallGap:
                    width = new float[] {-0.75f, -0.75f, 1f, -0.75f, -0.75f};
                    break;
                case BorderStyle.ThinThickThinMediumGap:
                    width = new float[] {0.5f, 0.5f, 1f, 0.5f, 0.5f};
                    break;
                case BorderStyle.ThinThickThinLargeGap:
                    width = new float[] { -0.75f, 1f, -1.5f, 1f, -0.75f};
                    break;
            }

            // Single-entry results go back as a fresh one-element array, so nothing is scaled and
            // the caller gets exactly lineWidth.
            if (width.Length == 1)
            {
               return new float[] { lineWidth };
            }

            // Example: ThinThickLargeGap with lineWidth 2 starts as {-1.5, 1, -0.75} and becomes
            // {1.5, 2, 0.75}; Double with lineWidth 0.5 becomes {0.5, 0.5, 0.5}, a total depth of
            // 1.5.
            for (int i = 0; i < width.Length; i++)
            {
                if (width[i] >= 0)
                {
                    width[i] *= lineWidth;
                }
                else
                {
                    width[i] = (float)Math.Abs(width[i]);
                }

            }
            return width;
        }

        /// <summary>
        /// True for exactly the seven styles whose width array has three entries. The side
        /// dispatchers send every other style to the triple-line routines, which read indices up to
        /// 4, so those routines expect a five-entry array.
        /// </summary>
        private bool IsDoubleBorder(Border border)
        {
            switch (border.BorderType)
            {
                case BorderStyle.Double:                
                case BorderStyle.ThinThickSmallGap:                
                case BorderStyle.ThickThinSmallGap:                                
                case BorderStyle.ThinThickMediumGap:                
                case BorderStyle.ThickThinMediumGap:                
                case BorderStyle.ThinThickLargeGap:                
                case BorderStyle.ThickThinLargeGap:                
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Picks the double or triple routine for a left border; the three flags pass through
        /// unchanged and only move stroke ends vertically.
        /// </summary>
        private void DrawMultiLineLeftBorder(Border leftBorder, PointF start, PointF end, bool isTopBorderSame,
            bool isBetweenBorderSame, bool isBottomBorderSame)
        {
            if (IsDoubleBorder(leftBorder))
            {
                DrawDoubleLineLeftBorder(leftBorder, start, end, isTopBorderSame, isBetweenBorderSame,
                    isBottomBorderSame);
            }
            else
            {
                DrawTripleLineLeftBorder(leftBorder, start, end, isTopBorderSame, isBetweenBorderSame,
                isBottomBorderSame);
            }
        }

        /// <summary>
        /// Draws two vertical strokes offset to the right of start.X: index 0 at half its width,
        /// index 2 after index 0 and the gap. The vertical run from start.Y to end.Y comes from the
        /// caller.
        /// </summary>
        private void DrawDoubleLineLeftBorder(Border leftBorder, PointF start, PointF end, bool isTopBorderSame,
            bool isBetweenBorderSame, bool isBottomBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(leftBorder.BorderType, leftBorder.LineWidth);
            PdfPen pen = GetPen(leftBorder.BorderType, lineWidths[0], leftBorder.Color);
            // Centring at half the pen width keeps the stroke's left edge on start.X. With {0.5,
            // 0.5, 0.5} this puts stroke 0 at start.X + 0.25 and stroke 2 at start.X + 1.25.
            PointF first = new PointF(start.X + lineWidths[0] / 2, start.Y);
            PointF second = new PointF(end.X + lineWidths[0] / 2, end.Y);
            // When the bottom border matches, stroke 0 continues past end.Y by the full depth w0 +
            // w1 + w2 and reaches the far side of the bottom border's strokes to close the corner.
            if (isBottomBorderSame)
                second = new PointF(second.X, second.Y + lineWidths[0] + lineWidths[1] + lineWidths[2]);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(leftBorder.BorderType, lineWidths[2], leftBorder.Color);
            first = new PointF(start.X + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2, start.Y);
            second = new PointF(end.X + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2, end.Y);
            // When the top or between border matches, stroke 2 starts w0 + w1 further along Y,
            // past the first stroke and gap of the border above.
            if (isTopBorderSame || isBetweenBorderSame)
                first = new PointF(first.X, first.Y + lineWidths[0] + lineWidths[1]);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Same layout as the double left border with five entries: strokes at indices 0, 2 and 4,
        /// each placed after every earlier stroke and gap.
        /// </summary>
        private void DrawTripleLineLeftBorder(Border leftBorder, PointF start, PointF end, bool isTopBorderSame,
            bool isBetweenBorderSame, bool isBottomBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(leftBorder.BorderType, leftBorder.LineWidth);
            PdfPen pen = GetPen(leftBorder.BorderType, lineWidths[0], leftBorder.Color);
            PointF first = new PointF(start.X + lineWidths[0] / 2, start.Y);
            PointF second = new PointF(end.X + lineWidths[0] / 2, end.Y);
            // Stroke 0 continues past end.Y by the sum of all five entries, the full depth of a
            // matching bottom border.
            if (isBottomBorderSame)
                second = new PointF(second.X, second.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3]
                    + lineWidths[4]);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(leftBorder.BorderType, lineWidths[2], leftBorder.Color);
            first = new PointF(start.X + (lineWidths[0] + lineWidths[1] + lineWidths[2] / 2), start.Y);
            second = new PointF(end.X + (lineWidths[0] + lineWidths[1] + lineWidths[2] / 2), end.Y);
            // The middle stroke is shortened at the top only for a matching top border, not a
            // between border, and lengthened at the bottom by w0 + w1 + w2.
            if (isTopBorderSame)
                first = new PointF(first.X, first.Y + lineWidths[0] + lineWidths[1]);
            if (isBottomBorderSame)
                second = new PointF(second.X, second.Y + lineWidths[0] + lineWidths[1] + lineWidths[2]);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(leftBorder.BorderType, lineWidths[4], leftBorder.Color);
            first = new PointF(start.X + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2, start.Y);
            second = new PointF(end.X + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2, end.Y);
            // Stroke 4 starts after four entries when the top or between border matches; it is
            // never lengthened at the bottom.
            if (isTopBorderSame || isBetweenBorderSame)
                first = new PointF(first.X, first.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3]);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Picks the double or triple routine for a right border, using the same flags as the
        /// left-side dispatcher.
        /// </summary>
        private void DrawMultiLineRightBorder(Border rightBorder, PointF start, PointF end, bool isTopBorderSame,
            bool isBetweenBorderSame, bool isBottomBorderSame)
        {
            if (IsDoubleBorder(rightBorder))
            {
                DrawDoubleLineRightBorder(rightBorder, start, end, isTopBorderSame, isBetweenBorderSame,
                    isBottomBorderSame);
            }
            else
            {
                DrawTripleLineRightBorder(rightBorder, start, end, isTopBorderSame, isBetweenBorderSame,
                isBottomBorderSame);
            }
        }

        /// <summary>
        /// Index 0 is the stroke nearest start.X. Its top end moves in for matching top or between
        /// borders, while index 2 is the one lengthened at the bottom, the reverse of the left
        /// border.
        /// </summary>
        private void DrawDoubleLineRightBorder(Border rightBorder, PointF start, PointF end, bool isTopBorderSame,
            bool isBetweenBorderSame, bool isBottomBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(rightBorder.BorderType, rightBorder.LineWidth);
            PdfPen pen = GetPen(rightBorder.BorderType, lineWidths[0], rightBorder.Color);
            PointF first = new PointF(start.X + lineWidths[0] / 2, start.Y);
            PointF second = new PointF(end.X + lineWidths[0] / 2, end.Y);
            // Stroke 0 starts after w0 + w1 along Y when the top or between border matches.
            if (isTopBorderSame || isBetweenBorderSame)
                first = new PointF(first.X, first.Y + lineWidths[0] + lineWidths[1]);
            
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(rightBorder.BorderType, lineWidths[2], rightBorder.Color);
            first = new PointF(start.X + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2, start.Y);
            second = new PointF(end.X + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2, end.Y);
            // Stroke 2 continues past end.Y by the full depth w0 + w1 + w2 when the bottom border
            // matches.
            if (isBottomBorderSame)
                second = new PointF(second.X, second.Y + lineWidths[0] + lineWidths[1] + lineWidths[2]);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Mirrors the triple left border: stroke 0 is shortened at the top by four entries, stroke
        /// 4 is lengthened at the bottom by all five, and the middle stroke follows the same rule
        /// as on the left.
        /// </summary>
        private void DrawTripleLineRightBorder(Border rightBorder, PointF start, PointF end, bool isTopBorderSame,
            bool isBetweenBorderSame, bool isBottomBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(rightBorder.BorderType, rightBorder.LineWidth);
            PdfPen pen = GetPen(rightBorder.BorderType, lineWidths[0], rightBorder.Color);
            PointF first = new PointF(start.X + lineWidths[0] / 2, start.Y);
            PointF second = new PointF(end.X + lineWidths[0] / 2, end.Y);
            if (isTopBorderSame || isBetweenBorderSame)
                first = new PointF(first.X, first.Y + lineWidths[0] +lineWidths[1] + lineWidths[2] + lineWidths[3]);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(rightBorder.BorderType, lineWidths[2], rightBorder.Color);
            first = new PointF(start.X + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2, start.Y);
            second = new PointF(end.X + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2, end.Y);
            // As on the left side, the middle stroke reacts to a matching top border but not to a
            // matching between border.
            if (isTopBorderSame)
                first = new PointF(first.X, first.Y + lineWidths[0] + lineWidths[1]);
            if (isBottomBorderSame)
                second = new PointF(second.X, second.Y + lineWidths[0] + lineWidths[1] + lineWidths[2]);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(rightBorder.BorderType, lineWidths[4], rightBorder.Color);
            // The grouping in the X sum does not change the value; it equals the offset on the
            // next line, w0 + w1 + w2 + w3 + w4 / 2.
            first = new PointF(start.X + lineWidths[0] + lineWidths[1] + (lineWidths[2] + lineWidths[3] + lineWidths[4]/2), start.Y);
            second = new PointF(end.X + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2, end.Y);
            if (isBottomBorderSame)
                second = new PointF(second.X, second.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4]);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Picks the double or triple routine for a top border; only the left and right flags
        /// apply, and they move stroke ends horizontally.
        /// </summary>
        private void DrawMultiLineTopBorder(Border topBorder, PointF start, PointF end, bool isLeftBorderSame,
            bool isRightBorderSame)
        {
            if (IsDoubleBorder(topBorder))
            {
                DrawDoubleLineTopBorder(topBorder, start, end, isLeftBorderSame, isRightBorderSame);
            }
            else
            {
                DrawTripleLineTopBorder(topBorder, start, end, isLeftBorderSame, isRightBorderSame);
            }
        }

        /// <summary>
        /// Draws two horizontal strokes offset along Y from start.Y, index 0 first. Stroke 0 always
        /// runs the full start-to-end length, and only stroke 2 is trimmed for matching side
        /// borders.
        /// </summary>
        private void DrawDoubleLineTopBorder(Border topBorder, PointF start, PointF end, bool isLeftBorderSame,
            bool isRightBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(topBorder.BorderType, topBorder.LineWidth);
            PdfPen pen = GetPen(topBorder.BorderType, lineWidths[0], topBorder.Color);
            // Half the pen width keeps the stroke's top edge on start.Y, the same centring the
            // vertical sides use on X.
            PointF first = new PointF(start.X, start.Y + lineWidths[0] / 2);
            PointF second = new PointF(end.X, end.Y + lineWidths[0] / 2);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(topBorder.BorderType, lineWidths[2], topBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            // With a matching left border, stroke 2 starts w0 + w1 further in. With {0.5, 0.5,
            // 0.5} and start.X 10 it begins at 11.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1], first.Y);
            // With a matching right border, stroke 2 ends w1 + w2 short of end.X; this uses the
            // later entries, which differ from w0 + w1 for the ThinThick and ThickThin styles.
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2]), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Stroke 0 spans the full length; the middle stroke is trimmed by two entries per matching
        /// side and stroke 4 by four.
        /// </summary>
        private void DrawTripleLineTopBorder(Border topBorder, PointF start, PointF end, bool isLeftBorderSame,
            bool isRightBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(topBorder.BorderType, topBorder.LineWidth);
            PdfPen pen = GetPen(topBorder.BorderType, lineWidths[0], topBorder.Color);
            PointF first = new PointF(start.X, start.Y + lineWidths[0] / 2);
            PointF second = new PointF(end.X, end.Y + lineWidths[0] / 2);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(topBorder.BorderType, lineWidths[2], topBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            // The middle stroke moves in by w0 + w1 on the left and w3 + w4 on the right.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1], first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[3] + lineWidths[4]), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(topBorder.BorderType, lineWidths[4], topBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2);
            // Stroke 4 moves in by w0..w3 on the left and w1..w4 on the right.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3], first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4]), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Picks the double or triple routine for a bottom border, with the same side flags as the
        /// top border.
        /// </summary>
        private void DrawMultiLineBottomBorder(Border bottomBorder, PointF start, PointF end, bool isLeftBorderSame,
            bool isRightBorderSame)
        {
            if (IsDoubleBorder(bottomBorder))
            {
                DrawDoubleLineBottomBorder(bottomBorder, start, end, isLeftBorderSame, isRightBorderSame);
            }
            else
            {
                DrawTripleLineBottomBorder(bottomBorder, start, end, isLeftBorderSame, isRightBorderSame);
            }
        }

        /// <summary>
        /// Reverse of the top border: the first stroke, nearest start.Y, is trimmed for matching
        /// sides, and the last stroke runs the full length.
        /// </summary>
        private void DrawDoubleLineBottomBorder(Border bottomBorder, PointF start, PointF end, bool isLeftBorderSame,
            bool isRightBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(bottomBorder.BorderType, bottomBorder.LineWidth);
            PdfPen pen = GetPen(bottomBorder.BorderType, lineWidths[0], bottomBorder.Color);
            PointF first = new PointF(start.X, start.Y + lineWidths[0] / 2);
            PointF second = new PointF(end.X, end.Y + lineWidths[0] / 2);
            // Trims stroke 0 with the same amounts the top border applies to its stroke 2: w0 + w1
            // on the left and w1 + w2 on the right.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1], first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2]), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(bottomBorder.BorderType, lineWidths[2], bottomBorder.Color);
            // Stroke 2 is never trimmed, so it spans start.X to end.X.
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Trims shrink from the first stroke to the last: stroke 0 by four entries per matching
        /// side, the middle stroke by two, and stroke 4 not at all.
        /// </summary>
        private void DrawTripleLineBottomBorder(Border bottomBorder, PointF start, PointF end, bool isLeftBorderSame,
            bool isRightBorderSame)
        {
            float[] lineWidths = GetBorderLineWidthArray(bottomBorder.BorderType, bottomBorder.LineWidth);
            PdfPen pen = GetPen(bottomBorder.BorderType, lineWidths[0], bottomBorder.Color);
            PointF first = new PointF(start.X, start.Y + lineWidths[0] / 2);
            PointF second = new PointF(end.X, end.Y + lineWidths[0] / 2);
            // Stroke 0 moves in by w0..w3 on the left and w1..w4 on the right.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3], first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4]), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(bottomBorder.BorderType, lineWidths[2], bottomBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1], first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2]), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);

            // Stroke 4 runs the full start-to-end length.
            pen = GetPen(bottomBorder.BorderType, lineWidths[4], bottomBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2);
            this.PDFGraphics.DrawLine(pen, first, second);
        }

        /// <summary>
        /// Picks the double or triple routine for a border between paragraphs. It also passes the
        /// side borders themselves and two overlap flags, which add short vertical joining strokes.
        /// </summary>
        private void DrawMultiLineBetweenBorder(Border betweenBorder, PointF start, PointF end, bool isLeftBorderSame, 
             bool isRightBorderSame, Border leftBorder, Border rightBorder, bool isOverlapLeft, bool isOverlapRight)
        {
            if (IsDoubleBorder(betweenBorder))
            {
                DrawDoubleLineBetweenBorder(betweenBorder, start, end, isLeftBorderSame, isRightBorderSame, leftBorder,
                    rightBorder, isOverlapLeft, isOverlapRight);
            }
            else
            {
                DrawTripleLineBetweenBorder(betweenBorder, start, end, isLeftBorderSame, isRightBorderSame, leftBorder,
                    rightBorder, isOverlapLeft, isOverlapRight);
            }
        }

        /// <summary>
        /// At a same-style side the line ends are trimmed like a top border. Next to a different
        /// side border, they start after that border's GetLeftRightLineWidth distance. With no side
        /// border, they run from start to end.
        /// </summary>
        private void DrawDoubleLineBetweenBorder(Border betweenBorder, PointF start, PointF end, bool isLeftBorderSame,
            bool isRightBorderSame, Border leftBorder, Border rightBorder, bool isOverlapLeft, bool isOverlapRight)
        {
            // A side border's widths are looked up only when it exists and is not flagged as the
            // same; otherwise they stay null and that end is either trimmed like a top border or
            // left unchanged.
            float[] lineWidths = GetBorderLineWidthArray(betweenBorder.BorderType, betweenBorder.LineWidth);
            float[] leftLineWidths = (leftBorder != null && !isLeftBorderSame)? GetBorderLineWidthArray(leftBorder.BorderType,
                leftBorder.LineWidth): null;
            float[] rightLineWidths = (rightBorder != null && !isRightBorderSame)? GetBorderLineWidthArray(rightBorder.BorderType,
                rightBorder.LineWidth): null;
            // firstPen is kept in its own variable because the overlap strokes below reuse it
            // after pen has been replaced.
            PdfPen firstPen = GetPen(betweenBorder.BorderType, lineWidths[0], betweenBorder.Color);
            PointF first = new PointF(start.X, start.Y + lineWidths[0] / 2);
            PointF second = new PointF(end.X, end.Y + lineWidths[0] / 2);
            // A matching left side takes precedence; a differing left border moves the start in by
            // its width less its far stroke. A single-line side border adds 0, because
            // GetLeftRightLineWidth returns 0 for one entry.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1], first.Y);
            else if (leftLineWidths != null)
                first = new PointF(first.X + GetLeftRightLineWidth(leftLineWidths, true), first.Y);
            // A differing right border pulls the end back by its width less the stroke nearest
            // start.X.
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2]), second.Y);
            else if (rightLineWidths != null)
                second = new PointF(second.X - GetLeftRightLineWidth(rightLineWidths, false), second.Y);
            this.PDFGraphics.DrawLine(firstPen, first, second);

            PdfPen pen = GetPen(betweenBorder.BorderType, lineWidths[2], betweenBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            // Both strokes of a double between border use the same end trimming, unlike the top
            // border, which trims only its second stroke.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1], first.Y);
            else if (leftLineWidths != null)
                first = new PointF(first.X + GetLeftRightLineWidth(leftLineWidths, true), first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2]), second.Y);
            else if (rightLineWidths != null)
                second = new PointF(second.X - GetLeftRightLineWidth(rightLineWidths, false), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);
                        
            // Overlap strokes are vertical and span the between border's full depth w0 + w1 + w2.
            // The left one sits at start.X + w0/2 and the right one at end.X - w0/2, both drawn
            // with the first stroke's pen.
            if(isOverlapRight || isOverlapLeft)
            {
                if(isOverlapLeft)
                {
                    first = new PointF(start.X + lineWidths[0] / 2, start.Y);
                    second = new PointF(start.X + lineWidths[0] / 2, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2]);
                    this.PDFGraphics.DrawLine(firstPen, first, second);

                }

                if (isOverlapRight)
                {
                    first = new PointF(end.X - lineWidths[0] / 2, end.Y);
                    second = new PointF(end.X - lineWidths[0] / 2, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2]);
                    this.PDFGraphics.DrawLine(firstPen, first, second);
                }
            }
        }

        /// <summary>
        /// Follows the double between border with five entries. The overlap flags also shorten the
        /// middle stroke's trimming and add two vertical strokes per overlapping side.
        /// </summary>
        private void DrawTripleLineBetweenBorder(Border betweenBorder, PointF start, PointF end, bool isLeftBorderSame,
             bool isRightBorderSame, Border leftBorder, Border rightBorder, bool isOverlapLeft, bool isOverlapRight)
        {
            float[] lineWidths = GetBorderLineWidthArray(betweenBorder.BorderType, betweenBorder.LineWidth);
            float[] leftLineWidths = (leftBorder != null && !isLeftBorderSame) ? GetBorderLineWidthArray(leftBorder.BorderType,
                 leftBorder.LineWidth) : null;
            float[] rightLineWidths = (rightBorder != null && !isRightBorderSame) ? GetBorderLineWidthArray(rightBorder.BorderType,
                rightBorder.LineWidth) : null;
            PdfPen firstPen = GetPen(betweenBorder.BorderType, lineWidths[0], betweenBorder.Color);
            PointF first = new PointF(start.X, start.Y + lineWidths[0] / 2);
            PointF second = new PointF(end.X, end.Y + lineWidths[0] / 2);
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3],
                    first.Y);
            else if (leftLineWidths != null)
                first = new PointF(first.X + GetLeftRightLineWidth(leftLineWidths, true), first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4]), second.Y);
            else if (rightLineWidths != null)
                second = new PointF(second.X - GetLeftRightLineWidth(rightLineWidths, false), second.Y);
            this.PDFGraphics.DrawLine(firstPen, first, second);

            PdfPen pen = GetPen(betweenBorder.BorderType, lineWidths[2], betweenBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2);
            // Because ?: binds looser than +, a set isOverlapLeft removes the whole w2 + w3 term.
            // The middle stroke then moves in by only w0 + w1 and reaches the inner vertical
            // overlap stroke.
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1] + (isOverlapLeft?0:lineWidths[2] + lineWidths[3]), first.Y);
            else if (leftLineWidths != null)
                first = new PointF(first.X + GetLeftRightLineWidth(leftLineWidths, true), first.Y);
            // On the right, isOverlapRight drops w1 + w2, so the end moves back by only w3 + w4.
            if (isRightBorderSame)
                second = new PointF(second.X - ((isOverlapRight ? 0 : lineWidths[1] + lineWidths[2]) + lineWidths[3] + lineWidths[4]), second.Y);
            else if (rightLineWidths != null)
                second = new PointF(second.X - GetLeftRightLineWidth(rightLineWidths, false), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);

            pen = GetPen(betweenBorder.BorderType, lineWidths[4], betweenBorder.Color);
            first = new PointF(start.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2);
            second = new PointF(end.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4] / 2);
            if (isLeftBorderSame)
                first = new PointF(first.X + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3], first.Y);
            else if (leftLineWidths != null)
                first = new PointF(first.X + GetLeftRightLineWidth(leftLineWidths, true), first.Y);
            if (isRightBorderSame)
                second = new PointF(second.X - (lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4]), second.Y);
            else if (rightLineWidths != null)
                second = new PointF(second.X - GetLeftRightLineWidth(rightLineWidths, false), second.Y);
            this.PDFGraphics.DrawLine(pen, first, second);

            // Each overlapping side gets two vertical strokes spanning all five entries: one at
            // the outer stroke's centre and one at the middle stroke's centre. Both use firstPen,
            // so both have width w0.
            if (isOverlapRight || isOverlapLeft)
            {
                if (isOverlapLeft)
                {
                    first = new PointF(start.X + lineWidths[0] / 2, start.Y);
                    second = new PointF(first.X, start.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4]);
                    this.PDFGraphics.DrawLine(firstPen, first, second);

                    // second keeps its Y from the outer stroke above, so both vertical strokes end
                    // at the same depth.
                    first = new PointF(start.X + lineWidths[0] + lineWidths[1] + lineWidths[2] / 2, start.Y);
                    second = new PointF(first.X, second.Y);
                    this.PDFGraphics.DrawLine(firstPen, first, second);
                }

                if (isOverlapRight)
                {
                    first = new PointF(end.X - lineWidths[0] / 2, end.Y);
                    second = new PointF(first.X, end.Y + lineWidths[0] + lineWidths[1] + lineWidths[2] + lineWidths[3] + lineWidths[4]);
                    this.PDFGraphics.DrawLine(firstPen, first, second);

                    // On the right the offsets are subtracted from end.X, mirroring the left pair.
                    first = new PointF(end.X - (lineWidths[0] + lineWidths[1] + lineWidths[2] / 2), end.Y);
                    second = new PointF(first.X, second.Y);
                    this.PDFGraphics.DrawLine(firstPen, first, second);
                }
            }
        }

        /// <summary>
        /// Returns how far a between border must step in beside a differing side border: that
        /// border's total width without the stroke farthest from the paragraph's inside edge, index
        /// 4 or 2 on the left and index 0 on the right.
        /// </summary>
        private float GetLeftRightLineWidth(float[] lineArray, bool isLeft)
        {
            float lineWidth = 0;
            // A five-entry array gives four entries. Example: right {0.75, 0.75, 3, 0.75, 0.75}
            // gives 0.75 + 3 + 0.75 + 0.75 = 5.25, and left gives the same sum starting at index
            // 0.
            if (lineArray.Length > 4)
            {
                lineWidth += lineArray[1] + lineArray[2] + lineArray[3];
                return lineWidth + (isLeft ? lineArray[0] : lineArray[4]);
            }
            // A three-entry array gives two entries. Example: {0.75, 0.75, 3} gives 1.5 on the
            // left and 3.75 on the right.
            if (lineArray.Length > 2)
            {
                lineWidth += lineArray[1];
                return lineWidth + (isLeft ? lineArray[0] : lineArray[2]);
            }
            // A single-entry array, from any single-line style, falls through to 0, so the between
            // border's ends are not moved for that side.
            return lineWidth;
        }
    }
}
