/*
 * Draws a laid-out widget tree onto the PDF graphics surface. The recursive Draw(LayoutedWidget,
 * bool) first draws the widget itself through the typed Draw overloads, then walks its children.
 * Around table cells and framed paragraphs it sets a clip region and restores it after each child.
 * Overlapped shapes are moved into OverLappedShapeWidgets and behind widgets are dropped from the
 * child list, so neither is drawn in this pass. Text box bounds and the clip flag are shared state
 * that each step sets and restores. For paragraph lines crossed by floating items, the background
 * fill is split into segments around the intersecting bounds.
 */
#region Namespaces

using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using Syncfusion.Pdf.Graphics;
using Syncfusion.Layouting;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.Pdf;
using System.Drawing.Drawing2D;
#endregion

namespace Syncfusion.DocToPdfConverter.Rendering
{
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region Public Methods
        /// <summary>
        /// Draws one laid-out node and then its children, recursing through this overload.
        /// TextBoxBounds and IsTextBoxBoundsNeedToBeUpdated are set before the children are drawn
        /// and cleared after them. isHaveToInitLayoutInfo is passed down unchanged and only decides
        /// whether removed behind widgets get their layout info reset.
        /// </summary>
        internal void Draw(LayoutedWidget layoutedWidget, bool isHaveToInitLayoutInfo)
        {
            this.Draw(layoutedWidget.Widget, layoutedWidget);
            IWidget widget = layoutedWidget.Widget;
            if (widget is WTextBox)
            {
                WTextBox textBox = widget as WTextBox;
                // The text area excludes the box's internal top and bottom margins. For example,
                // Y=100 and Height=50 with margins 4 and 6 give Y=104 and Height=40.
                this.IsTextBoxBoundsNeedToBeUpdated = true;
                RectangleF bounds = layoutedWidget.Bounds;
                bounds.Y += textBox.TextBoxFormat.InternalMargin.Top;
                bounds.Height -= textBox.TextBoxFormat.InternalMargin.Top + textBox.TextBoxFormat.InternalMargin.Bottom;
                this.TextBoxBounds = bounds;
                // Any text direction other than the two horizontal ones is treated as rotated, so
                // the width and height of the stored bounds are swapped.
                if ((widget as WTextBox).TextBoxFormat.TextDirection != TextDirection.Horizontal &&
                    (widget as WTextBox).TextBoxFormat.TextDirection != TextDirection.HorizontalFarEast)
                {
                    RectangleF textBoxbounds = this.TextBoxBounds;
                    // Swaps width and height by arithmetic, without a temporary. For example, W=30
                    // and H=80 become W=110, then H=110-80=30, then W=110-30=80.
                    textBoxbounds.Width = textBoxbounds.Width + textBoxbounds.Height;
                    textBoxbounds.Height = textBoxbounds.Width - textBoxbounds.Height;
                    textBoxbounds.Width = textBoxbounds.Width - textBoxbounds.Height;
                    this.TextBoxBounds = textBoxbounds;
                }
            }
            // Bookmark handling needs the document entity. A paragraph item is used directly, and
            // a split string maps back to its real string widget. Any other widget yields null and
            // skips the two bookmark calls.
            Entity entity = layoutedWidget.Widget is ParagraphItem ? layoutedWidget.Widget as Entity :
     layoutedWidget.Widget is SplitStringWidget ? ((layoutedWidget.Widget as SplitStringWidget).RealStringWidget as Entity) : null;

            if (entity != null)
            {
                this.UpdateBookmarkTargetPosition(entity, layoutedWidget);
                this.CreateBookmarkRerefeceLink(entity, layoutedWidget);
            }

            // count is cached, so every RemoveAt below must also decrement count and step i back.
            // The next pass then reads the child that moved into index i.
            for (int i = 0, count = layoutedWidget.ChildWidgets.Count; i < count; i++)
            {
                LayoutedWidget childWidget = layoutedWidget.ChildWidgets[i];
                Entity childEntity = this.GetOwnerLayoutedWidget(childWidget);
                WParagraph paragraph = this.GetParagraphWidget(childWidget);
                WTableCell childCell = this.GetCellWidget(childWidget);
                // Overlapped shapes are deferred and not drawn here. Each is keyed by its order
                // index, and when two share an index only the first is kept. In both cases the
                // child is removed from this list.
                if (IsOverLappedShapeWidget(childWidget))
                {
                    int orderIndex = this.GetOrderIndex(childWidget.Widget);
                    if (!this.OverLappedShapeWidgets.ContainsKey(orderIndex))
                    {
                        this.OverLappedShapeWidgets.Add(orderIndex, childWidget);
                    }
                    layoutedWidget.ChildWidgets.RemoveAt(i);
                    i--;
                    count--;
                }
                else if (childWidget.IsBehindWidget(childWidget.Widget))
                {
                    // While layouting, if the floating item is fully vertically overlaps with body
                    // and if any textbody item is placed after the floating item, it
                    // needs to be drawn. So while layouting we place layoutinfo values of that
                    // floating item based on the subsequent textbody item.
                    // After itself drawing related layout infos should be reverted in order to 
                    // avoide the drawing multiple times if any other floating item is intersects with this floating item.
                    layoutedWidget.ChildWidgets.RemoveAt(i);
                    // The behind widget has already been removed from the children. Its layout
                    // info is reset only when the caller asked for it, so that it is not drawn
                    // again by another intersecting floating item.
                    if (isHaveToInitLayoutInfo)
                        childWidget.InitLayoutInfoAll();
                    i--;
                    count--;
                }
                else if (childEntity is WTableRow)
                {
                    // A row is drawn recursively first, and its cell borders are drawn afterwards,
                    // so the borders end up on top of the cell content.
                    this.Draw(childWidget, isHaveToInitLayoutInfo);
                    if (childCell != null)
                        this.DrawCellBorders(childCell, childWidget);
                }
                else if ((childCell != null) && childEntity is WTableCell)
                {
                    // Widens the clip rectangle by the cell margins so padding is not cut off. For
                    // example, X=50 and W=100 with left 5 and right 7 give X=45 and W=112. For
                    // vertical text, the bottom and top margins take the place of the left and
                    // right margins.
                    Spacings sc = (childWidget.Widget.LayoutInfo as CellLayoutInfo).Margins;

                    RectangleF textBounds;
                    if (childCell.m_layoutInfo.IsVerticalText)
                        textBounds = new RectangleF(childWidget.Bounds.X - sc.Bottom, childWidget.Bounds.Y,
                            childWidget.Bounds.Width + sc.Top + sc.Bottom, childWidget.Bounds.Height);
                    else
                        textBounds = new RectangleF(childWidget.Bounds.X - sc.Left, childWidget.Bounds.Y,
                            childWidget.Bounds.Width + sc.Left + sc.Right, childWidget.Bounds.Height);

                    // Saves the current clip flag and clip bounds before SetClip changes them, so
                    // ResetClip can restore exactly this state afterwards.
                    bool isClipBoundsNeedToBeUpdated = this.IsClipBoundsNeedToBeUpdated;
                    RectangleF ownerClipBounds = this.PDFGraphics.ClipBounds;
                    // The swapped-owner case applies only to a vertical-text cell whose table sits
                    // inside another table cell.
                    bool isSkipOwnerBounds = ((childEntity as WTableCell).OwnerRow.OwnerTable.OwnerTextBody is WTableCell && (childEntity as WTableCell).m_layoutInfo.IsVerticalText);
                    this.SetClip(isClipBoundsNeedToBeUpdated, textBounds, ownerClipBounds, isSkipOwnerBounds);
                    // A zero-width clip region would let drawing escape the clip, so the clip is
                    // restored and the child is skipped.
                    if (this.PDFGraphics.ClipBounds.Width == 0)
                    {
                        // Resets the clip state and skips drawing if the resulted clip bounds width is 0.
                        // Avoids wrong clipping area (drawing out of clip bounds), happend by applying clipping 
                        // bounds with 0 width in PDFGraphics and drawing after it.
                        this.ResetClip(isClipBoundsNeedToBeUpdated, ownerClipBounds);
                        continue;
                    }
                    else
                    {
                        this.Draw(childWidget, isHaveToInitLayoutInfo);
                        this.ResetClip(isClipBoundsNeedToBeUpdated, ownerClipBounds);
                    }
                }
                else if (childWidget != null && paragraph != null && !paragraph.IsInCell && !(childEntity is WParagraph) &&
                    paragraph.ParagraphFormat.IsFrame)
                {
                    // Framed paragraphs outside tables get their own clip, computed from the frame
                    // settings and the paragraph layout info.
                    RectangleF cellBounds = childWidget.Bounds;
                    WParagraphFormat paraformat = paragraph.ParagraphFormat;
                    ParagraphLayoutInfo info = childWidget.Widget.LayoutInfo as ParagraphLayoutInfo;
                    // Clipping needs non-empty bounds, a frame height or width, and paragraph
                    // layout info. If any of these is missing, the child is drawn without a clip.
                    if (!cellBounds.IsEmpty && (paraformat.FrameHeight != 0 || paraformat.FrameWidth != 0) && info != null)
                    {
                        RectangleF paraClipBounds = layoutedWidget.GetFrameClipBounds(cellBounds, paraformat, info);
                        bool isClipBoundsNeedToBeUpdated = this.IsClipBoundsNeedToBeUpdated;
                        RectangleF ownerClipBounds = this.PDFGraphics.ClipBounds;
                        this.SetClip(isClipBoundsNeedToBeUpdated, paraClipBounds, ownerClipBounds, false);
                        if (this.PDFGraphics.ClipBounds.Width == 0)
                        {
                            this.ResetClip(isClipBoundsNeedToBeUpdated, ownerClipBounds);
                            continue;
                        }
                        else
                        {
                            this.Draw(childWidget, isHaveToInitLayoutInfo);
                            this.ResetClip(isClipBoundsNeedToBeUpdated, ownerClipBounds);
                        }
                    }
                    else
                        this.Draw(childWidget, isHaveToInitLayoutInfo);
                }
                else if (childWidget != null)
                    this.Draw(childWidget, isHaveToInitLayoutInfo);
            }
            // Clears the text box state once all children are drawn, so widgets drawn later do not
            // pick up this box's bounds.
            if (widget is WTextBox && this.IsTextBoxBoundsNeedToBeUpdated)
            {
                this.IsTextBoxBoundsNeedToBeUpdated = false;
                this.TextBoxBounds = RectangleF.Empty;
            }
        }

        /// <summary>
        /// Reset the clip. 
        /// </summary>
        /// <param name="isClipBoundsNeedToBeUpdated">Indicates whether the clip bounds should be Reset.</param>
        /// <param name="cellBounds">The cell bounds.</param>
        internal void ResetClip(bool isClipBoundsNeedToBeUpdated, RectangleF cellBounds)
        {
            // If this call's matching SetClip was the one that turned clipping on (the saved flag
            // was false), clipping is switched off entirely. If clipping was already active, the
            // saved owner bounds are put back. If neither flag is set, nothing changes.
            if (this.IsClipBoundsNeedToBeUpdated &&
                !isClipBoundsNeedToBeUpdated)
            {
                this.IsClipBoundsNeedToBeUpdated = false;
                this.PDFGraphics.ResetClip();
            }
            else if (isClipBoundsNeedToBeUpdated)
            {
                this.PDFGraphics.SetClip(cellBounds, CombineMode.Replace);
            }
        }

        /// <summary>
        /// Set the clip. 
        /// </summary>
        /// <param name="isClipBoundsNeedToBeUpdated">Indicates whether the clip bounds should be updated.</param>
        /// <param name="cellBounds">The cell bounds.</param>
        /// <param name="ownerClipBounds">The owner clip bounds.</param>
        /// <param name="isSkipOwnerBounds">Indicates whether the owner bounds are swapped for vertical cells.</param>
        internal void SetClip(bool isClipBoundsNeedToBeUpdated, RectangleF cellBounds, RectangleF ownerClipBounds, bool isSkipOwnerBounds)
        {
            // At the outermost level the cell bounds are used as given and the flag is raised.
            // When clipping is nested, the new bounds are first fitted to the owner's clip bounds.
            if (!isClipBoundsNeedToBeUpdated)
            {
                this.IsClipBoundsNeedToBeUpdated = true;
            }
            else if (isSkipOwnerBounds) //Specific scenario applicable to vertical table cell clipping
            {
                // For nested vertical cells the owner rectangle's width and height are swapped
                // before fitting, matching the cell's rotated bounds.
                ownerClipBounds = new RectangleF(ownerClipBounds.X, ownerClipBounds.Y, ownerClipBounds.Height, ownerClipBounds.Width);
                cellBounds = UpdateClipBounds(cellBounds, ownerClipBounds);
            }
            else
            {
                cellBounds = this.UpdateClipBoundsBasedOnOwner(cellBounds, ownerClipBounds);
            }
            // Every branch ends by replacing the graphics clip outright, rather than combining it
            // with the existing clip.
            this.PDFGraphics.SetClip(GetClipBounds(cellBounds, cellBounds.Width, 0), CombineMode.Replace);
        }

        #endregion

        #region DrawMethods
        /// <summary>
        /// DrawImpl in this file has an empty body. The paragraph is drawn in full only when its
        /// first child widget is the paragraph itself, or once after a page or column break.
        /// </summary>
        private void Draw(WParagraph paragraph, LayoutedWidget ltWidget)
        {
            DrawImpl(ltWidget);
            bool drawParagraph = ltWidget.ChildWidgets.Count > 0 && ltWidget.ChildWidgets[0].Widget == paragraph;
            if (ltWidget.Widget is SplitWidgetContainer && (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer is WParagraph)
            {
                WParagraph ownerParagraph = (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer as WParagraph;
                int count = ownerParagraph.ChildEntities.Count;
                // Finds the entity just before the part held by the split container. For example,
                // 5 child entities with 2 in the split part give index 2.
                int index = count - 1 - (ltWidget.Widget as SplitWidgetContainer).Count;
                if (!paragraph.IsInCell && count > (ltWidget.Widget as SplitWidgetContainer).Count && index >= 0 && index < count && ownerParagraph.ChildEntities[index] is Break)
                {
                    Break breakItem = ownerParagraph.ChildEntities[index] as Break;
                    // SplitWidgetContainerDrawn makes the break-triggered draw happen only once
                    // per paragraph, even if more split parts follow.
                    if ((breakItem.BreakType == BreakType.PageBreak || breakItem.BreakType == BreakType.ColumnBreak) && !paragraph.SplitWidgetContainerDrawn)
                    {
                        drawParagraph = true;
                        paragraph.SplitWidgetContainerDrawn = true;
                    }
                }
            }
            if (drawParagraph)
            {
                DrawParagraph(paragraph, ltWidget);
            }
            else if (IsLinesIntersectWithFloatingItems(ltWidget, false))
            {
                WParagraphFormat paraFormat = paragraph.ParagraphFormat;
                bool IsBackColorEmpty = paraFormat.BackColor.IsEmpty;
                if (paraFormat.TextureStyle != TextureStyle.TextureNone || !IsBackColorEmpty)
                    DrawLineBackGroundColors(paragraph, ltWidget);
            }
        }

        /// <summary>
        /// Checks whether the paragrph's line bounds intersects with any floating items.
        /// </summary>
        /// <param name="ltWidget">The ltWidget.</param>
        /// <returns>Returns true if the line bounds intersects with any any floating items.</returns>
        private bool IsLinesIntersectWithFloatingItems(LayoutedWidget ltWidget, bool isLineContainer)
        {
            // With false, the check moves up to the owner line container and looks at all of its
            // lines.
            if (!isLineContainer)
                //Get the line container
                ltWidget = ltWidget.Owner;
            for (int i = 0; i < ltWidget.ChildWidgets.Count; i++)
            {
                if (ltWidget.ChildWidgets[i].IntersectingBounds.Count > 0)
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Paints the paragraph background in segments that avoid floating items. It returns early
        /// on zero or negative width or height.
        /// </summary>
        private void DrawLineBackGroundColors(WParagraph paragraph, LayoutedWidget ltWidget)
        {
            RectangleF bounds = this.GetBoundsToDrawParagraphBackGroundColor(paragraph, ltWidget, paragraph.BreakCharacterFormat.Hidden, true);
            if (bounds.Width <= 0 || bounds.Height <= 0)
                return;
            IEntity nextEntity = paragraph.NextSibling;
            WParagraphFormat paragraphformat = paragraph.ParagraphFormat;
            //Retrieves the original height after decreasing the space after, to obtain original paragraph mark bounds.
            if (ltWidget.Owner.ChildWidgets[ltWidget.Owner.ChildWidgets.Count - 1] == ltWidget && paragraph.IsInCell)
            {
                RowLayoutInfo rowLayout = ((paragraph.GetOwnerEntity() as WTableCell).OwnerRow as IWidget).LayoutInfo as RowLayoutInfo;

                // Exact-height rows keep the full height. Otherwise the after-spacing is removed,
                // unless the next entity is a paragraph with an empty back color and this widget
                // is the last item on the page.
                if (!rowLayout.IsExactlyRowHeight)
                {
                    if (nextEntity != null && nextEntity is WParagraph)
                    {
                        Color backcolor = (nextEntity as WParagraph).ParagraphFormat.BackColor;
                        if (!backcolor.IsEmpty || !ltWidget.IsLastItemInPage)
                            bounds.Height -= paragraphformat.AfterSpacing;
                    }
                    else
                        bounds.Height -= paragraphformat.AfterSpacing;
                }
            }
            // An empty list, meaning no intersections on this line, leads to no fill at all.
            List<RectangleF> intersectingBoundsCollection = GetBackGroundColorRenderingBounds(ltWidget, bounds);
            //The above method is used to identify the left and right bounds of background color to be rendered in cases of multiple wrapping.
            //For example, the paragraph at which multiple wrapping is applied, the floating items intersect with the line bounds to multiple.
            #region BackColor
            if ((paragraphformat.TextureStyle != TextureStyle.TextureNone))
            {
                for (int i = 0; i < intersectingBoundsCollection.Count; i++)
                {
                    RectangleF childItemBounds = intersectingBoundsCollection[i];
                    this.DrawTextureStyle(paragraphformat.TextureStyle, paragraphformat.ForeColor, paragraphformat.BackColor, childItemBounds);
                }
            }
            else if (paragraphformat.BackColor != Color.Empty)
            {
                for (int i = 0; i < intersectingBoundsCollection.Count; i++)
                {
                    this.PDFGraphics.DrawRectangle(new PdfSolidBrush(paragraphformat.BackColor), intersectingBoundsCollection[i]);
                }
            }
            #endregion
            // The list is built fresh by GetBackGroundColorRenderingBounds, so clearing it affects
            // no shared state.
            intersectingBoundsCollection.Clear();
        }

        private List<RectangleF> GetBackGroundColorRenderingBounds(LayoutedWidget ltWidget, RectangleF remainingBounds)
        {
            // This is the widget's own list, not a copy, so the Clear below empties
            // ltWidget.IntersectingBounds. After that, IsLinesIntersectWithFloatingItems no
            // longer reports this line.
            List<RectangleF> intersectingBoundsCollection = ltWidget.IntersectingBounds;
            List<RectangleF> characterBounds = new List<RectangleF>();
            // With no intersections, an empty list is returned and no background is drawn.
            if (intersectingBoundsCollection.Count > 0)
            {
                // The horizontal extent of the line's non-floating items is used to decide which
                // gap between floating items holds the text.
                RectangleF childItemBounds = GetInnerItemsRenderingBounds(ltWidget);
                bool isNeedToFindFillColorRenderingBounds = true;
                remainingBounds = this.FindFillColorBounds(ref isNeedToFindFillColorRenderingBounds, childItemBounds, intersectingBoundsCollection, remainingBounds);
                // When no single gap was picked, the fill is carved around each intersection in
                // list order. For example, remaining 0..500 with intersections 100..200 and
                // 300..350 yields 0..100 and 200..300, and the final add gives 350..500.
                if (isNeedToFindFillColorRenderingBounds)
                {
                    for (int i = 0; i < ltWidget.IntersectingBounds.Count; i++)
                    {
                        RectangleF intersectionBounds = ltWidget.IntersectingBounds[i];
                        if (remainingBounds.X < intersectionBounds.X)
                        {
                            RectangleF leftShorterBounds = new RectangleF(remainingBounds.X, remainingBounds.Y, ltWidget.IntersectingBounds[i].X - remainingBounds.X, remainingBounds.Height);
                            characterBounds.Add(leftShorterBounds);
                            //Calculates the remaining bounds to fill background color.
                            remainingBounds = new RectangleF(ltWidget.IntersectingBounds[i].Right, remainingBounds.Y, remainingBounds.Right - ltWidget.IntersectingBounds[i].Right, remainingBounds.Height);
                        }
                        else if (remainingBounds.X < intersectionBounds.Right)
                        {
                            //Calculates the remaining bounds to fill background color.
                            remainingBounds = new RectangleF(intersectionBounds.Right, remainingBounds.Y, remainingBounds.Right - intersectionBounds.Right, remainingBounds.Height);
                        }
                    }
                }
                // Whatever span is left, after the gap choice or after the carving, is always
                // added as the last segment.
                characterBounds.Add(remainingBounds);
                intersectingBoundsCollection.Clear();
            }
            return characterBounds;
        }

        /// <summary>
        /// Picks one fill span from where the text sits relative to the intersections, and clears
        /// the flag when a span was chosen. Text fully left of the first intersection fills from
        /// the line start up to it. Text past the last intersection fills from its right edge to
        /// the line end.
        /// </summary>
        private RectangleF FindFillColorBounds(ref bool isNeedToFindFillColorRenderingBounds, RectangleF childItemBounds, List<RectangleF> intersectingBoundsCollection, RectangleF remainingBounds)
        {
            if (childItemBounds.X < intersectingBoundsCollection[0].X && childItemBounds.Right < intersectingBoundsCollection[0].X)
            {
                remainingBounds = new RectangleF(remainingBounds.X, remainingBounds.Y, intersectingBoundsCollection[0].X - remainingBounds.X, remainingBounds.Height);
                isNeedToFindFillColorRenderingBounds = false;
            }
            else if (childItemBounds.X > intersectingBoundsCollection[intersectingBoundsCollection.Count - 1].Right)
            {
                RectangleF intersectionBounds = intersectingBoundsCollection[intersectingBoundsCollection.Count - 1];
                remainingBounds = new RectangleF(intersectionBounds.Right, remainingBounds.Y, remainingBounds.Right
                    - intersectingBoundsCollection[intersectingBoundsCollection.Count - 1].Right, remainingBounds.Height);
                isNeedToFindFillColorRenderingBounds = false;
            }
            else
            {
                // Searches neighbouring intersection pairs for the gap that holds the text. For
                // example, intersections 100..200 and 300..350 with text at 220..280 give
                // 200..300. If no gap matches, the flag stays true and the bounds are returned
                // unchanged.
                for (int i = 0; i + 1 < intersectingBoundsCollection.Count; i++)
                {
                    RectangleF previousItemBounds = intersectingBoundsCollection[i];
                    RectangleF nextItemBounds = intersectingBoundsCollection[i + 1];
                    if (childItemBounds.X > previousItemBounds.Right && childItemBounds.Right < nextItemBounds.X)
                    {
                        remainingBounds = new RectangleF(previousItemBounds.Right, remainingBounds.Y, nextItemBounds.X - previousItemBounds.Right, remainingBounds.Height);
                        isNeedToFindFillColorRenderingBounds = false;
                        break;
                    }
                }
            }

            return remainingBounds;
        }

        internal RectangleF GetInnerItemsRenderingBounds(LayoutedWidget ltWidget)
        {
            RectangleF lineBounds = ltWidget.Bounds;
            float leftMostLeft = float.MaxValue;//For getting the left most bounds among the child items in the line.
            float rightMostRight = 0;//For getting the right most bounds among the child items in the line.
            // Only non-floating paragraph items count, so floating shapes on the line do not widen
            // the text extent.
            for (int j = 0; j < ltWidget.ChildWidgets.Count; j++)
            {
                ParagraphItem childItem = ltWidget.ChildWidgets[j].Widget as ParagraphItem;
                if (childItem == null || childItem.IsFloatingItem(false))
                    continue;
                if (leftMostLeft > ltWidget.ChildWidgets[j].Bounds.X)
                    leftMostLeft = ltWidget.ChildWidgets[j].Bounds.X;
                if (rightMostRight < ltWidget.ChildWidgets[j].Bounds.Right)
                    rightMostRight = ltWidget.ChildWidgets[j].Bounds.Right;
            }
            // X and width come from the non-floating children's leftmost and rightmost edges.
            RectangleF childItemBounds = new RectangleF(leftMostLeft, lineBounds.Y, rightMostRight - leftMostLeft, lineBounds.Height);

            return childItemBounds;
        }

        private void Draw(StructureDocumentTag SDT, LayoutedWidget ltWidget)
        {
        }

        private void Draw(WAbsoluteTab absoluteTab, LayoutedWidget ltWidget)
        {
            DrawAbsoluteTab(absoluteTab, ltWidget);
        }

        internal void Draw(WChart chart, LayoutedWidget ltWidget)
        {
            // A chart is drawn only when the document has a chart-to-image converter. The
            // converter is initialized before rendering.
            if (chart.Document.ChartToImageConverter != null)
            {
                chart.InitializeOfficeChartToImageConverter();
                this.DrawChart(chart, ltWidget);
            }
        }

        internal void DrawChart(WChart chart, LayoutedWidget widget)
        {
            RectangleF rect = widget.Bounds;
            // The chart is rendered at its own Width and Height into a memory stream, then scaled
            // into the widget bounds. An empty stream draws nothing, and the stream is disposed in
            // both cases.
            MemoryStream outputStream = new MemoryStream();
            chart.OfficeChart.Width = chart.Width;
            chart.OfficeChart.Height = chart.Height;
            chart.OfficeChart.SaveAsImage(outputStream);
            if (outputStream.Length > 0)
            {
                PdfImage image = PdfImage.FromStream(outputStream);
                PDFGraphics.DrawImage(image, rect);
                // Resets the transform after placing the image so that later drawing starts from
                // an identity transform.
                PDFGraphics.ResetTransform();
            }
            outputStream.Dispose();
        }

        internal void Draw(WCheckBox checkBox, LayoutedWidget ltWidget)
        {
            DrawCheckBox(checkBox, ltWidget);
        }

        internal void Draw(WDropDownFormField dropDownFormField, LayoutedWidget ltWidget)
        {
            // Only the selected drop-down value is drawn as text. No paragraph format is passed.
            DrawString(dropDownFormField.DropDownValue, dropDownFormField.CharacterFormat, null, ltWidget.Bounds, ltWidget.Bounds.Width, ltWidget);
        }

        private void Draw(WField field, LayoutedWidget ltWidget)
        {
            switch (field.FieldType)
            {
                // A hyperlink field draws nothing itself. It stores the current hyperlink for the
                // widgets that follow.
                case FieldType.FieldHyperlink:
                    this.currHyperlink = new Hyperlink(field);
                    break;
                case FieldType.FieldPage:
                    WField pageField = field;
                    this.currTextRange = field.GetCurrentTextRange();
                    // The text drawn is whatever layout stored in TextTag. It uses the format of
                    // the field's current text range.
                    this.DrawString(ltWidget.TextTag, this.currTextRange.CharacterFormat, pageField.GetOwnerParagraph().ParagraphFormat, ltWidget.Bounds, ltWidget.Bounds.Width, ltWidget);
                    break;
                case FieldType.FieldDocVariable:
                    WField var_field = field;
                    // Looks up the document variable named by FieldValue and stores it in TextTag
                    // before drawing it.
                    ltWidget.TextTag = field.Document.Variables[var_field.FieldValue];
                    this.DrawString(ltWidget.TextTag, var_field.CharacterFormat, var_field.OwnerParagraph.ParagraphFormat, ltWidget.Bounds, ltWidget.Bounds.Width, ltWidget);
                    break;
                case FieldType.FieldNumPages:
                    WField numPagesField = field;
                    this.currTextRange = field.GetCurrentTextRange();
                    this.DrawString(field.FieldResult, this.currTextRange.CharacterFormat, numPagesField.GetOwnerParagraph().ParagraphFormat, ltWidget.Bounds, ltWidget.Bounds.Width, ltWidget);
                    break;
                case FieldType.FieldUnknown:
                    // An unknown field is drawn as its raw code text only when it has no field
                    // end.
                    if (field.FieldEnd == null)
                    {
                        this.currTextRange = field;
                        this.DrawString(field.m_fieldCode, field.GetCharFormat(), field.GetOwnerParagraph().ParagraphFormat, ltWidget.Bounds, ltWidget.Bounds.Width, ltWidget);
                    }
                    break;
                case FieldType.FieldRef:
                case FieldType.FieldPageRef:
                    string bookmarkName = null;
                    // Only bookmark cross-references record the field and bookmark name. These are
                    // kept as current state for later bookmark link creation.
                    if (field.IsBookmarkCrossRefField(ref bookmarkName))
                    {
                        this.CurrentRefField = field;
                        this.CurrentBookmarkName = bookmarkName;
                    }
                    break;
                default:
                    // Other fields with an empty range are drawn as their raw field code.
                    if (field != null && field.FieldType != FieldType.FieldHyperlink && field.Range.Count == 0)
                    {
                        this.currTextRange = field;
                        this.DrawString(field.m_fieldCode, field.GetCharFormat(), field.GetOwnerParagraph().ParagraphFormat, ltWidget.Bounds, ltWidget.Bounds.Width, ltWidget);
                    }
                    break;
            }
        }

        internal void Draw(WOleObject oleObject, LayoutedWidget ltWidget)
        {
            // An OLE object is drawn only through its picture. Without one, nothing is drawn.
            if (oleObject != null && oleObject.OlePicture != null)
            {
                this.DrawPicture(oleObject.OlePicture, ltWidget);
            }
        }

        internal void Draw(WPicture picture, LayoutedWidget ltWidget)
        {
            this.DrawPicture(picture, ltWidget);
        }

        internal void Draw(WSymbol symbol, LayoutedWidget ltWidget)
        {
            DrawSymbol(symbol, ltWidget);
        }

        private void Draw(WTable table, LayoutedWidget ltWidget)
        {
            DrawTable(table, ltWidget);
        }

        private void Draw(WTableCell cell, LayoutedWidget ltWidget)
        {
            DrawTableCell(cell, ltWidget);
        }

        private void Draw(WTableRow row, LayoutedWidget ltWidget)
        {
            DrawTableRow(row, ltWidget);
        }

        internal void Draw(WTextBox textBox, LayoutedWidget ltWidget)
        {
            DrawTextBox(textBox, ltWidget);
        }

        internal void Draw(WTextFormField textFormField, LayoutedWidget ltWidget)
        {
        }

        internal void Draw(LeafEmtyWidget leafEmtyWidget, LayoutedWidget layoutedWidget)
        {
        }

        internal void Draw(Shape shape, LayoutedWidget ltWidget)
        {
            DrawShape(shape, ltWidget);
        }

        internal void Draw(SplitStringWidget splitStringWidget, LayoutedWidget layoutedWidget)
        {
            // Draws only the split part of the text, using the real string widget's formatting.
            this.Draw(splitStringWidget.RealStringWidget, layoutedWidget, splitStringWidget.SplittedText);
            this.DrawImpl(layoutedWidget);
        }

        internal void Draw(WTextRange textRange, LayoutedWidget ltWidget)
        {
            // Text fixed at layout time in TextTag takes precedence over the range's own text.
            String text = ltWidget.TextTag != null ? ltWidget.TextTag : textRange.Text;
            Draw(textRange, ltWidget, text);
        }

        public void Draw(IStringWidget stringWidget, LayoutedWidget ltWidget, String text)
        {
            // The widget is passed on as a WTextRange. DrawImpl here has an empty body.
            this.DrawTextRange(stringWidget as WTextRange, ltWidget, text);
            this.DrawImpl(ltWidget);
        }

        internal void DrawImpl(LayoutedWidget ltWidget)
        {
        }
        internal void DrawImpl(WFootnote footNote, LayoutedWidget ltWidget)
        {
            // The footnote mark is drawn from its layout info, as that info's text range and
            // footnote ID.
            FootnoteLayoutInfo footnoteIDinfo = (footNote as IWidget).LayoutInfo as FootnoteLayoutInfo;
            this.DrawTextRange(footnoteIDinfo.TextRange, ltWidget, footnoteIDinfo.FootnoteID);
        }
        #endregion

        #region Other Methods

        private Entity GetOwnerLayoutedWidget(LayoutedWidget ltWidget)
        {
            // Returns the owner's entity, or the real container when the owner is a split
            // container. It returns null when there is no owner or the widget is neither of these.
            Entity entity = ltWidget.Owner != null ?
                (ltWidget.Owner.Widget is Entity ? ltWidget.Owner.Widget as Entity :
                ltWidget.Owner.Widget is SplitWidgetContainer ? ((ltWidget.Owner.Widget as SplitWidgetContainer).RealWidgetContainer as Entity) : null) : null;
            return entity;
        }

        private WParagraph GetParagraphWidget(LayoutedWidget ltWidget)
        {
            // Resolves split containers to their real paragraph. Any other widget gives null.
            if (ltWidget.Widget is WParagraph)
                return ltWidget.Widget as WParagraph;
            else if (ltWidget.Widget is SplitWidgetContainer)
                return (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer as WParagraph;
            return null;
        }
        #endregion
    }
}
