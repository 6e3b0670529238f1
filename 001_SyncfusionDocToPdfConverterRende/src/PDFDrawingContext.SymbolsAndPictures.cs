/*
 * Renders symbol characters, tab leaders and pictures onto the PDF graphics of the drawing
 * context, and records where bookmark targets and cross-reference links land on the page. Drawing
 * methods follow one pattern: capture the current clip, skip the widget when its width is zero or
 * it is clipped away horizontally, set a clip and any transform, draw, then reset the transform
 * and restore the clip through ResetClip. ResetClip restores the captured rectangle when
 * owner-based clipping is active, so an enclosing clip survives each widget. Picture borders and
 * pens are built from shape property values looked up by the numeric ids declared as constants
 * here.
 */
namespace Syncfusion.DocToPdfConverter.Rendering
{
    using System;
    using System.Collections.Generic;
    using System.Drawing;
    using Syncfusion.Pdf;
    using Syncfusion.Pdf.Graphics;
    using Syncfusion.DocIO.DLS;
    using Syncfusion.Layouting;
    using Syncfusion.DocIO.DLS.Rendering;
    using System.Drawing.Drawing2D;
    using Syncfusion.OfficeChartToPdfConverter;
    using Syncfusion.Pdf.Graphics.Fonts;

    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region Fields
        /// <summary>
        /// Keys looked up in the shape container's property tables: the line color in ShapeOptions,
        /// and the join and cap styles read by CreatePen.
        /// </summary>
        private const int LineColorPropertyId = 448;
        private const int LineJoinStylePropertyId = 470;
        private const int LineEndCapStylePropertyId = 471;
        /// <summary>
        /// Per-side border color keys read from ShapePosition by DrawInlinePictureShape; when one
        /// is present it overrides that side's descriptor color.
        /// </summary>
        private const int BorderTopColorPropertyId = 923;
        private const int BorderLeftColorPropertyId = 924;
        private const int BorderBottomColorPropertyId = 925;
        private const int BorderRightColorPropertyId = 926;
        #endregion

        #region Methods
        /// <summary>
        /// When the entity directly follows a BookmarkStart, every hyperlink entry keyed by that
        /// bookmark's name, in every dictionary of BookmarkHyperlinksList, gets this widget's
        /// bounds and the current page number as its target, and its TOC level is updated from the
        /// owner paragraph. Names are compared exactly, so an entry under another dictionary with
        /// the same key is updated too.
        /// </summary>
        internal void UpdateBookmarkTargetPosition(Entity ent, LayoutedWidget ltWidget)
        {
            if (ent.PreviousSibling is BookmarkStart)
            {
                BookmarkStart bk = ent.PreviousSibling as BookmarkStart;
                for (int k = 0; k < BookmarkHyperlinksList.Count; k++)
                {
                    Dictionary<string, BookmarkHyperlink> ht = BookmarkHyperlinksList[k];
                    foreach (KeyValuePair<string, BookmarkHyperlink> pair in ht)
                    {
                        if (pair.Key == bk.Name)
                        {
                            pair.Value.TargetBounds = ltWidget.Bounds;
                            pair.Value.TargetPageNumber = PageNumber;
                            this.UpdateTOCLevel((ent as ParagraphItem).OwnerParagraph, pair.Value);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Adds a cross-reference link area over this widget's bounds while a referenced bookmark
        /// is active. The state is cleared only when the next sibling is the end mark of the
        /// current REF field, so every widget up to that end receives a link area.
        /// </summary>
        internal void CreateBookmarkRerefeceLink(Entity ent, LayoutedWidget ltWidget)
        {
            //for cross reference

            if (CurrentBookmarkName != null && CurrentBookmarkName != null)
            {
                // Each widget of the field result gets its own link rectangle, so a result split
                // over lines or pages stays clickable everywhere.
                this.AddBookmarkCrossRef(ltWidget.Bounds);

                if (ent.NextSibling is WFieldMark && (ent.NextSibling as WFieldMark).Type == FieldMarkType.FieldEnd && (ent.NextSibling as WFieldMark) == CurrentRefField.FieldEnd)
                {
                    // Clearing both values here stops the following, unrelated text from being
                    // linked.
                    CurrentBookmarkName = null;
                    CurrentRefField = null;
                }
            }
        }

        /// <summary>
        /// Check whether bookmark end exit in same paragraph 
        /// </summary>
        /// <param name="bk_Name">bookmark name</param>
        /// <returns>bool</returns>
        private bool IsOwnerParagraphContainBookMarkEnd(string bk_Name)
        {
            // Scans only the siblings after the current text range in its owner paragraph. If the
            // range is not found, IndexOf gives -1, the start index becomes 0, and the whole
            // paragraph is scanned.
            WParagraph para = ((ParagraphItem)currTextRange).GetOwnerParagraph();
            int index = para.ChildEntities.IndexOf(currTextRange) + 1;
            for (int i = index; i < para.ChildEntities.Count; i++)
            {
                if (para.ChildEntities[i] is BookmarkEnd && (para.ChildEntities[i] as BookmarkEnd).Name == bk_Name)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Returns true when this widget or any later sibling in the same owner is laid out as a
        /// tab. The scan includes the widget itself, and a widget missing from its owner's list
        /// gives false.
        /// </summary>
        private bool IsTextRangeFollowWithTab(LayoutedWidget ltWidget)
        {
            int index = ltWidget.Owner.ChildWidgets.IndexOf(ltWidget);
            if (index >= 0)
            {
                for (int i = index; i < ltWidget.Owner.ChildWidgets.Count; i++)
                {
                    if (ltWidget.Owner.ChildWidgets[i].Widget.LayoutInfo is TabsLayoutInfo)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Replaces the text to draw for a tab with characters that fill the tab's width. Underline
        /// or strikeout first fills it with spaces, so the decoration spans the tab. A Dots, Single
        /// or MiddleDot leader then overwrites that with its own characters. Any other leader keeps
        /// the spaces, or an empty string when neither decoration is set.
        /// </summary>
        private void UpdateTabLeader(WTextRange txtRange, LayoutedWidget ltWidget, ref string text)
        {
            TabsLayoutInfo tabLayoutInfo = txtRange.m_layoutInfo as TabsLayoutInfo;

            text = string.Empty;

            // A copy of the shared format, so toggling the right-to-left flag for this run leaves
            // StringFormt unchanged.
            StringFormat format = new StringFormat(this.StringFormt);

            if (txtRange.CharacterFormat.Bidi)
            {
                format.FormatFlags = format.FormatFlags | StringFormatFlags.DirectionRightToLeft;
            }
            else
            {
                format.FormatFlags = format.FormatFlags & ~StringFormatFlags.DirectionRightToLeft;
            }

            // Inside a TOC paragraph that has a style, the reading direction comes from the
            // paragraph style's character format instead of the run's.
            if (IsTOC(txtRange) && txtRange.GetOwnerParagraph().ParaStyle != null)
            {
                format = StringFormt;

                if (txtRange.GetOwnerParagraph().ParaStyle.CharacterFormat.Bidi)
                {
                    format.FormatFlags = format.FormatFlags | StringFormatFlags.DirectionRightToLeft;
                }
                else
                {
                    format.FormatFlags = format.FormatFlags & ~StringFormatFlags.DirectionRightToLeft;
                }
            }

            if (txtRange.CharacterFormat != null)
            {
                if (txtRange.CharacterFormat.Font.Underline || txtRange.CharacterFormat.Font.Strikeout)
                {
                    this.FillSpace(txtRange.m_layoutInfo.Font.GetFont(), ltWidget, format, ref text);
                }
            }

            // MiddleDot is rendered with hyphen characters by FillHyphens.
            switch (tabLayoutInfo.CurrTabLeader)
            {
                case TabLeader.Dots:
                    FillDots(txtRange.m_layoutInfo.Font.GetFont(), ltWidget, txtRange.CharacterFormat, format, ref text);
                    break;
                case TabLeader.Single:
                    FillSingle(txtRange.m_layoutInfo.Font.GetFont(), ltWidget, txtRange.CharacterFormat, format, ref text);
                    break;
                case TabLeader.MiddleDot:
                    FillHyphens(txtRange.m_layoutInfo.Font.GetFont(), ltWidget, txtRange.CharacterFormat, format, ref text);
                    break;
            }
        }

        /// <summary>
        /// Appends one dot per measured dot width that still fits, which gives floor(width /
        /// dotWidth) dots. Example: a tab 10 wide with a 3-wide dot runs the check at 3, 6 and 9,
        /// then stops at 12, giving three dots.
        /// </summary>
        private void FillDots(Font font, LayoutedWidget ltWidget, WCharacterFormat charFormat, StringFormat format, ref string text)
        {
            text = string.Empty;
            // The measured width is assumed positive; the loop advances only by this width.
            float width = MeasureString(".", font, format, charFormat, true, false).Width;
            float currTextWidth = width;
            while (currTextWidth <= ltWidget.Bounds.Width)
            {
                text = text + ".";
                currTextWidth = currTextWidth + width;
            }
        }

        /// <summary>
        /// Same counting as FillDots, using underscores for a single-line leader.
        /// </summary>
        private void FillSingle(Font font, LayoutedWidget ltWidget, WCharacterFormat charFormat, StringFormat format, ref string text)
        {
            text = string.Empty;
            float width =  MeasureString("_", font, format, charFormat, true, false).Width;
            float currTextWidth = width;
            while (currTextWidth <= ltWidget.Bounds.Width)
            {
                text = text + "_";
                currTextWidth = currTextWidth + width;
            }
        }

        /// <summary>
        /// Same counting as FillDots, using hyphens.
        /// </summary>
        private void FillHyphens(Font font, LayoutedWidget ltWidget, WCharacterFormat charFormat, StringFormat format, ref string text)
        {
            text = string.Empty;
            float width = MeasureString("-", font, format, charFormat, true, false).Width;
            float currTextWidth = width;
            while (currTextWidth <= ltWidget.Bounds.Width)
            {
                text = text + "-";
                currTextWidth = currTextWidth + width;
            }
        }

        /// <summary>
        /// Measures the whole string again on each pass and stops at the first length whose width
        /// exceeds the widget. The result is one space wider than the tab, which lets an underline
        /// or strikeout cover it fully.
        /// </summary>
        private void FillSpace(Font font, LayoutedWidget ltWidget, StringFormat format, ref string text)
        {
            text = string.Empty;
            while (MeasureString(text, font, format).Width <= ltWidget.Bounds.Width)
            {
                text = text + " ";
            }
        }

        #region RenderEntityMethods

        #region RenderSymbol
        /// <summary>
        /// Draws the symbol.
        /// </summary>
        /// <param name="symbol">The symbol.</param>
        /// <param name="ltWidget">The LT widget.</param>
		internal void DrawSymbol(WSymbol symbol, LayoutedWidget ltWidget)
		{
            // Symbol fonts store a code point, which is turned into a string. ConvertFromUtf32
            // throws for values outside the valid Unicode range or inside the surrogate range.
            string text = Char.ConvertFromUtf32((int)symbol.CharacterCode);
            WCharacterFormat charFormat = symbol.CharacterFormat;

			// Kept separate from currTextBounds: the text is drawn in these bounds, while the clip
			// uses currTextBounds, which can be narrowed to the owner below.
			RectangleF bounds = ltWidget.Bounds; // symbol required bounds for justified alignment

            // Captured before any change so ResetClip can restore it on every exit path after the
            // clip is changed.
            RectangleF clipBounds = this.PDFGraphics.ClipBounds;

            RectangleF currTextBounds = new RectangleF(ltWidget.Bounds.X, ltWidget.Bounds.Y, ltWidget.Bounds.Width, ltWidget.Bounds.Height);

            float scaleFactor = charFormat.Scaling;
            // Any scaling other than 100 percent leads to the rotate-and-scale transform before
            // drawing.
            bool rotate = scaleFactor != 100 && (scaleFactor >= 1f || scaleFactor <= 600f);

            float width = ltWidget.Bounds.Width;

			// A zero-width symbol or one clipped away horizontally is not drawn. The clip has not
			// been touched yet, so only the transform needs resetting.
			if (width == 0 || IsWidgetNeedToClipBasedOnXPosition(ltWidget, ref width, bounds))
            {
				this.PDFGraphics.ResetTransform();
                return;
			}

            if (IsClipBoundsNeedToBeUpdated)
            {
                // Intersects the symbol with the owner's clip. A zero-width result means nothing
                // is visible, so the clip is restored and drawing stops.
                currTextBounds = UpdateClipBoundsBasedOnOwner(currTextBounds, clipBounds);
                if (currTextBounds.Width == 0)
                {
                    this.PDFGraphics.ResetTransform();
                    this.ResetClip(clipBounds);
                    return;
                }
            }

            if (ltWidget.Bounds.Width > 0)
            {
                if (rotate)
                {
                    // Both rectangles are passed by reference, so the scaled and rotated bounds
                    // replace the originals for the clip and the DrawString below.
                    this.RotateAndScaleTransform(ref bounds, ref currTextBounds, scaleFactor, PointF.Empty, 0);
                }
            }

            this.PDFGraphics.SetClip(currTextBounds, CombineMode.Replace);

            // Text in a text box, but not inside a table cell, that runs below the text box is
            // clipped to the text box so the overflow is hidden.
            if (this.IsTextBoxBoundsNeedToBeUpdated && currParagraph != null && !currParagraph.IsInCell)
            {
                if (currTextBounds.Bottom > TextBoxBounds.Bottom)
                {
                    this.PDFGraphics.SetClip(TextBoxBounds);
                }
            }

            StringFormat format = new StringFormat(this.StringFormt);

            if (charFormat.Bidi)
            {
                format.FormatFlags = format.FormatFlags | StringFormatFlags.DirectionRightToLeft;
            }
            else
            {
                format.FormatFlags = format.FormatFlags & ~StringFormatFlags.DirectionRightToLeft;
            }

            Font fontItem = symbol.m_layoutInfo.Font.GetFont();
            // Superscript and subscript glyphs are drawn with the size divided by
            // DEF_SCRIPT_FACTOR. Other text uses the laid-out font unchanged.
            Font font = charFormat != null && charFormat.SubSuperScript != SubSuperScript.None ? new Font(fontItem.Name, fontItem.Size / DEF_SCRIPT_FACTOR, fontItem.Style) : fontItem;

            // Non-zero spacing needs each character placed separately, so that path goes through
            // DrawStringBasedOnCharSpacing. Otherwise the text is drawn in one call with a
            // TrueType font built from the GDI font.
            if (charFormat.CharacterSpacing != 0)
            {
                this.DrawStringBasedOnCharSpacing(font, GetBrush(this.GetTextColor(symbol.CharacterFormat)), bounds, text, format, charFormat);
            }
            else
            {
                PdfFont pdfFont = new PdfTrueTypeFont(font);

                PdfStringFormat pdfStrFormat = this.PDFGraphics.ConvertFormat(format);

                PdfBrush brush = new PdfSolidBrush(this.GetTextColor(symbol.CharacterFormat));

                this.PDFGraphics.DrawString(text, pdfFont, brush, bounds, pdfStrFormat, true);
            }

            // The transform and the clip are restored on the normal path too, so the next widget
            // starts from the state captured at entry.
            this.PDFGraphics.ResetTransform();
            // Restores the clip captured at entry: the owner's rectangle when owner clipping is
            // active, or no clip at all otherwise.
            this.ResetClip(clipBounds);
        }
        #endregion

        #region ClipBounds

        /// <summary>
        /// Narrows the requested clip to the owner's clip first when owner-based clipping is
        /// active, then replaces the current clip with the result.
        /// </summary>
        private void SetClip(RectangleF clipBounds, RectangleF ownerClipBounds)
        {
            if (this.IsClipBoundsNeedToBeUpdated)
            {
                clipBounds = UpdateClipBoundsBasedOnOwner(clipBounds, ownerClipBounds);
            }
            this.PDFGraphics.SetClip(clipBounds, CombineMode.Replace);
        }

        /// <summary>
        /// With owner-based clipping the saved owner rectangle is set again rather than cleared, so
        /// later widgets stay limited to their container.
        /// </summary>
        private void ResetClip(RectangleF clipBounds)
        {
            if (this.IsClipBoundsNeedToBeUpdated)
            {
                this.PDFGraphics.SetClip(clipBounds, CombineMode.Replace);
                return;
            }
            this.PDFGraphics.ResetClip();
        }

        #endregion

        #region RenderPicture
        /// <summary>
        /// Draws the picture.
        /// </summary>
        /// <param name="picture">The picture.</param>
        /// <param name="ltwidget">The ltwidget.</param>
		internal void DrawPicture(WPicture picture, LayoutedWidget ltwidget)
		{
            // A null picture, or one without image data, draws nothing and leaves transform and
            // clip untouched.
            if (picture != null)
            {
                Image image = picture.Image;
                if (image == null)
                {
                    return;
                }

                // Measured size of the drawn image, which may differ from the widget bounds when
                // there is a border or crop.
                SizeF size = this.MeasureImage(picture);

                RectangleF bounds = ltwidget.Bounds;

                // A NaN X position would spread into every coordinate computed below, so it is
                // treated as 0.
                if (float.IsNaN(bounds.X))
                {
                    bounds.X = 0;
                }
                // The transform is cleared before the clip is read, so clipBounds is in
                // untransformed page coordinates.
                this.PDFGraphics.ResetTransform();

                RectangleF clipBounds = this.PDFGraphics.ClipBounds;

                // Tight and Through wrapped pictures have their bounds grown outward by the line
                // width on every side, so the border fits around the image. Example: width 2 turns
                // (10, 10, 50, 30) into (8, 8, 54, 34).
                if (!picture.IsShape && (picture.TextWrappingStyle == TextWrappingStyle.Tight || picture.TextWrappingStyle == TextWrappingStyle.Through))
                {
                    float lineWidth = GetLineWidth(picture);
                    if (lineWidth > 0)
                    {
                        bounds = new RectangleF(bounds.X - lineWidth, bounds.Y - lineWidth,
                            bounds.Width + lineWidth * 2, bounds.Height + lineWidth * 2);
                    }
                }

                #region Vertical Text Rotation Support
                // Pictures in vertical text are turned to match their container. In a table cell
                // the graphics are translated using the cell bounds and rotated 90 degrees for
                // bottom-to-top or 270 otherwise. In a text box or shape they are only translated,
                // using the layout origin and the left inner margin.
                if (ltwidget.Widget.LayoutInfo.IsVerticalText)
                {
                    WParagraph paragraph = (ltwidget.Widget as WPicture).GetOwnerParagraph();
                    Entity tableCell = paragraph.GetOwnerEntity();
                    if (paragraph.IsInCell)
                    {
                        WTableCell cell = (paragraph.GetOwnerEntity()) as WTableCell;
                        LayoutedWidget layWidget = GetOwnerCellLayoutedWidget(ltwidget);
                        if (layWidget != null)
                        {
                            RectangleF _cellBounds = layWidget.Owner.Bounds;
                            if (cell.CellFormat.TextDirection == TextDirection.VerticalBottomToTop)
                            {
                                this.PDFGraphics.TranslateTransform(_cellBounds.X + _cellBounds.Y + _cellBounds.Width, _cellBounds.Y - _cellBounds.X);
                                this.PDFGraphics.RotateTransform(90);
                            }
                            else
                            {
                                this.PDFGraphics.TranslateTransform(_cellBounds.X - _cellBounds.Y, _cellBounds.X + _cellBounds.Y + _cellBounds.Height);
                                this.PDFGraphics.RotateTransform(270);
                            }
                        }
                    }
                    else if (tableCell is WTextBox)
                    {
                        WTextBox _txtBox = tableCell as WTextBox;
                        float leftPointOfTxtBox = _txtBox.TextLayoutingBounds.Left;
                        float topPointOfTxtBox = _txtBox.TextLayoutingBounds.Top;
                        double _txtMargin = _txtBox.TextBoxFormat.InternalMargin.Left;

                        float translateValueVertical_1 = (topPointOfTxtBox - bounds.Y) + (bounds.X - leftPointOfTxtBox) + (float)_txtMargin;
                        if (_txtBox.TextBoxFormat.TextDirection == TextDirection.VerticalBottomToTop)
                        {
                            // For bottom-to-top text the horizontal offset is measured from the
                            // far edge: container height plus left edge, less the picture's top
                            // and width and the margin.
                            float translateValue = GetCellHeightForVerticalText(picture) + leftPointOfTxtBox - bounds.Y - bounds.Width - (float)_txtMargin;
                            this.PDFGraphics.TranslateTransform(translateValue, translateValueVertical_1);
                        }
                        else
                        {
                            this.PDFGraphics.TranslateTransform(bounds.Y - topPointOfTxtBox, translateValueVertical_1);
                        }
                    }
                    else if (tableCell is Shape)
                    {
                        Shape _txtBox = tableCell as Shape;
                        float leftPointOfTxtBox = _txtBox.TextLayoutingBounds.Left;
                        float topPointOfTxtBox = _txtBox.TextLayoutingBounds.Top;
                        double _txtMargin = _txtBox.TextFrame.InternalMargin.Left;

                        float translateValueVertical_1 = (topPointOfTxtBox - bounds.Y) + (bounds.X - leftPointOfTxtBox) + (float)_txtMargin;
                        if (_txtBox.TextFrame.TextDirection == TextDirection.VerticalBottomToTop)
                        {
                            float translateValue = GetCellHeightForVerticalText(picture) + leftPointOfTxtBox - bounds.Y - bounds.Width - (float)_txtMargin;
                            this.PDFGraphics.TranslateTransform(translateValue, translateValueVertical_1);
                        }
                        else
                        {
                            this.PDFGraphics.TranslateTransform(bounds.Y - topPointOfTxtBox, translateValueVertical_1);
                        }
                    }
                }
                #endregion

                // Only inline pictures outside table cells get a top clip offset. It is twice
                // GetClipTopPosition, plus the descent of the paragraph-mark font whenever that
                // value is positive.
                float topClip = 0;
                WParagraph ownerPara = picture.GetOwnerParagraph();
                if (picture.TextWrappingStyle == TextWrappingStyle.Inline && ownerPara != null && !ownerPara.IsInCell)
                {
                    topClip = GetClipTopPosition(bounds, true) * 2;
                    if (topClip > 0)
                        topClip = topClip + (float)FontMetric.Descent(picture.GetOwnerParagraph().BreakCharacterFormat.Font);
                }

                float clipWidth = bounds.Width;

                // Same early exit as for symbols: a zero-width or horizontally clipped-away
                // picture resets the transform and is skipped before any clip is set.
                if (clipWidth == 0 || IsWidgetNeedToClipBasedOnXPosition(ltwidget, ref clipWidth, bounds))
                {
                    this.PDFGraphics.ResetTransform();
                    return;
                }

                // Since && binds tighter than ||, this reads as (layout in cell under Word 2013
                // compatibility) or inline. Those pictures are clipped to their computed bounds.
                // Any other picture has all clipping removed so it can extend past its container.
                if (picture.LayoutInCell && picture.Document.Settings.CompatibilityMode == CompatibilityMode.Word2013
                    || picture.TextWrappingStyle == TextWrappingStyle.Inline)
                {
                    this.SetClip(GetClipBounds(bounds, clipWidth, topClip), clipBounds);

                    if (this.IsClipBoundsNeedToBeUpdated)
                    {
                        // An empty intersection with the owner means the picture is fully hidden,
                        // so the state is restored and nothing is drawn.
                        if (this.PDFGraphics.ClipBounds.Width == 0)
                        {
                            this.PDFGraphics.ResetTransform();
                            this.ResetClip(clipBounds);
                            return;
                        }
                    }
                }
                else
                {
                    this.PDFGraphics.ResetClip();
                }

                // Non-zero fill offsets mean the picture is cropped or extended; offsets are
                // divided by 100, so they act as percentages.
                if (picture.FillRectangle.LeftOffset != 0 || picture.FillRectangle.RightOffset != 0 ||
                    picture.FillRectangle.TopOffset != 0 || picture.FillRectangle.BottomOffset != 0)
                {
                    if (image is Bitmap)
                    {
                        RectangleF cropPosition = CropPosition(picture);
                        // Bitmaps are cropped by copying the source region from CropPosition.
                        // Negative offsets extend the picture beyond its image, so CropImageBounds
                        // then adjusts the bounds and size.
                        image = (image as Bitmap).Clone(cropPosition, image.PixelFormat);

                        if ((picture.FillRectangle.LeftOffset < 0) || (picture.FillRectangle.RightOffset < 0) ||
                            (picture.FillRectangle.TopOffset < 0) || (picture.FillRectangle.BottomOffset < 0))
                            CropImageBounds(picture, ref bounds, ref size);
                    }
                    else
                    {
                        // Images that are not bitmaps cannot be copied by region. They are drawn
                        // enlarged and shifted instead, with the clip hiding the removed edges.
                        this.PDFGraphics.SetClip(bounds, CombineMode.Replace);
                        TileRectangle fillRectangle = picture.FillRectangle;
                        // Example: a 100 by 100 image with 10 left and 10 right gives an effective
                        // width of 80, a ratio of 125 and a drawn width of 125. A 0.5 left share
                        // moves X by 0.5 times (100 - 125), which is -12.5, so the middle 80
                        // percent shows.
                        float effectiveImageHeight = size.Height - size.Height * ((fillRectangle.TopOffset + fillRectangle.BottomOffset) / 100);
                        float effectiveImageWidth = size.Width - size.Width * ((fillRectangle.LeftOffset + fillRectangle.RightOffset) / 100);
                        float heightRatio = 100 * size.Height / effectiveImageHeight;
                        float widthRatio = 100 * size.Width / effectiveImageWidth;

                        float croppedHeight = heightRatio * size.Height / 100;
                        float croppedWidth = widthRatio * size.Width / 100;

                        float croppedPositionX = bounds.X;
                        float croppedPositionY = bounds.Y;
                        if (fillRectangle.LeftOffset != 0 && fillRectangle.RightOffset != 0)
                        {
                            float surplusWidthRatio = fillRectangle.LeftOffset / (fillRectangle.LeftOffset + fillRectangle.RightOffset);
                            croppedPositionX = croppedPositionX + ((float.IsNaN(surplusWidthRatio) || float.IsInfinity(surplusWidthRatio)) ? 0 : surplusWidthRatio) * (size.Width - croppedWidth);
                        }
                        else if (fillRectangle.LeftOffset != 0)
                        {
                            // With only a left offset the whole surplus goes to the left. Example:
                            // left 20 with a drawn width of 125 moves X left by 25, hiding 20
                            // percent of the drawn image.
                            croppedPositionX = croppedPositionX - ((fillRectangle.LeftOffset * croppedWidth) / 100);
                        }

                        if (fillRectangle.TopOffset != 0 && fillRectangle.BottomOffset != 0)
                        {
                            float surplusHeightRatio = fillRectangle.TopOffset / (fillRectangle.TopOffset + fillRectangle.BottomOffset);
                            croppedPositionY = croppedPositionY + ((float.IsNaN(surplusHeightRatio) || float.IsInfinity(surplusHeightRatio)) ? 0 : surplusHeightRatio) * (size.Height - croppedHeight);
                        }
                        else if (fillRectangle.TopOffset != 0)
                        {
                            croppedPositionY = croppedPositionY - ((fillRectangle.TopOffset * croppedHeight) / 100);
                        }

                        // If the offsets total 100, the effective size is zero and the ratios
                        // become infinite. These checks keep the earlier bounds and size whenever
                        // a result is NaN or infinite.
                        if (!float.IsNaN(croppedPositionX) && !float.IsInfinity(croppedPositionX))
                        {
                            bounds.X = croppedPositionX;
                        }
                        if (!float.IsNaN(croppedPositionY) && !float.IsInfinity(croppedPositionY))
                        {
                            bounds.Y = croppedPositionY;
                        }
                        if (!float.IsNaN(croppedWidth) && !float.IsInfinity(croppedWidth))
                        {
                            size.Width = croppedWidth;
                        }
                        if (!float.IsNaN(croppedHeight) && !float.IsInfinity(croppedHeight))
                        {
                            size.Height = croppedHeight;
                        }
                    }
                }

                // Same text box overflow clipping as for symbols, for pictures outside table
                // cells.
                if (this.IsTextBoxBoundsNeedToBeUpdated && !picture.GetOwnerParagraph().IsInCell)
                {
                    if (bounds.Bottom > TextBoxBounds.Bottom)
                    {
                        this.PDFGraphics.SetClip(TextBoxBounds, CombineMode.Replace);
                    }
                }

                if (picture.IsShape)
                {
                    this.DrawInlinePictureShape(picture, bounds, size, image);
                }
                else
                {
                    // The image is inset by the stroke width and drawn at its measured size. The
                    // border rectangle is drawn half a stroke inside the bounds, so the whole
                    // stroke stays within them.
                    float strokeWidth = GetLineWidth(picture);
                    PdfImage img = PdfImage.FromImage(image);
                    this.PDFGraphics.DrawImage(img, new RectangleF(bounds.X + strokeWidth, bounds.Y + strokeWidth, size.Width, size.Height));

                    if (strokeWidth > 0)
                    {
                        PdfPen pen = CreatePen(picture.PictureShape);
                        pen.Width = strokeWidth;

                        this.PDFGraphics.DrawRectangle(pen, bounds.X + strokeWidth / 2, bounds.Y + strokeWidth / 2,
                            bounds.Width - strokeWidth, bounds.Height - strokeWidth);
                    }
                }
                // A picture inside a hyperlink field gets a link area over its original widget
                // bounds. The link is cleared once the field end follows, so later content is not
                // linked.
                if (currHyperlink != null)
                {
                    this.AddHyperLink(currHyperlink, ltwidget.Bounds);
                    if (picture.NextSibling is WFieldMark && (picture.NextSibling as WFieldMark).Type == FieldMarkType.FieldEnd)
                        currHyperlink = null;
                }

                // The transform and clip are restored on the normal path so the next widget starts
                // from the state captured at entry.
                this.PDFGraphics.ResetTransform();

                this.ResetClip(clipBounds);
            }
        }

        /// <summary>
        /// Draws the image offset by the left and top border widths, then each side that has a
        /// positive width as its own line. Each line sits half its width inside the edge. Example:
        /// a left width of 4 at X 10 is drawn at X 12, covering 10 to 14.
        /// </summary>
        private void DrawInlinePictureShape(WPicture picture, RectangleF bounds, SizeF size, Image image)
        {
            float leftStroke = GetLineWidth(picture.PictureShape.PictureDescriptor.BorderLeft);
            float topStroke = GetLineWidth(picture.PictureShape.PictureDescriptor.BorderTop);
            float rightStroke = GetLineWidth(picture.PictureShape.PictureDescriptor.BorderRight);
            float bottomStroke = GetLineWidth(picture.PictureShape.PictureDescriptor.BorderBottom);

            //Draws the picture
            PdfImage img = PdfImage.FromImage(image);
            this.PDFGraphics.DrawImage(img, new RectangleF(bounds.X + leftStroke, bounds.Y + topStroke, size.Width, size.Height));
            //Draws the borders if exists
            Color bottomColor = picture.PictureShape.PictureDescriptor.BorderBottom.LineColorExt;
            Color leftColor = picture.PictureShape.PictureDescriptor.BorderLeft.LineColorExt;
            Color rightColor = picture.PictureShape.PictureDescriptor.BorderRight.LineColorExt;
            Color topColor = picture.PictureShape.PictureDescriptor.BorderTop.LineColorExt;

            // Colors stored on the shape position take priority over the descriptor's border
            // colors, one side at a time.
            if (picture.PictureShape.ShapeContainer != null && picture.PictureShape.ShapeContainer.ShapePosition != null)
            {
                if (picture.PictureShape.ShapeContainer.ShapePosition.Properties.ContainsKey(BorderLeftColorPropertyId))
                    leftColor = WordColor.ConvertRGBToColor(picture.PictureShape.ShapeContainer.ShapePosition.GetPropertyValue(BorderLeftColorPropertyId));
                if (picture.PictureShape.ShapeContainer.ShapePosition.Properties.ContainsKey(BorderRightColorPropertyId))
                    rightColor = WordColor.ConvertRGBToColor(picture.PictureShape.ShapeContainer.ShapePosition.GetPropertyValue(BorderRightColorPropertyId));
                if (picture.PictureShape.ShapeContainer.ShapePosition.Properties.ContainsKey(BorderTopColorPropertyId))
                    topColor = WordColor.ConvertRGBToColor(picture.PictureShape.ShapeContainer.ShapePosition.GetPropertyValue(BorderTopColorPropertyId));
                if (picture.PictureShape.ShapeContainer.ShapePosition.Properties.ContainsKey(BorderBottomColorPropertyId))
                    bottomColor = WordColor.ConvertRGBToColor(picture.PictureShape.ShapeContainer.ShapePosition.GetPropertyValue(BorderBottomColorPropertyId));
            }
            // An empty color, or one whose ARGB value is 0, falls back to black so the border
            // stays visible.
            if (leftColor.IsEmpty || leftColor.ToArgb() == 0)
                leftColor = Color.Black;
            if (rightColor.IsEmpty || rightColor.ToArgb() == 0)
                rightColor = Color.Black;
            if (bottomColor.IsEmpty || bottomColor.ToArgb() == 0)
                bottomColor = Color.Black;
            if (topColor.IsEmpty || topColor.ToArgb() == 0)
                topColor = Color.Black;
            // One pen object is set up for each side in turn, and GetPictureBorderPen may return a
            // different pen that replaces it. Color and width are set again on each side, so no
            // side inherits the previous side's values.
            PdfPen mPen = new PdfPen(new PdfColor(Color.Black));

            #region Left

            if (leftStroke > 0)
            {
                mPen.Color = leftColor;
                mPen.Width = leftStroke;
                mPen = GetPictureBorderPen(picture.PictureShape, picture.PictureShape.PictureDescriptor.BorderLeft, mPen);

                this.PDFGraphics.DrawLine(mPen,
                    new PointF(bounds.Left + leftStroke / 2, bounds.Top),
                    new PointF(bounds.Left + leftStroke / 2, bounds.Bottom));
            }

            #endregion

            #region Top

            if (topStroke > 0)
            {
                mPen.Color = topColor;
                mPen.Width = topStroke;
                mPen = GetPictureBorderPen(picture.PictureShape, picture.PictureShape.PictureDescriptor.BorderTop, mPen);

                this.PDFGraphics.DrawLine(mPen,
                    new PointF(bounds.Left, bounds.Top + topStroke / 2),
                    new PointF(bounds.Right, bounds.Top + topStroke / 2));
            }

            #endregion

            #region Right

            if (rightStroke > 0)
            {
                mPen.Color = rightColor;
                mPen.Width = rightStroke;
                mPen = GetPictureBorderPen(picture.PictureShape, picture.PictureShape.PictureDescriptor.BorderRight, mPen);

                this.PDFGraphics.DrawLine(mPen,
                    new PointF(bounds.Right - rightStroke / 2, bounds.Top),
                    new PointF(bounds.Right - rightStroke / 2, bounds.Bottom));
            }

            #endregion

            #region Bottom

            if (bottomStroke > 0)
            {
                mPen.Color = bottomColor;
                mPen.Width = bottomStroke;
                mPen = GetPictureBorderPen(picture.PictureShape, picture.PictureShape.PictureDescriptor.BorderBottom, mPen);

                this.PDFGraphics.DrawLine(mPen,
                    new PointF(bounds.Left, bounds.Bottom - bottomStroke / 2),
                    new PointF(bounds.Right, bounds.Bottom - bottomStroke / 2));
            }

            #endregion
        }

        /// <summary>
        /// Builds the outline pen: color from GetColorBorder, dash and line style, then the join
        /// and cap. Join and cap come from stored property numbers cast directly to the PDF enums,
        /// so the stored values are read in that enum's numbering.
        /// </summary>
        private PdfPen CreatePen(InlineShapeObject inlineShapeObject)
        {
            Color penColor = GetColorBorder(inlineShapeObject);
            PdfPen mPen = new PdfPen(new PdfColor(penColor));
            mPen = GetDashAndLineStyle(inlineShapeObject, mPen);
            mPen.LineJoin = GetLineJoin((PdfLineJoin)(int)inlineShapeObject.ShapeContainer.GetPropertyValue(LineJoinStylePropertyId));
            mPen.LineCap = GetLineCap((PdfLineCap)(int)inlineShapeObject.ShapeContainer.GetPropertyValue(LineEndCapStylePropertyId));
            return mPen;
        }

        /// <summary>
        /// Uses the line color property from the shape options when present; otherwise the outline
        /// is black.
        /// </summary>
        private Color GetColorBorder(InlineShapeObject inlineShapeObject)
        {
            if (inlineShapeObject.ShapeContainer.ShapeOptions.Properties.ContainsKey(LineColorPropertyId))
                return WordColor.ConvertRGBToColor(inlineShapeObject.ShapeContainer.ShapeOptions.GetPropertyValue(LineColorPropertyId));
            else
                return Color.Black;
        }

        /// <summary>
        /// Keeps Round and Square; any other value, including unknown numbers, becomes a flat cap.
        /// </summary>
        private PdfLineCap GetLineCap(PdfLineCap lineCap)
        {
            switch (lineCap)
            {
                case PdfLineCap.Round:
                    return PdfLineCap.Round;
                case PdfLineCap.Square:
                    return PdfLineCap.Square;
                default:
                    return PdfLineCap.Flat;
            }
        }

        /// <summary>
        /// Keeps Miter and Bevel; any other value becomes a round join.
        /// </summary>
        private PdfLineJoin GetLineJoin(PdfLineJoin lineJoin)
        {
            switch (lineJoin)
            {
                case PdfLineJoin.Miter:
                    return PdfLineJoin.Miter;
                case PdfLineJoin.Bevel:
                    return PdfLineJoin.Bevel;
                default:
                    return PdfLineJoin.Round;
            }
        }
        #endregion

        #endregion

        #endregion
    }
}
