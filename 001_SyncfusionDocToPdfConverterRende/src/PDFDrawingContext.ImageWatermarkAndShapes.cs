/*
 * Draws picture watermarks, form checkboxes and drawing shapes onto the PDF page through the
 * shared PDFGraphics object. A picture watermark is placed by UpdatePictureWaterMarkPosition using
 * the picture's origin, alignment and wrapping settings, optionally lightened pixel by pixel, and
 * then drawn at integer-truncated bounds. A checkbox becomes a rectangle inset by the pen width,
 * crossed by two diagonals when checked. A shape gets a stroke pen and a path from
 * GetGraphicsPath, a thin fallback rectangle when its bounds are degenerate, an optional solid
 * fill and an outline, with the graphics transform reset before and after.
 */
using System.Drawing;
using RectangleF = System.Drawing.RectangleF;
using PointF = System.Drawing.PointF;
using Syncfusion.Layouting;
using WSize = System.Drawing.SizeF;
using Syncfusion.Pdf.Graphics;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
namespace Syncfusion.DocToPdfConverter.Rendering
{
    /// <summary>
    /// class which will holds the PDF specific drawing content
    /// </summary>
    internal partial class PDFDrawingContext : DocumentLayouter
    {      
        #region Private methods

        private void DrawImageWatermark(PictureWatermark pictureWatermark, RectangleF bounds, WPageSetup pageSetup)
        {
            // Works on a new Bitmap built from the picture, so the washout pass below edits this
            // copy and not pictureWatermark.Picture.
            Bitmap newImg = new Bitmap(pictureWatermark.Picture);
            // The incoming bounds become the picture's placed position, and Width and Height are
            // replaced by the picture's own size.
            bounds = UpdatePictureWaterMarkPosition(pictureWatermark.WordPicture, pageSetup, bounds);
            //Changes the brightness of the image.
            if (pictureWatermark.Washout)
            {
                // Washout visits every pixel with GetPixel and SetPixel, so the cost grows with
                // width times height, and each color passes through ChangeColorBrightness with
                // factor 0.8.
                for (int i = 0; i < newImg.Width; i++)
                {
                    for (int j = 0; j < newImg.Height; j++)
                    {
                        Color pixelColor = newImg.GetPixel(i, j);
                        pixelColor = ChangeColorBrightness(pixelColor, 0.8f);
                        newImg.SetPixel(i, j, pixelColor);
                    }
                }
                Syncfusion.Pdf.Graphics.PdfImage newPdfImage = Syncfusion.Pdf.Graphics.PdfImage.FromImage(newImg);
                // The int casts truncate toward zero, so X 10.7 becomes 10 and a width of 99.9
                // becomes 99.
                PDFGraphics.DrawImage(newPdfImage, new Rectangle((int)(bounds.X), (int)(bounds.Y), (int)(bounds.Width), (int)(bounds.Height)));
            }
            else
            {
                Syncfusion.Pdf.Graphics.PdfImage newPdfImage = Syncfusion.Pdf.Graphics.PdfImage.FromImage(newImg);
                PDFGraphics.DrawImage(newPdfImage, new Rectangle((int)(bounds.X), (int)(bounds.Y), (int)(bounds.Width), (int)(bounds.Height)));
            }
        }

        /// <summary>
        /// Calculate location according to the WordPicture settings
        /// </summary>
        /// <param name="bounds">Output image bounds</param>
        /// <returns>Calculated bounds</returns>
        private RectangleF UpdatePictureWaterMarkPosition(WPicture pic, WPageSetup pageSetup, RectangleF bounds)
        {
            TextWrappingStyle wrapStyle = pic.TextWrappingStyle;
            // Inline pictures skip positioning and keep the incoming X and Y; only their size is
            // replaced at the end.
            if (wrapStyle != TextWrappingStyle.Inline)
            {
                // These defaults are kept when no origin or alignment case below matches: the
                // offsets are added to the incoming bounds, so Top 72 plus VerticalPosition 20
                // gives 92.
                float top = bounds.Top + (float)pic.VerticalPosition;
                float left = bounds.Left + (float)pic.HorizontalPosition;
                switch (pic.VerticalOrigin)
                {
                    case VerticalOrigin.Page:
                    case VerticalOrigin.TopMargin:
                        // Page and TopMargin origins treat VerticalPosition as absolute on the
                        // page, and a Top, Center or Bottom alignment overrides it; with page
                        // height 792 and picture height 200, Center gives (792-200)/2 = 296.
                        top = (float)pic.VerticalPosition;
                        switch (pic.VerticalAlignment)
                        {
                            case Syncfusion.DocIO.ShapeVerticalAlignment.Top:
                                top = 0;
                                break;
                            case Syncfusion.DocIO.ShapeVerticalAlignment.Center:
                                top = (pageSetup.PageSize.Height - (float)pic.Height) / 2;
                                break;
                            case Syncfusion.DocIO.ShapeVerticalAlignment.Bottom:
                                top = pageSetup.PageSize.Height - (float)pic.Height;
                                break;
                        }
                        break;
                    case VerticalOrigin.Margin:
                        // Margin origin aligns inside the incoming bounds; any other alignment
                        // keeps the default offset from above.
                        switch (pic.VerticalAlignment)
                        {
                            case Syncfusion.DocIO.ShapeVerticalAlignment.Top:
                                top = (float)bounds.Y;
                                break;
                            case Syncfusion.DocIO.ShapeVerticalAlignment.Center:
                                // A picture no taller than the page is centered in bounds, so Y
                                // 72, height 648 and picture 200 give 72 + 224 = 296; a taller one
                                // is centered on the page and then shifted by half the difference
                                // between the top and bottom margins.
                                if (pic.Height <= pageSetup.PageSize.Height)
                                    top = (float)bounds.Y + (float)(bounds.Height - pic.Height) / 2;
                                else
                                {
                                    top = (pageSetup.PageSize.Height - (float)pic.Height) / 2;
                                    top += (pageSetup.Margins.Top - pageSetup.Margins.Bottom) / 2; ;
                                }
                                break;
                            case Syncfusion.DocIO.ShapeVerticalAlignment.Bottom:
                                top = (float)bounds.Y + bounds.Height - (float)pic.Height;
                                break;
                        }
                        break;
                }
                
                switch (pic.HorizontalOrigin)
                {
                    case HorizontalOrigin.Page:
                        // Page origin treats HorizontalPosition as absolute unless an alignment
                        // overrides it; Center on a 612-wide page with a 100-wide picture gives
                        // 256.
                        left = (float)pic.HorizontalPosition;
                        switch (pic.HorizontalAlignment)
                        {
                            case Syncfusion.DocIO.ShapeHorizontalAlignment.Center:
                                left = (float)(pageSetup.PageSize.Width - (float)pic.Width) / 2;
                                break;
                            case Syncfusion.DocIO.ShapeHorizontalAlignment.Left:
                                left = 0;
                                break;
                            case Syncfusion.DocIO.ShapeHorizontalAlignment.Right:
                                left = (float)(pageSetup.PageSize.Width - (float)pic.Width);
                                break;
                        }
                        break;
                    case HorizontalOrigin.Column:
                    case HorizontalOrigin.Margin:
                        // Column and Margin share the bounds-relative rules, and None keeps the
                        // default of bounds.Left plus HorizontalPosition.
                        switch (pic.HorizontalAlignment)
                        {
                            case Syncfusion.DocIO.ShapeHorizontalAlignment.None:
                                break;
                            case Syncfusion.DocIO.ShapeHorizontalAlignment.Center:
                                left = (float)bounds.X + (float)(bounds.Width - pic.Width) / 2;
                                break;
                            case Syncfusion.DocIO.ShapeHorizontalAlignment.Left:
                                left = (float)(bounds.Left);
                                break;
                            case Syncfusion.DocIO.ShapeHorizontalAlignment.Right:
                                left = (float)bounds.Left + (float)bounds.Width - (float)pic.Width;
                                break;
                        }

                        break;
                }
                switch (wrapStyle)
                {
                    case TextWrappingStyle.Square:
                    case TextWrappingStyle.Tight:
                    case TextWrappingStyle.Through:
                        // For Square, Tight and Through wrapping with a paragraph vertical origin,
                        // negative coordinates are clamped to zero, except in Word2013
                        // compatibility mode, where negative offsets are kept.
                        if (pic.VerticalOrigin == VerticalOrigin.Paragraph && (pic as OwnerHolder).Document.Settings.CompatibilityMode != CompatibilityMode.Word2013)
                        {
                            if (left < 0)
                                left = 0;

                            if (top < 0)
                                top = 0;
                        }
                        break;
                }
                bounds.X = left;
                bounds.Y = top;
            }
            // Size comes from the picture for both inline and floating pictures.
            bounds.Height = (float)pic.Height;
            bounds.Width = (float)pic.Width;
            return bounds;
        }
        internal void DrawCheckBox(WCheckBox checkbox, LayoutedWidget ltWidget)
        {
            // The border and cross use the checkbox's text color at a 0.7-point width.
            PdfPen pen = new PdfPen(new PdfColor(GetTextColor(checkbox.CharacterFormat)));
            pen.Width = 0.7f;
            //Draw Rectangle
            RectangleF rect = ltWidget.Bounds;
            // The box is inset by the pen width on each side, so 10x10 bounds at (0,0) give a
            // rectangle at (0.7,0.7) sized 8.6x8.6.
            RectangleF checkboxRect = new RectangleF(rect.X + pen.Width, ltWidget.Bounds.Y + pen.Width,
                ltWidget.Bounds.Width - 2 * pen.Width, ltWidget.Bounds.Height - 2 * pen.Width);
            PDFGraphics.DrawRectangle(pen, checkboxRect.X, checkboxRect.Y, checkboxRect.Width, checkboxRect.Height);
            //Draw cross (X).
            if (checkbox.Checked)
            {
                // Two corner-to-corner diagonals across the inset rectangle form the X.
                PointF sPoint = new PointF(checkboxRect.X, checkboxRect.Y);
                PointF ePoint = new PointF(checkboxRect.Right, checkboxRect.Bottom);
                PDFGraphics.DrawLine(pen, sPoint, ePoint);
                
                sPoint = new PointF(checkboxRect.Right, checkboxRect.Top);
                ePoint = new PointF(checkboxRect.Left, checkboxRect.Bottom);
                PDFGraphics.DrawLine(pen, sPoint, ePoint);
            }
        }
        #endregion
        #region Shape
        
        internal void DrawShape(Shape shape, LayoutedWidget ltWidget)
        {

            RectangleF bounds = ltWidget.Bounds;
            // Resetting here makes the shape ignore earlier transforms, and the reset at the end
            // hands later drawing the identity transform.
            PDFGraphics.ResetTransform();
            // The stroke color is LineFormat.Color if it is set, otherwise ForeColor, otherwise
            // black.
            Color strokeColor = shape.LineFormat.Color.IsEmpty ? (shape.LineFormat.ForeColor.IsEmpty ? Color.Black : shape.LineFormat.ForeColor) : shape.LineFormat.Color;
            PdfPen pen = new PdfPen(new PdfColor(strokeColor));
            pen.Width = (float)shape.LineFormat.Weight;
            // The pen is passed by reference, so GetGraphicsPath can replace it, and every later
            // stroke uses the pen it leaves.
            PdfPath path = GetGraphicsPath(shape, bounds, ref pen);
            // The XOR is true only when exactly one dimension is non-positive, as for a straight
            // line whose path came back empty; it then gets a rectangle 0.1 thick. Horizontal
            // rules, and bounds that are fully positive or fully non-positive, skip this.
            if (!shape.IsHorizontalRule && path.PointCount == 0 && (bounds.Width <= 0 ^ bounds.Height <= 0))
            {
                if (bounds.Width <= 0)
                {
                    bounds.Width = 0.1f;
                }
                else if (bounds.Height <= 0)
                {
                    bounds.Height = 0.1f;
                }
                path.AddRectangle(bounds);
            }
            // An empty path draws nothing, not even the outline.
            if (path.PointCount > 0)
            {
                // Fill runs only when filling is enabled and the shape type is not excluded by
                // IsShapeNeedToBeFill.
                if (shape.FillFormat.Fill && IsShapeNeedToBeFill(shape.AutoShapeType))
                {
                    Color fillColor = !shape.FillFormat.Color.IsEmpty ? shape.FillFormat.Color : (!shape.FillFormat.ForeColor.IsEmpty ? shape.FillFormat.ForeColor : Color.Empty);
                    // A gradient fill with stops is drawn as one solid color taken from the last
                    // stop.
                    if (shape.FillFormat.FillType == FillType.FillGradient && shape.FillFormat.GradientFill != null && shape.FillFormat.GradientFill.GradientStops.Count > 0)
                    {
                        GradientStop gradientStop = shape.FillFormat.GradientFill.GradientStops[shape.FillFormat.GradientFill.GradientStops.Count - 1];
                        fillColor = gradientStop.Color;
                    }
                    // An empty color means no fill was resolved, so only the outline may be drawn.
                    if (fillColor != Color.Empty)
                    {
                        PdfBrush brush = new PdfSolidBrush(fillColor);
                        PDFGraphics.DrawPath(brush, path);
                    }
                }
                if (shape.LineFormat.Line)
                {
                    // The DBlue line style is drawn as two parallel strokes, but only for
                    // unflipped shapes without Triangle or Open arrowheads; every other case
                    // strokes the path once.
                    if (shape.LineFormat.Style == LineStyle.DBlue && !shape.FlipHorizantal && !shape.FlipVertical && !IsArrowPreserved(shape))
                    {
                        DrawLineShapeBasedOnLineType(shape, bounds, pen);
                    }
                    else
                    {
                        PDFGraphics.DrawPath(pen, path);
                    }
                }
            }
            PDFGraphics.ResetTransform();
        }

        /// <summary>
        /// Drawing the Line Shapes.
        /// </summary>
        /// <param name="shape">Shape to be drawing.</param>
        /// <param name="bounds">Bounds of the shape.</param>
        /// <param name="pen">Pen to draw the lines.</param>
        private void DrawLineShapeBasedOnLineType(Shape shape, RectangleF bounds, PdfPen pen)
        {
            // Each stroke gets a third of the pen width, and the copy is shifted right by two
            // widths; a weight of 3 gives 1-point strokes whose centers are 2 points apart,
            // leaving a 1-point gap.
            pen.Width = pen.Width / 3;
            PdfPath path = new PdfPath();
            PointF[] points = GetLinePointsBasedOnFlip(shape, bounds);
            path.AddLines(points);
            PDFGraphics.DrawPath(pen, path);
            
            // The points array must hold at least two points; only the first two are shifted, and
            // any further points keep their position in the second path.
            PointF point1 = points[0];
            PointF point2 = points[1];
            point1.X = (point1.X + pen.Width * 2);
            point2.X = (point2.X + pen.Width * 2);
            points[0] = point1;
            points[1] = point2;
            PdfPath secondPath = new PdfPath();
            secondPath.AddLines(points);
            PDFGraphics.DrawPath(pen, secondPath);
        }

        /// <summary>
        /// Returns true when either end has a Triangle or Open arrowhead, checking the end first
        /// and then the beginning; any other style gives false.
        /// </summary>
        private bool IsArrowPreserved(Shape shape)
        {
            ArrowheadStyle endArrowHead = shape.LineFormat.EndArrowheadStyle;
            switch ((endArrowHead))
            {
                case ArrowheadStyle.Triangle:
                case ArrowheadStyle.Open:
                     return true;
            }
            ArrowheadStyle beginArrowHead = shape.LineFormat.BeginArrowheadStyle;
            switch ((beginArrowHead))
            {
                case ArrowheadStyle.Triangle:
                case ArrowheadStyle.Open:
                     return true;
            }
            return false;
        }

        /// <summary>
        /// Determines whether the Shape need to be fill or not.
        /// </summary>
        /// <param name="shapeType">Specifies the type of the shape.</param>
        /// <returns>true if it does need to be fill the shape else false.</returns>
        private bool IsShapeNeedToBeFill(AutoShapeType shapeType)
        {
            // LineInverse and the two accent border callouts are never filled, and every other
            // shape type is.
            switch (shapeType)
            {
                case AutoShapeType.LineInverse:
                case AutoShapeType.AccentBorderCallout1:
                case AutoShapeType.AccentBorderCallout2:
                    return false;
            }
            return true;
        }
        #endregion
    }
}
