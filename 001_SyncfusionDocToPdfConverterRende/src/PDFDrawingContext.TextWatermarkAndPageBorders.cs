/*
 * Renders page-level decorations into the PDF: text watermarks and page borders. Watermarks are
 * drawn as text on a System.Drawing bitmap, encoded to PNG and placed on PDFGraphics, either flat
 * or rotated by -45 degrees. In the rotated case, DirectPDFSave and Restore bracket the transform
 * so it stays local. Page borders are drawn as up to four independent lines. Their endpoints come
 * either straight from the page edges or from the Get*BorderPoints helpers, which work from the
 * header, footer and page bounds. GetFontSize and ChangeColorBrightness serve only
 * DrawTextWatermark, and the two widget helpers classify layouted widgets.
 */
using System;
using System.Linq;
using System.Drawing;
using System.IO;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.Layouting;
using Syncfusion.Pdf.Graphics;
using Syncfusion.Pdf.Tables;
using Syncfusion.Pdf.Parsing;
using Syncfusion.Pdf;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    internal partial class PDFDrawingContext:DocumentLayouter
    {
        /// <summary>
        /// Returns the table cell behind a layouted widget, unwrapping a SplitWidgetContainer to
        /// its RealWidgetContainer. Any other widget kind returns null. A split container whose
        /// real container is not a WTableCell also returns null, because the as-cast yields null.
        /// </summary>
        WTableCell GetCellWidget(LayoutedWidget ltWidget)
        {
            if (ltWidget.Widget is WTableCell)
                return ltWidget.Widget as WTableCell;
            if (ltWidget.Widget is SplitWidgetContainer)
                return (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer as WTableCell;
            return null;
        }
        /// <summary>
        /// Decides whether a picture, chart, shape or text box floats and so can overlap text. Each
        /// kind qualifies when its wrapping is neither Inline nor TopAndBottom. The exception is an
        /// object below text with Behind or InFrontOfText wrapping in a document not in Word2013
        /// compatibility mode. Example: a Shape with Behind wrapping and IsBelowText set returns
        /// true in Word2013 mode but false in any other mode. A widget of any other type returns
        /// false.
        /// </summary>
        bool IsOverLappedShapeWidget(LayoutedWidget ltWidget)
        {
            if (ltWidget.Widget is WPicture && (ltWidget.Widget as WPicture).TextWrappingStyle != TextWrappingStyle.Inline && (ltWidget.Widget as WPicture).TextWrappingStyle != TextWrappingStyle.TopAndBottom && !((ltWidget.Widget as WPicture).Document.Settings.CompatibilityMode != CompatibilityMode.Word2013 && (ltWidget.Widget as WPicture).IsBelowText && ((ltWidget.Widget as WPicture).TextWrappingStyle == TextWrappingStyle.Behind || (ltWidget.Widget as WPicture).TextWrappingStyle == TextWrappingStyle.InFrontOfText)))
                return true;
            if (ltWidget.Widget is WChart && (ltWidget.Widget as WChart).WrapFormat.TextWrappingStyle != TextWrappingStyle.Inline && (ltWidget.Widget as WChart).WrapFormat.TextWrappingStyle != TextWrappingStyle.TopAndBottom && !((ltWidget.Widget as WChart).Document.Settings.CompatibilityMode != CompatibilityMode.Word2013 && (ltWidget.Widget as WChart).IsBelowText && ((ltWidget.Widget as WChart).WrapFormat.TextWrappingStyle == TextWrappingStyle.Behind || (ltWidget.Widget as WChart).WrapFormat.TextWrappingStyle == TextWrappingStyle.InFrontOfText)))
                return true;
            if (ltWidget.Widget is Shape && (ltWidget.Widget as Shape).WrapFormat.TextWrappingStyle != TextWrappingStyle.Inline && (ltWidget.Widget as Shape).WrapFormat.TextWrappingStyle != TextWrappingStyle.TopAndBottom && !((ltWidget.Widget as Shape).Document.Settings.CompatibilityMode != CompatibilityMode.Word2013 && (ltWidget.Widget as Shape).IsBelowText && ((ltWidget.Widget as Shape).WrapFormat.TextWrappingStyle == TextWrappingStyle.Behind || (ltWidget.Widget as Shape).WrapFormat.TextWrappingStyle == TextWrappingStyle.InFrontOfText)))
                return true;
            // Text boxes keep wrapping and IsBelowText on TextBoxFormat. The test is written as
            // "Word2013 or not below-text-behind/in-front", which is the same rule as the negated
            // form used for the other three kinds.
            return ltWidget.Widget is WTextBox && (ltWidget.Widget as WTextBox).TextBoxFormat.TextWrappingStyle != TextWrappingStyle.Inline && (ltWidget.Widget as WTextBox).TextBoxFormat.TextWrappingStyle != TextWrappingStyle.TopAndBottom && ((ltWidget.Widget as WTextBox).Document.Settings.CompatibilityMode == CompatibilityMode.Word2013 || !((ltWidget.Widget as WTextBox).TextBoxFormat.IsBelowText && ((ltWidget.Widget as WTextBox).TextBoxFormat.TextWrappingStyle == TextWrappingStyle.Behind || (ltWidget.Widget as WTextBox).TextBoxFormat.TextWrappingStyle == TextWrappingStyle.InFrontOfText)));
        }
        /// <summary>
        /// Order matters here: the font size is fixed first, and the diagonal width is taken from
        /// the incoming bounds. Only after that are the bounds recentered and shrunk to the
        /// watermark shape, and the text bitmap drawn into them.
        /// </summary>
        private void DrawTextWatermark(TextWatermark textWatermark,RectangleF bounds)
        {
            TextWatermark watermark = textWatermark;
            // A Size of exactly 1 is treated as automatic. GetFontSize then returns the largest
            // whole point size, starting from 8, whose measured text width still fits the shape
            // width. Any other Size is used as the font size directly.
            Font font = new Font(watermark.FontName, textWatermark.Size == 1 ? GetFontSize(textWatermark) : watermark.Size);
            // For bold Arial Narrow, non-breaking spaces are turned into ordinary spaces before
            // measuring and drawing. The result is written back to textWatermark.Text, so the
            // change stays on the watermark object after this call.
            if (font.Name == "Arial Narrow" && font.Style == FontStyle.Bold)
                textWatermark.Text= textWatermark.Text.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
            // When the bounds are portrait or square, rotate is set, and width becomes the
            // diagonal of a square on the shorter side, side times the square root of 2. Example:
            // bounds 600 by 800 give rotate true and width about 848.5. Bounds 800 by 600 give
            // rotate false and the same 848.5. Width is used only by the landscape diagonal
            // translation.
            bool rotate = false;
            float width = 0;
            if (bounds.Width <= bounds.Height)
            {
                rotate = true;
                width = (float)Math.Sqrt((2 * (bounds.Width * bounds.Width)));
            }
            else
                width = (float)Math.Sqrt(2 * (bounds.Height * bounds.Height));
            // Bounds are recentered on their original center and resized to the shape. In
            // automatic size, the shape's pixel dimensions are divided by 20. Example: bounds X 0
            // and width 600 with ShapeWidthInPixels 8000 give width 400 and X = 0 + 300 - 200 =
            // 100.
            if (watermark.Size == 1)
            {
                bounds.X += bounds.Width / 2 - textWatermark.ShapeWidthInPixels / 20 / 2;
                bounds.Y += bounds.Height / 2 - textWatermark.ShapeHeightInPixels / 20 / 2;
                bounds.Height = textWatermark.ShapeHeightInPixels / 20;
                bounds.Width = textWatermark.ShapeWidthInPixels / 20;
            }
            else
            {
                // With an explicit size, ShapeSize is used as is, centered the same way: bounds
                // width 600 and shape width 200 give X offset 200.
                bounds.X = bounds.X + ((bounds.Width / 2) - (textWatermark.ShapeSize.Width / 2));
                bounds.Y = bounds.Y + ((bounds.Height / 2) - (textWatermark.ShapeSize.Height / 2));
                bounds.Height = textWatermark.ShapeSize.Height;
                bounds.Width= textWatermark.ShapeSize.Width;
			}
	        // The four branches share one pipeline: measure, bitmap, draw text, PNG, PdfImage,
	        // DrawImage. They differ only in two things. The diagonal layout adds a rotation and
	        // translation, and the semitransparent option lightens the color.
	        if (watermark.Layout==WatermarkLayout.Diagonal)
	        {
		        if(watermark.Semitransparent)
		        {
			        // The text is measured on a throwaway 1x1 bitmap, because MeasureString needs
			        // a Graphics. A new bitmap of the measured size, truncated to whole pixels, is
			        // then made from it and gets its own Graphics for drawing.
			        Bitmap image = new Bitmap(1, 1);
			        int widthimage = 0;
			        int heightimage=0;
			        Graphics graphics = Graphics.FromImage(image);
			        widthimage = (int)graphics.MeasureString(textWatermark.Text, font).Width;
			        heightimage = (int)graphics.MeasureString(textWatermark.Text, font).Height;
			        image = new Bitmap(image, new Size(widthimage, heightimage));
			        graphics = Graphics.FromImage(image);
			        // Antialiasing and high-quality smoothing and interpolation are set before
			        // DrawString so the text edges in the rasterized watermark are smooth.
			        graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
			        graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
			        graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
			        Color color = textWatermark.Color;
			        // Semitransparency is emulated by blending the color halfway toward white, not
			        // by alpha. Example: pure red (255,0,0) becomes (255,127,127).
			        color = ChangeColorBrightness(color, 0.5f);
			        // The text is drawn at the bitmap origin, so it fills the bitmap sized from
			        // the same measurement.
			        graphics.DrawString(textWatermark.Text, font,
							new SolidBrush(color), 0, 0);
			        // The graphics state is saved so that the rotation and translation below are
			        // undone by Restore after the image is drawn. Without it, the -45 degree
			        // transform would also apply to everything drawn on the page afterwards.
			        System.Drawing.Drawing2D.GraphicsState graphicsState = PDFGraphics.DirectPDFSave();
			        // centerX is taken from the already recentered bounds; it feeds only the
			        // portrait translation.
			        float centerX = bounds.X + bounds.Width / 2;
			        // The rotation is prepended, so it acts on the coordinates passed to the
			        // following calls before the transform already on the graphics.
			        this.PDFGraphics.RotateTransform(-45f, System.Drawing.Drawing2D.MatrixOrder.Prepend);
			        // Portrait pages shift by -centerX and -50 and draw at 83% of the shape width.
			        // Landscape pages shift by half of three quarters of the diagonal width and
			        // draw at three quarters of the shape width. Example: landscape 800 by 600
			        // gives width 848.5, so the x shift is -318.2.
			        if (rotate)
			        {
				        this.PDFGraphics.TranslateTransform(-centerX, -50);
				        bounds.Width = (float)(bounds.Width*0.83);
			        }
			        else
			        {
				        this.PDFGraphics.TranslateTransform(-(3*width/4)/2, 50);
				        bounds.Width = 3*(bounds.Width)/4;
			        }
			        // The bitmap is encoded as PNG into memory and loaded as a PdfImage. The
			        // stream and bitmap are disposed once that PdfImage exists.
			        MemoryStream imageStream = new MemoryStream();
			        image.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png);
			        PdfImage watermarkImage = PdfImage.FromStream(imageStream);
			        imageStream.Dispose();
			        image.Dispose();
					// The image is stretched to the truncated integer bounds. The measured text
					// size therefore only sets the bitmap's resolution, while the drawn size comes
					// from the shape size and the width scaling above.
					this.PDFGraphics.DrawImage(watermarkImage, new Rectangle((int)bounds.X, (int)bounds.Y, (int)bounds.Width, (int)bounds.Height));
			        // Restore pops the state saved by DirectPDFSave, ending the rotation before
			        // any later drawing.
			        this.PDFGraphics.Restore(graphicsState);
		        }
		        else
		        {
			        // Same pipeline as the semitransparent diagonal branch, but the watermark
			        // color is used unchanged.
			        Bitmap image = new Bitmap(1, 1);
			        int widthimage = 0;
			        int heightimage=0;
			        Graphics graphics = Graphics.FromImage(image);
			        widthimage = (int)graphics.MeasureString(textWatermark.Text, font).Width;
			        heightimage = (int)graphics.MeasureString(textWatermark.Text, font).Height;
			        image = new Bitmap(image, new Size(widthimage, heightimage));
			        graphics = Graphics.FromImage(image);
			        graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
			        graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
			        graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
			        Color color = textWatermark.Color;
			        // The color is taken straight from the watermark, so this branch draws with
			        // its full brightness.
			        graphics.DrawString(textWatermark.Text, font,
						new SolidBrush(color), 0, 0);
			        // The save, rotate and translate steps and the width scaling match the
			        // semitransparent diagonal branch, so both options place the text identically.
			        System.Drawing.Drawing2D.GraphicsState graphicsState = PDFGraphics.DirectPDFSave();
			        float centerX = bounds.X + bounds.Width / 2;
			        PDFGraphics.RotateTransform(-45f, System.Drawing.Drawing2D.MatrixOrder.Prepend);
			        if (rotate)
			        {
				        this.PDFGraphics.TranslateTransform(-centerX, -50);
				        bounds.Width = (float)(bounds.Width*0.83);
			        }
			        else
			        {
				        this.PDFGraphics.TranslateTransform(-(3*width/4)/2, 50);
				        bounds.Width = 3*bounds.Width/4;
			        }
			        MemoryStream imageStream = new MemoryStream();
			        image.Save(imageStream, System.Drawing.Imaging.ImageFormat.Png);
			        PdfImage watermarkImage = PdfImage.FromStream(imageStream);
			        imageStream.Dispose();
			        image.Dispose();
			        this.PDFGraphics.DrawImage(watermarkImage, new Rectangle((int)bounds.X, (int)bounds.Y, (int)bounds.Width, (int)bounds.Height));
			        this.PDFGraphics.Restore(graphicsState);
		        }
	        }
	        else
	        {
		        // The horizontal layout uses no save, rotation or translation. The image is drawn
		        // directly into the recentered bounds at the full shape width.
		        if(watermark.Semitransparent)
		        {
			        Bitmap image = new Bitmap(1, 1);
			        int widthimage = 0;
			        int heightimage=0;
			        Graphics graphics = Graphics.FromImage(image);
			        widthimage = (int)graphics.MeasureString(textWatermark.Text, font).Width;
			        heightimage = (int)graphics.MeasureString(textWatermark.Text, font).Height;
			        image = new Bitmap(image, new Size(widthimage, heightimage));
			        graphics = Graphics.FromImage(image);
			        graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
			        graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
			        graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
			        Color color = textWatermark.Color;
			        // Same halfway-to-white blend as the diagonal branch, so both layouts look
			        // alike when semitransparent.
			        color = ChangeColorBrightness(color, 0.5f);
			        graphics.DrawString(textWatermark.Text, font,
						new SolidBrush(color), 0, 0);
			        MemoryStream stream = new MemoryStream();
			        image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
			        PdfImage pdfTopHeader = PdfImage.FromStream(stream);
			        stream.Dispose();
			        image.Dispose();
                    // The image is stretched to the shape-sized bounds, truncated to whole units.
                    this.PDFGraphics.DrawImage(pdfTopHeader, new Rectangle((int)bounds.X, (int)bounds.Y, (int)bounds.Width, (int)bounds.Height));
		        }
		        else
		        {
			        // The unlightened horizontal case is the plainest path: measure, rasterize
			        // with the original color, draw flat.
			        Bitmap image = new Bitmap(1, 1);
			        int widthimage = 0;
			        int heightimage=0;
			        Graphics graphics = Graphics.FromImage(image);
			        widthimage = (int)graphics.MeasureString(textWatermark.Text, font).Width;
			        heightimage = (int)graphics.MeasureString(textWatermark.Text, font).Height;
			        image = new Bitmap(image, new Size(widthimage, heightimage));
			        graphics = Graphics.FromImage(image);
			        graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias;
			        graphics.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality;
			        graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic;
			        Color color = textWatermark.Color;
			        graphics.DrawString(textWatermark.Text, font,
						new SolidBrush(color), 0, 0);
			        MemoryStream stream = new MemoryStream();
			        image.Save(stream, System.Drawing.Imaging.ImageFormat.Png);
			        PdfImage pdfTopHeader = PdfImage.FromStream(stream);
			        stream.Dispose();
			        image.Dispose();
					this.PDFGraphics.DrawImage(pdfTopHeader, new Rectangle((int)bounds.X, (int)bounds.Y, (int)bounds.Width, (int)bounds.Height));
		        }

	        }
            // The font is released only after whichever branch ran has used it for measuring and
            // drawing.
            font.Dispose();
        }
        /// <summary>
        /// A negative factor darkens the color by scaling each channel by 1 + factor. A zero or
        /// positive factor lightens it by moving each channel that fraction of the way toward 255.
        /// Alpha is kept. Results are truncated to int, and factors between -1 and 1 keep channels
        /// within 0–255, which Color.FromArgb requires. Example: -0.25 on 200 gives 150, and 0.5 on
        /// 100 gives 177.
        /// </summary>
        private Color ChangeColorBrightness(Color color, float correctionFactor)
        {
            float red = (float)color.R;
            float green = (float)color.G;
            float blue = (float)color.B;
            if (correctionFactor < 0)
            {
                correctionFactor = 1 + correctionFactor;
                red *= correctionFactor;
                green *= correctionFactor;
                blue *= correctionFactor;
            }
            else
            {
                red = (255 - red) * correctionFactor + red;
                green = (255 - green) * correctionFactor + green;
                blue = (255 - blue) * correctionFactor + blue;
            }
            return Color.FromArgb((int)color.A, (int)red, (int)green, (int)blue);
        }
	    /// <summary>
	    /// Each side is drawn only when its BorderType is not None, as its own line. PageEdge
	    /// measures inward from the paper edges by each side's Space. Text takes endpoints from the
	    /// helpers, which place the lines outside the text, header or footer. Any other offset
	    /// setting draws nothing.
	    /// </summary>
	    internal void DrawPageBorder(WPageSetup pageSetup,RectangleF headerBounds,RectangleF footerBounds,RectangleF pageBounds)
	    {
		    switch(pageSetup.PageBorderOffsetFrom)
		        {
		            case PageBorderOffsetFrom.PageEdge:
			            {
				            // The spaces are read once and reused as insets for the corner points
				            // shared by adjacent sides. Each pair of adjacent sides therefore
				            // meets at the same corner.
				            float leftSpace = pageSetup.Borders.Left.Space;
				            float rightSpace = pageSetup.Borders.Right.Space;
				            float topSpace = pageSetup.Borders.Top.Space;
				            float bottomSpace = pageSetup.Borders.Bottom.Space;
				            // Example: a 612 by 792 page with all spaces 24 draws the left line
				            // from (24,24) to (24,768).
				            if(pageSetup.Borders.Left.BorderType != BorderStyle.None)
					            DrawBorder(pageSetup.Borders.Left,
						            new PointF(leftSpace, topSpace),
						            new PointF(leftSpace, pageSetup.PageSize.Height-bottomSpace));
				            if(pageSetup.Borders.Right.BorderType != BorderStyle.None)
					            DrawBorder(pageSetup.Borders.Right,
						            new PointF(pageSetup.PageSize.Width-rightSpace, topSpace),
						            new PointF(pageSetup.PageSize.Width-rightSpace, pageSetup.PageSize.Height-bottomSpace));
				            if(pageSetup.Borders.Top.BorderType != BorderStyle.None)
					            DrawBorder(pageSetup.Borders.Top,
						            new PointF(leftSpace, topSpace),
						            new PointF(pageSetup.PageSize.Width-rightSpace, topSpace));
				            if(pageSetup.Borders.Bottom.BorderType != BorderStyle.None)
					            DrawBorder(pageSetup.Borders.Bottom,
						            new PointF(leftSpace, pageSetup.PageSize.Height-bottomSpace),
						            new PointF(pageSetup.PageSize.Width-rightSpace, pageSetup.PageSize.Height-bottomSpace));
			            }
			            break;
		            case PageBorderOffsetFrom.Text:
			            {
				            // The points array is replaced by each helper's return value; the
				            // order is left, right, top, bottom.
				            PointF[] points = new PointF[2];
				            if (pageSetup.Borders.Left.BorderType != BorderStyle.None)
				            {
					            points = GetLeftBorderPoints(pageSetup, headerBounds, footerBounds, pageBounds);
					            DrawBorder(pageSetup.Borders.Left, points[0], points[1]);
				            }
				            if(pageSetup.Borders.Right.BorderType != BorderStyle.None)
                            {
					            points = GetRightBorderPoints(pageSetup, headerBounds, footerBounds, pageBounds);
					            DrawBorder(pageSetup.Borders.Right, points[0], points[1]);
				            }
				            if(pageSetup.Borders.Top.BorderType != BorderStyle.None)
                            {
					            points = GetTopBorderPoints(pageSetup, headerBounds, footerBounds, pageBounds);
					            DrawBorder(pageSetup.Borders.Top,points[0],points[1]);
				            }
				            if(pageSetup.Borders.Bottom.BorderType != BorderStyle.None)
                            {
					            points = GetBottomBorderPoints(pageSetup, headerBounds, footerBounds, pageBounds);
					            DrawBorder(pageSetup.Borders.Bottom,points[0], points[1]);
				            }
			            }
			            break;
			    }
	    }
        /// <summary>
        /// The left line's x is headerBounds.X minus the left space, so the header's left edge is
        /// treated as the text's left edge. The top comes from the header top when
        /// BordersSurroundHeader is set, otherwise from pageBounds, minus the top space. The bottom
        /// comes from the footer bottom when BordersSurroundFooter is set, otherwise from footeY,
        /// plus the bottom space.
        /// </summary>
        PointF[] GetLeftBorderPoints(WPageSetup pageSetup,RectangleF headerBounds,RectangleF footerBounds,RectangleF pageBounds)
        {
            float leftSpace = pageSetup.Borders.Left.Space;
            float rightSpace = pageSetup.Borders.Right.Space;
            float topSpace = pageSetup.Borders.Top.Space;
            float bottomSpace = pageSetup.Borders.Bottom.Space;
            // footeY is the page height minus the bottom margin. Example: 792 - 72 = 720, so with
            // bottom space 4 an unenclosed footer puts the line end at 724.
            float footeY = pageSetup.PageSize.Height - pageSetup.Margins.Bottom;
            PointF[] points = new PointF[2];
            if (pageSetup.Document.BordersSurroundHeader && (pageSetup.Document.BordersSurroundFooter))
            {
                points[0] = new PointF(headerBounds.X - leftSpace, headerBounds.Y - topSpace);
                points[1] = new PointF(headerBounds.X - leftSpace, footerBounds.Bottom + bottomSpace);
            }
            else if (pageSetup.Document.BordersSurroundHeader)
            {
                points[0] = new PointF(headerBounds.X - leftSpace, headerBounds.Y - topSpace);
                points[1] = new PointF(headerBounds.X - leftSpace, footeY + bottomSpace);
            }
            else if (pageSetup.Document.BordersSurroundFooter)
            {
                points[0] = new PointF(headerBounds.X - leftSpace, pageBounds.Y - topSpace);
                points[1] = new PointF(headerBounds.X - leftSpace, footerBounds.Bottom + bottomSpace);
            }
            else
            {
                points[0] = new PointF(headerBounds.X - leftSpace, pageBounds.Y - topSpace);
                points[1] = new PointF(headerBounds.X - leftSpace, footeY + bottomSpace);
            }
            return points;
        }
        /// <summary>
        /// The right line's x is ClientWidth plus headerBounds.X plus the right space; for example,
        /// 468 + 72 + 4 = 544. The vertical extent follows the same header and footer flags as the
        /// left line, so both side lines have equal length.
        /// </summary>
        PointF[] GetRightBorderPoints(WPageSetup pageSetup, RectangleF headerBounds, RectangleF footerBounds, RectangleF pageBounds)
        {
	        float leftSpace = pageSetup.Borders.Left.Space;
	        float rightSpace = pageSetup.Borders.Right.Space;
	        float topSpace = pageSetup.Borders.Top.Space;
	        float bottomSpace = pageSetup.Borders.Bottom.Space;
	        float footeY = pageSetup.PageSize.Height - pageSetup.Margins.Bottom;
	        PointF[] points = new PointF[2];
	        if (pageSetup.Document.BordersSurroundHeader && (pageSetup.Document.BordersSurroundFooter))
	        {
                // Both flags set: the line spans from above the header to below the footer.
                points[0] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, headerBounds.Y - topSpace);
                points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footerBounds.Bottom+bottomSpace);
	        }
            else if (pageSetup.Document.BordersSurroundHeader)
            {
                points[0] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, headerBounds.Y - topSpace);
                points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footeY + bottomSpace);
            }
            else if (pageSetup.Document.BordersSurroundFooter)
            {
                points[0] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, pageBounds.Y - topSpace);
                points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footerBounds.Bottom + bottomSpace);
            }
            else
            {
                points[0] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, pageBounds.Y - topSpace);
                points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footeY + bottomSpace);
            }
            return points;
        }
        /// <summary>
        /// The bottom line runs horizontally between the same x values used by the left and right
        /// lines, so it meets their lower ends. Only BordersSurroundFooter changes the result:
        /// footer bottom plus bottom space when set, footeY plus bottom space otherwise. The header
        /// flag selects between branches with identical outcomes.
        /// </summary>
        PointF[] GetBottomBorderPoints(WPageSetup pageSetup, RectangleF headerBounds, RectangleF footerBounds, RectangleF pageBounds)
        {
	        float leftSpace = pageSetup.Borders.Left.Space;
	        float rightSpace = pageSetup.Borders.Right.Space;
	        float topSpace = pageSetup.Borders.Top.Space;
	        float bottomSpace = pageSetup.Borders.Bottom.Space;
	        float footeY = pageSetup.PageSize.Height - pageSetup.Margins.Bottom;
	        PointF[] points = new PointF[2];
	        if (pageSetup.Document.BordersSurroundHeader && (pageSetup.Document.BordersSurroundFooter))
	        {
		        points[0] = new PointF(headerBounds.X - leftSpace,footerBounds.Bottom + bottomSpace);
		        points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footerBounds.Bottom+bottomSpace);
	        }
	        else if (pageSetup.Document.BordersSurroundHeader)
	        {
		        points[0] = new PointF(headerBounds.X - leftSpace, footeY + bottomSpace);
		        points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footeY + bottomSpace);
	        }
	        else if (pageSetup.Document.BordersSurroundFooter)
	        {
		        points[0] = new PointF(headerBounds.X - leftSpace, footerBounds.Bottom + bottomSpace);
		        points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footerBounds.Bottom + bottomSpace);
	        }
	        else
	        {
		        points[0] = new PointF(headerBounds.X - leftSpace, footeY + bottomSpace);
		        points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, footeY + bottomSpace);
	        }
	        return points;
        }
        /// <summary>
        /// The top line spans from the left line's x to the right line's x. Only
        /// BordersSurroundHeader matters: the line sits at the header top when the flag is set,
        /// otherwise at the pageBounds top, minus the top space. This matches the upper ends of the
        /// side lines.
        /// </summary>
        PointF[] GetTopBorderPoints(WPageSetup pageSetup, RectangleF headerBounds,RectangleF footerBounds,RectangleF pageBounds)
        {
            float leftSpace = pageSetup.Borders.Left.Space;
            float rightSpace = pageSetup.Borders.Right.Space;
            float topSpace = pageSetup.Borders.Top.Space;
            float bottomSpace = pageSetup.Borders.Bottom.Space;
            float footeY = pageSetup.PageSize.Height - pageSetup.Margins.Bottom;
            PointF[] points = new PointF[2];
            points[0] = new PointF(headerBounds.X - leftSpace, pageBounds.Y - topSpace);
            if (pageSetup.Document.BordersSurroundHeader)
            {
                points[0] = new PointF(headerBounds.X - leftSpace, headerBounds.Y - topSpace);
                points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, headerBounds.Y - topSpace);
            }
            else
            {
                points[0] = new PointF(headerBounds.X - leftSpace, pageBounds.Y - topSpace);
                points[1] = new PointF(pageSetup.ClientWidth + headerBounds.X + rightSpace, pageBounds.Y - topSpace);
            }
            return points;
        }
        /// <summary>
        /// Tries whole font sizes upward from 8, measuring the text each time on a scratch 1x1
        /// Graphics. It stops at the first size whose truncated width exceeds the shape width
        /// divided by 20 and returns the last size that fit. If even size 8 is too wide, 8 is
        /// returned. Example: with a limit of 400, where size 36 measures 390 and size 37 measures
        /// 405, the result is 36.
        /// </summary>
        private float GetFontSize(TextWatermark textWatermark)
        {
            float size = 8f;
            float maxWidth = 0f;
            maxWidth = textWatermark.ShapeWidthInPixels / 20;
            Bitmap image = new Bitmap(1,1) ;
            int width = 0;
            float count=8;
            Graphics graphics=Graphics.FromImage(image);
            while (width <= maxWidth)
            {
                // A new font is created and disposed on each step because Font sizes are
                // immutable.
                Font font = new Font(textWatermark.FontName, count);
                // The same bold Arial Narrow space replacement as in DrawTextWatermark is applied
                // here, so the measured text matches the drawn text.
                if (font.Name == "Arial Narrow" && font.Style == FontStyle.Bold)
                    textWatermark.Text = textWatermark.Text.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
                width = (int)graphics.MeasureString(textWatermark.Text, font).Width;
                font.Dispose();
                // The size and counter advance only while the text fits, so the last fitting size
                // is kept when the loop ends.
                if (width <= maxWidth)
                {
                    size = count;
                    count++;
                }
            }
            graphics.Dispose();
            image.Dispose();
            return size;
        }
    }
}
