/*
 * Aligns the text that follows right, center and decimal tab stops on a laid-out line. It widens
 * the tab widget before each run of text and moves the run's children right by the same amount.
 * UpdateTabPosition walks the line's children once for right stops and once for center stops, then
 * passes the same line to the decimal pass and to the in-cell decimal pass, so each later pass
 * works on bounds the earlier ones may already have moved. A run is a group of consecutive non-tab
 * children that share the previous tab's justification; it is measured from its first child's X to
 * the Right of the child that GetTabEndIndex returns. Decimal alignment uses the width of the text
 * before the decimal separator, so the separator lands on the stop, and a trailing tab widget of
 * the matching kind is stretched to reach its stop.
 */
using System;
using System.Drawing;
using Syncfusion.Pdf.Graphics;
using Syncfusion.Pdf;
using Syncfusion.Pdf.Tables;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.Pdf.Lists;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Convertors;
using Syncfusion.DocIO.DLS.Layouting;
using Syncfusion.Layouting;
using Syncfusion.OfficeChart;
using Syncfusion.Pdf.Security;
using System.IO;
using System.Globalization;
using Syncfusion.Compression.Zlib;
using Syncfusion.Pdf.Parsing;
using Stream = System.IO.Stream;
using TabJustification = Syncfusion.Layouting.TabJustification;


namespace Syncfusion.DocToPdfConverter.Rendering
{
    ///<summary>
    /// Class to convert DocIO Document to PDF Document.
    ///</summary>
    internal partial class PDFDrawingContext : DocumentLayouter
    {
		#region Override Method

        ///<summary>
        /// Method to update the bounds of the child widgets of tabs layoutInfo widget. 
        ///</summary>
        ///<param name="widget">The instance of the layoutedwidget.</param>
        internal void UpdateTabPosition(LayoutedWidget widget, RectangleF clientArea)
        {
           // Only the bounds of the line's direct children change, and a null line is ignored. The
           // right pass and the center pass share diffwidth, startIndex and swDumpStart, so the
           // center pass resets startIndex and swDumpStart before its loop.
           if (widget != null)
           {
            // Shift for the current run: the gap between the run's width and the distance to its
            // stop, added to each child's X when the run is closed.
            float diffwidth = 0.0f;
            int startIndex = 0;
            // True while no run is open; the first matching child records startIndex and clears
            // it.
            bool swDumpStart = true;
            //Process for the tab aligning right
            for (int i = 0; i < widget.ChildWidgets.Count; i++)
            {
                TabsLayoutInfo ltcurrentInfo = widget.ChildWidgets[i].Widget.LayoutInfo as TabsLayoutInfo;
                // A child belongs to a right run when the tab before it is right-justified and the
                // child is not itself a tab widget.
                if (widget.ChildWidgets[i].PrevTabJustification == TabJustification.Right && ltcurrentInfo == null)
                {
                    if (swDumpStart)
                    {

                        startIndex = i;
                        swDumpStart = false;
                        //Update the right justified right end char width spacing...
                        if (widget.ChildWidgets.Count > i - 1 && i != 0)
                        {
                            // The child just before the run's first child is the tab that opened
                            // the run; only when it carries TabsLayoutInfo is a shift computed.
                            TabsLayoutInfo prevInfo = widget.ChildWidgets[i - 1].Widget.LayoutInfo as TabsLayoutInfo;
                            // end is the last child of the run, so currTabPos below is the run's
                            // full width.
                            int end = GetTabEndIndex(widget, startIndex);
                            if (prevInfo != null)
                            {
                                float prevTabPos = (float)prevInfo.PageMarginLeft;
                                float currTabPos = widget.ChildWidgets[end].Bounds.Right - widget.ChildWidgets[startIndex].Bounds.X;
                                WParagraph paragraph = GetOwnerParagraph(widget);
                                // The stop is the tab position plus the page left margin; under
                                // Word 2013 compatibility, a stop past PageMarginRight is pulled
                                // back to that margin.
                                float tabStopPos = paragraph != null && paragraph.Document.Settings.CompatibilityMode == CompatibilityMode.Word2013 && prevInfo.m_currTab.Position + prevTabPos > prevInfo.PageMarginRight ? (float)prevInfo.PageMarginRight : prevInfo.m_currTab.Position + prevTabPos;
                                tabStopPos = tabStopPos - widget.ChildWidgets[startIndex].Bounds.X;
                                // Example: Position 300 with a left margin of 72 gives a stop at
                                // 372. A run from X 100 to Right 180 has currTabPos 80, tabStopPos
                                // becomes 272 and diffwidth 192, so the run's right edge lands on
                                // 372.
                                if (currTabPos < tabStopPos)
                                {
                                    diffwidth = tabStopPos - currTabPos;
                                    // The opening tab widget takes the gap as its width, so it
                                    // covers the space the run is moved across.
                                    widget.ChildWidgets[startIndex - 1].Bounds = new RectangleF(widget.ChildWidgets[startIndex - 1].Bounds.X, widget.ChildWidgets[startIndex - 1].Bounds.Y, diffwidth, widget.ChildWidgets[startIndex - 1].Bounds.Height);
                                }
                                else
                                {
                                    // A run as wide as the distance to its stop, or wider, stays
                                    // where it is.
                                    diffwidth = 0;
                                }

                            }
                        }
                    }
                }
                else
                {
                    //Update right justified child widgets...
                    for (; startIndex <= i; startIndex++)
                    {
                        // Closing the run: each right-justified non-tab child from startIndex to i
                        // moves by diffwidth. After the loop startIndex is i + 1, so no child is
                        // visited twice.
                        if (widget.ChildWidgets[startIndex].PrevTabJustification == TabJustification.Right && !(widget.ChildWidgets[startIndex].Widget.LayoutInfo is TabsLayoutInfo))
                        {
                            widget.ChildWidgets[startIndex].Bounds = new RectangleF(widget.ChildWidgets[startIndex].Bounds.X + diffwidth, widget.ChildWidgets[startIndex].Bounds.Y, widget.ChildWidgets[startIndex].Bounds.Width, widget.ChildWidgets[startIndex].Bounds.Height);
                        }
                        swDumpStart = true;
                    }
                }
                // The last child closes any run that is still open, since no later child reaches
                // the else branch for it.
                if (i == widget.ChildWidgets.Count - 1)
                {
                    for (; startIndex <= i; startIndex++)
                    {
                        if (widget.ChildWidgets[startIndex].PrevTabJustification == TabJustification.Right && !(widget.ChildWidgets[startIndex].Widget.LayoutInfo is TabsLayoutInfo))
                        {
                            widget.ChildWidgets[startIndex].Bounds = new RectangleF(widget.ChildWidgets[startIndex].Bounds.X + diffwidth, widget.ChildWidgets[startIndex].Bounds.Y, widget.ChildWidgets[startIndex].Bounds.Width, widget.ChildWidgets[startIndex].Bounds.Height);
                        }
                        swDumpStart = true;
                    }
                    TabsLayoutInfo info = widget.ChildWidgets[i].Widget.LayoutInfo as TabsLayoutInfo;
                    // A trailing right tab widget with nothing after it is stretched from its X to
                    // its stop, Position plus PageMarginLeft.
                    if (info != null && info.m_currTab.Justification == TabJustification.Right)
                    {
                        widget.ChildWidgets[i].Bounds = new RectangleF(widget.ChildWidgets[i].Bounds.X, widget.ChildWidgets[i].Bounds.Y, info.m_currTab.Position + (float)info.PageMarginLeft - widget.ChildWidgets[i].Bounds.X, widget.ChildWidgets[i].Bounds.Height);
                    }
                }

            }

            //Process for the tab aligning center
            startIndex = 0;
            // Each center run starts with no shift; only a run that fits before its stop sets one.
            swDumpStart = true;
            for (int i = 0; i < widget.ChildWidgets.Count; i++)
            {
                TabsLayoutInfo ltcurrentInfo = widget.ChildWidgets[i].Widget.LayoutInfo as TabsLayoutInfo;
                // Runs are grouped as in the right pass, but keyed on center-justified tabs.
                if (widget.ChildWidgets[i].PrevTabJustification == TabJustification.Center && ltcurrentInfo == null)
                {
                    if (swDumpStart)
                    {

                        startIndex = i;
                        swDumpStart = false;
                        diffwidth = 0;
                        //Update the center justified end char width spacing...
                        if (widget.ChildWidgets.Count > i-1 && i!=0)
                        {
                            int end = GetTabEndIndex(widget, startIndex);

                            RectangleF bounds = widget.ChildWidgets[end].Bounds;
                            // endTabPos is half the run's width, the offset from the run's start
                            // to its midpoint.
                            float endTabPos = (bounds.Right - widget.ChildWidgets[startIndex].Bounds.X) / 2;
                            TabsLayoutInfo prevInfo = widget.ChildWidgets[i - 1].Widget.LayoutInfo as TabsLayoutInfo;
                            if (prevInfo != null)
                            {
                                //Bug 41320: MS Word will place the center justified tab text in its default tab stop position even though declared tab stop position exceeds right indent.
                                float currTabPos = prevInfo.m_currTab.Position + (float)prevInfo.PageMarginLeft;
                                // curPos is the distance from the run's start to the stop.
                                float curPos = currTabPos - widget.ChildWidgets[startIndex].Bounds.X;
                                WParagraph paragraph = GetOwnerParagraph(widget);
                                // Under Word 2013 compatibility, a stop beyond PageMarginRight is
                                // replaced by that margin and the full run width is used, so the
                                // run's right edge is aligned to the margin instead of its middle.
                                if (paragraph != null && paragraph.Document.Settings.CompatibilityMode == CompatibilityMode.Word2013 && prevInfo.m_currTab.Position + prevInfo.PageMarginLeft > prevInfo.PageMarginRight)
                                {
                                    curPos = (float)prevInfo.PageMarginRight - widget.ChildWidgets[startIndex].Bounds.X;
                                    endTabPos = endTabPos * 2;
                                }

                                WParagraph paragraphs = GetOwnerParagraph(widget);
                                // Example: a stop at 300 and a run from X 100 to Right 160 give
                                // endTabPos 30, curPos 200 and diffwidth 170, so the run spans 270
                                // to 330 with its middle on the stop. A run too wide for this
                                // keeps diffwidth 0.
                                if (endTabPos < curPos)
                                {
                                    bool canShift = true;
                                    // In a justified paragraph the shift is applied only when the
                                    // run's shifted right edge stays left of PageMarginRight.
                                    if(paragraphs != null && paragraphs.ParagraphFormat.GetAlignmentToRender() == HorizontalAlignment.Justify)
                                    {
                                        RectangleF value = widget.ChildWidgets[end].Bounds;
                                        canShift = value.Right + curPos - endTabPos < prevInfo.PageMarginRight;
                                    }
                                    if (canShift)
                                    {
                                        diffwidth = curPos - endTabPos;
                                        widget.ChildWidgets[startIndex - 1].Bounds = new RectangleF(widget.ChildWidgets[startIndex - 1].Bounds.X, widget.ChildWidgets[startIndex - 1].Bounds.Y, diffwidth, widget.ChildWidgets[startIndex - 1].Bounds.Height);
                                    }
                                }
                            }
                        }
                    }
                }
                else
                {
                    //Update center justified child widgets...
                    for (; startIndex <= i; startIndex++)
                    {
                        // Only center-justified non-tab children move, by the diffwidth of the
                        // latest run start, which is 0 when that run did not fit.
                        if (widget.ChildWidgets[startIndex].PrevTabJustification == TabJustification.Center && !(widget.ChildWidgets[startIndex].Widget.LayoutInfo is TabsLayoutInfo))
                        {
                            widget.ChildWidgets[startIndex].Bounds = new RectangleF(widget.ChildWidgets[startIndex].Bounds.X + diffwidth, widget.ChildWidgets[startIndex].Bounds.Y, widget.ChildWidgets[startIndex].Bounds.Width, widget.ChildWidgets[startIndex].Bounds.Height);
                        }
                    }
                    swDumpStart = true;
                }
                if (i == widget.ChildWidgets.Count - 1)
                {
                    for (; startIndex <= i; startIndex++)
                    {
                        if (widget.ChildWidgets[startIndex].PrevTabJustification == TabJustification.Center && !(widget.ChildWidgets[startIndex].Widget.LayoutInfo is TabsLayoutInfo))
                        {
                            widget.ChildWidgets[startIndex].Bounds = new RectangleF(widget.ChildWidgets[startIndex].Bounds.X + diffwidth, widget.ChildWidgets[startIndex].Bounds.Y, widget.ChildWidgets[startIndex].Bounds.Width, widget.ChildWidgets[startIndex].Bounds.Height);
                        }
                        swDumpStart = true;
                    }
                    TabsLayoutInfo info = widget.ChildWidgets[i].Widget.LayoutInfo as TabsLayoutInfo;
                    if (info != null && info.m_currTab.Justification == TabJustification.Center)
                    {
                        // A trailing center tab widget is stretched to its stop in the same way as
                        // a right one.
                        widget.ChildWidgets[i].Bounds = new RectangleF(widget.ChildWidgets[i].Bounds.X, widget.ChildWidgets[i].Bounds.Y, info.m_currTab.Position + (float)info.PageMarginLeft - widget.ChildWidgets[i].Bounds.X, widget.ChildWidgets[i].Bounds.Height);
                    }
                }

            }
            //Process the tab alignment: decimal.
            UpdateDecimalTabPosition(widget, clientArea);
            // The in-cell pass runs on the same line after the general decimal pass, so its shift
            // adds to whatever the general pass has already applied.
            UpdateDecimalTabPositionInCell(widget, clientArea);
           }
        } 
        
        
        /// <summary>
        /// Update decimal tab position.
        /// </summary>
        /// <param name="ltWidget">LayoutedWidget.</param>
        private void UpdateDecimalTabPosition(LayoutedWidget ltWidget, RectangleF clientArea)
        {
            //Process for the tab aligning decimal
            bool isDecimalTabStart = false;
            // isDecimalTab is true from a run's start until that run has been shifted once.
            bool isDecimalTab = false;
            int decimalTabStart = 0;
            float widthToShift = 0.0f;
            for (int i = 0; i < ltWidget.ChildWidgets.Count; i++)
            {
                TabsLayoutInfo ltcurrentInfo = ltWidget.ChildWidgets[i].Widget.LayoutInfo as TabsLayoutInfo;
                if (ltWidget.ChildWidgets[i].PrevTabJustification == TabJustification.Decimal && ltcurrentInfo == null)
                {
                    // isDecimalTabStart becomes true only after an earlier child has passed
                    // through the else branch, so a run never opens at index 0 and i - 1 is always
                    // a valid index.
                    if (isDecimalTabStart)
                    {
                        decimalTabStart = i;
                        isDecimalTabStart = false;
                        isDecimalTab = true;
                        //Update the decimal tab width spacing...
                        if (ltWidget.ChildWidgets.Count > i - 1)
                        {
                            // widthToShift is the gap that puts the run's decimal separator on the
                            // stop; the opening tab at i - 1 takes it as its width.
                            widthToShift = GetWidthToShift(ltWidget, decimalTabStart, false, clientArea);
                            ltWidget.ChildWidgets[i - 1].Bounds = new RectangleF(ltWidget.ChildWidgets[i - 1].Bounds.X, ltWidget.ChildWidgets[i - 1].Bounds.Y, widthToShift, ltWidget.ChildWidgets[i - 1].Bounds.Height);
                        }
                    }
                }
                else
                {
                    // IsDecimalTabStart always returns true, which lets the next run open. It
                    // moves the run only while isDecimalTab is set, and clearing the flag right
                    // after means later calls with the same decimalTabStart move nothing.
                    isDecimalTabStart = IsDecimalTabStart(ltWidget, decimalTabStart, isDecimalTab, i, widthToShift, false);
                    isDecimalTab = false;
                }
                if (i == ltWidget.ChildWidgets.Count - 1)
                {
                    // For the last child this shifts a run that is still open; if the else branch
                    // above has already shifted it, isDecimalTab is false and nothing moves twice.
                    isDecimalTabStart = IsDecimalTabStart(ltWidget, decimalTabStart, isDecimalTab, i, widthToShift, false);
                    TabsLayoutInfo info = ltWidget.ChildWidgets[i].Widget.LayoutInfo as TabsLayoutInfo;
                    // A trailing decimal tab widget is stretched from its X to its stop.
                    if (info != null && info.m_currTab.Justification == TabJustification.Decimal)
                    {
                        ltWidget.ChildWidgets[i].Bounds = new RectangleF(ltWidget.ChildWidgets[i].Bounds.X, ltWidget.ChildWidgets[i].Bounds.Y, info.m_currTab.Position + (float)info.PageMarginLeft - ltWidget.ChildWidgets[i].Bounds.X, ltWidget.ChildWidgets[i].Bounds.Height);
                    }
                }
            }
        }

        /// <summary>
        /// To update the decimal tab position in cell.
        /// </summary>
        /// <param name="ltWidget">LayoutedWidget.</param>
        private void UpdateDecimalTabPositionInCell(LayoutedWidget ltWidget, RectangleF clientArea)
        {
            int decimalTabStart = 0;
            float widthToShift = 0.0f;
            bool isDecimalTabStart = false;
            // Returns without changes when the line has no owner paragraph.
            WParagraph paragraph = GetOwnerParagraph(ltWidget);
            if (paragraph == null)
                return;
            for (int i = 0; i < ltWidget.ChildWidgets.Count; i++)
            {
                // Applies only to a paragraph in a table cell whose first tab stop is decimal; the
                // condition does not depend on i, so it holds for every child or for none.
                if (paragraph.IsInCell && paragraph.ParagraphFormat.Tabs.Count != 0 && paragraph.ParagraphFormat.Tabs[0].Justification == Syncfusion.DocIO.DLS.TabJustification.Decimal)
                {
                    // The shift is computed once, at the first child. Each child is then moved by
                    // it once: the first by the i == 0 call below, every later one here.
                    if (i == 0)
                    {
                        isDecimalTabStart = false;
                        // In a cell, the run is taken to start at child 0, and the shift is
                        // measured against clientArea rather than the page.
                        widthToShift = GetWidthToShift(ltWidget, decimalTabStart, true, clientArea);
                    }
                    else
                    {
                        isDecimalTabStart = IsDecimalTabStart(ltWidget, i, false, i, widthToShift, true);
                    }
                    if (i == 0)
                    {
                        isDecimalTabStart = IsDecimalTabStart(ltWidget, decimalTabStart, false, i, widthToShift, true);
                    }
                }
            }
        }

        /// <summary>
        /// To check whether the decimal tab is started or not
        /// </summary>
        /// <param name="ltWidget">Layouted widget.</param>
        /// <param name="decimalTabStart">Decimal end index.</param>
        /// <param name="isDecimalTab">Current char is decimal tab or not.</param>
        /// <param name="index">Char position.</param>
        /// <param name="widthToShift">Width to shift.</param>
        /// <param name="isInCell">Set true if the paragraph is in cell.</param>
        /// <returns>True or false.</returns>
        private bool IsDecimalTabStart(LayoutedWidget ltWidget, int decimalTabStart, bool isDecimalTab, int index, float widthToShift, bool isInCell)
        {
            // decimalTabStart is a copy, so advancing it does not move the caller's run start. In
            // a cell every child in the range moves; otherwise only decimal-justified non-tab
            // children move, and only while isDecimalTab is set.
            for (; decimalTabStart <= index; decimalTabStart++)
            {
                if (isInCell)
                {
                    ltWidget.ChildWidgets[decimalTabStart].Bounds = new RectangleF(ltWidget.ChildWidgets[decimalTabStart].Bounds.X + widthToShift,
                                                                                         ltWidget.ChildWidgets[decimalTabStart].Bounds.Y,
                                                                                         ltWidget.ChildWidgets[decimalTabStart].Bounds.Width,
                                                                                         ltWidget.ChildWidgets[decimalTabStart].Bounds.Height);
                }
                else if (ltWidget.ChildWidgets[decimalTabStart].PrevTabJustification == TabJustification.Decimal && !(ltWidget.ChildWidgets[decimalTabStart].Widget.LayoutInfo is TabsLayoutInfo))
                {
                    if (isDecimalTab)
                    {
                        ltWidget.ChildWidgets[decimalTabStart].Bounds = new RectangleF(ltWidget.ChildWidgets[decimalTabStart].Bounds.X + widthToShift,
                                        ltWidget.ChildWidgets[decimalTabStart].Bounds.Y,
                                        ltWidget.ChildWidgets[decimalTabStart].Bounds.Width,
                                        ltWidget.ChildWidgets[decimalTabStart].Bounds.Height);
                    }
                }
            }
            // The result is always true; callers use it to let the next decimal run open.
            return true;
        }

        /// <summary>
        /// Gets width to be shifted.
        /// </summary>
        /// <param name="ltWidget">Layouted widget.</param>
        /// <param name="decimalTabStart">Decimal tab start.</param>
        /// <param name="isInCell">Set true if the paragraph is in cell.</param>
        /// <returns></returns>
        private float GetWidthToShift(LayoutedWidget ltWidget, int decimalTabStart, bool isInCell, RectangleF clientArea)
        {
            float widthToShift = 0.0f;
            float widthToEndDecimal = 0.0f;
            float leftWidth = 0.0f;
            // The run spans decimalTabStart to the index that GetTabEndIndex returns.
            int decimalTabEnd = GetTabEndIndex(ltWidget, decimalTabStart);
            WParagraph paragraph = GetOwnerParagraph(ltWidget);
            // leftWidth is the width of the run's text before its decimal separator.
            leftWidth = GetLeftWidth(ltWidget, decimalTabStart, decimalTabEnd);
            float distanceFromTab = 0;
            // The first tab stop of the nearest format with tabs gives the default distance; in a
            // cell it is used unchanged.
            WParagraphFormat paragraphFormat = GetCurrentTabFormat(paragraph);
            if (paragraphFormat != null && paragraphFormat.Tabs.Count > 0)
                distanceFromTab = paragraphFormat.Tabs[0].Position;
            float widgetLeft = 0;
            // widthToEndDecimal sums the widths of every child in the run.
            for (int i = decimalTabStart; i <= decimalTabEnd; i++)
            {
                widthToEndDecimal = widthToEndDecimal + ltWidget.ChildWidgets[i].Bounds.Width;
            }
            float columnWidth;
            if (isInCell)
            {
                // In a cell, the client area gives both the available width and the left edge.
                columnWidth = clientArea.Width;
                widgetLeft = clientArea.X;
            }
            else
            {
                // Outside a cell, the section's client width less the paragraph's right margin is
                // used when it exceeds the first tab position; otherwise the fixed value 1584 is
                // used.
                columnWidth = GetColumnWidth(paragraph) > distanceFromTab ? GetColumnWidth(paragraph) : 1584.0f;
                // Requires decimalTabStart of at least 1 and a preceding child that carries
                // TabsLayoutInfo, as the general decimal pass arranges.
                TabsLayoutInfo info = ltWidget.ChildWidgets[decimalTabStart - 1].Widget.LayoutInfo as TabsLayoutInfo;
                widgetLeft = (float)info.PageMarginLeft;
                // distanceFromTab becomes the gap from the run's start to the stop, with the same
                // Word 2013 clamp to PageMarginRight as the right and center passes.
                distanceFromTab = (paragraph != null && paragraph.Document.Settings.CompatibilityMode == CompatibilityMode.Word2013 && info.m_currTab.Position + info.PageMarginLeft > info.PageMarginRight ? (float)info.PageMarginRight : info.m_currTab.Position + widgetLeft) - ltWidget.ChildWidgets[decimalTabStart].Bounds.X;
            }
            // When the text before the separator already reaches the stop, the shift stays 0.
            if (leftWidth < distanceFromTab)
            {
                // If the text after the separator fits between the stop and the column width, the
                // separator goes on the stop. Example: with the run at X 100, a left margin of 72
                // and a stop Position of 200, distanceFromTab is 172. For a run 40 wide with 16
                // before the separator, the remaining 24 fits, so widthToShift is 156 and the
                // separator lands at 100 + 156 + 16 = 272.
                if ((widthToEndDecimal - leftWidth) < (columnWidth - distanceFromTab))
                {
                    widthToShift = distanceFromTab - leftWidth;
                    float leftPos = (float)(ltWidget.ChildWidgets[decimalTabStart].Bounds.X - widgetLeft);
                    // Outside a cell, if the shifted run would end past columnWidth measured from
                    // the left margin, the shift is cut by that overflow, so the run ends exactly
                    // at columnWidth.
                    if (!isInCell && columnWidth < (leftPos + distanceFromTab + widthToEndDecimal - leftWidth))
                    {
                        float extends = leftPos + distanceFromTab + widthToEndDecimal - leftWidth - columnWidth;
                        widthToShift = widthToShift - extends;
                    }
                }
                else
                {
                    // Otherwise the shift is the column width left over after the run's width.
                    widthToShift = columnWidth - widthToEndDecimal;
                }
            }
            return widthToShift;
        }

        /// <summary>
        /// Walks up the BaseFormat chain from the paragraph's own format and returns the first
        /// format with any tab stops. It returns null when the chain ends, or reaches a base that
        /// is not a WParagraphFormat, before such a format is found.
        /// </summary>
        internal WParagraphFormat GetCurrentTabFormat(WParagraph paragraph)
        {
            WParagraphFormat format = paragraph.ParagraphFormat;
            while (format != null)
            {
                if (format.Tabs.Count > 0)
                    break;
                format = format.BaseFormat as WParagraphFormat;
            }
            return format;
        }
        /// <summary>
        /// Climbs the Owner chain to the enclosing WSection and returns its page client width less
        /// the paragraph's right margin from its ParagraphLayoutInfo; it returns 0 when no section
        /// is found.
        /// </summary>
        private float GetColumnWidth(WParagraph paragraph)
        {
            Entity entity = paragraph;
            float width = 0.0f;
            for (; !(entity is WSection); entity = entity.Owner)
            {
                if (entity == null)
                    break;
            }
            if (entity is WSection)
                width = (entity as WSection).PageSetup.ClientWidth - (float)((paragraph.m_layoutInfo as ParagraphLayoutInfo).Margins.Right);
            return width;
        }

        /// <summary>
        /// Returns the width of the text in children decimalTabStart to decimalTabEnd that comes
        /// before the decimal separator. Whole ranges before the separator's range are summed by
        /// GetIndexOfDecimalseparator, then the part of the separator's range before its first
        /// separator character is measured and added. A paragraph with no children gives 0.
        /// </summary>
        internal float GetLeftWidth(WParagraph paragraph, int decimalTabStart, int decimalTabEnd)
        {
            float leftWidth = 0.0f;
            if (paragraph.ChildEntities.Count != 0)
            {
                int decimalseparatorIndex = 0;
                int decimalSeparator = 0;
                bool isSeparator = false;
                decimalseparatorIndex = GetIndexOfDecimalseparator(paragraph, decimalTabStart, decimalTabEnd, ref leftWidth, ref decimalSeparator, ref isSeparator);
                if (paragraph.ChildEntities[decimalseparatorIndex] is WTextRange)
                {
                    if (isSeparator)
                    {
                        string text = (paragraph.ChildEntities[decimalseparatorIndex] as WTextRange).Text;
                        // value[0] is the text before the first separator character, for example
                        // "12" from "12.50" when the separator is '.'.
                        string[] value = text.Split((char)decimalSeparator);
                        SizeF size = MeasureTextRange((paragraph.ChildEntities[decimalseparatorIndex] as WTextRange), value[0]);
                        leftWidth = leftWidth + size.Width;
                    }
                }
            }
            return leftWidth;
        }

        /// <summary>
        /// Same computation over laid-out children, where the separator's child may also be a
        /// SplitStringWidget; its split text is measured with the WTextRange it was split from.
        /// </summary>
        internal float GetLeftWidth(LayoutedWidget ltWidget, int decimalTabStart, int decimalTabEnd)
        {
            float leftWidth = 0.0f;
            if (ltWidget.ChildWidgets.Count != 0)
            {
                int decimalseparatorIndex = 0; 
                int decimalSeparator = 0;
                bool isSeparator = false;
                decimalseparatorIndex = GetIndexOfDecimalseparator(ltWidget, decimalTabStart, decimalTabEnd, ref leftWidth, ref decimalSeparator, ref isSeparator);
                // When no separator is found, isSeparator stays false and nothing is added for the
                // child at the returned index.
                if (ltWidget.ChildWidgets[decimalseparatorIndex].Widget is WTextRange)
                {
                    if (isSeparator != false)
                    {
                        string text = (ltWidget.ChildWidgets[decimalseparatorIndex].Widget as WTextRange).Text;
                        string[] value = text.Split((char)decimalSeparator);
                        SizeF size = MeasureTextRange((ltWidget.ChildWidgets[decimalseparatorIndex].Widget as WTextRange), value[0]);
                        leftWidth = leftWidth + size.Width;
                    }
                }
                else if (ltWidget.ChildWidgets[decimalseparatorIndex].Widget is SplitStringWidget)
                {
                    if (isSeparator)
                    {
                        string text = (ltWidget.ChildWidgets[decimalseparatorIndex].Widget as SplitStringWidget).SplittedText;
                        string[] value = text.Split((char)decimalSeparator);
                        SizeF size = MeasureTextRange(((ltWidget.ChildWidgets[decimalseparatorIndex].Widget as SplitStringWidget).RealStringWidget as WTextRange), value[0]);
                        leftWidth = leftWidth + size.Width;
                    }
                }
            }
            return leftWidth;
        }

        /// <summary>
        /// Scans the text ranges from decimalTabStart to decimalTabEnd for the first one that holds
        /// a decimal separator and returns its index, adding the layout widths of the ranges before
        /// it to leftWidth. When none is found, it returns 0 with isSeparator false. Children that
        /// are not text ranges are skipped and add no width.
        /// </summary>
        private int GetIndexOfDecimalseparator(WParagraph paragraph, int decimalTabStart, int decimalTabEnd, ref float leftWidth, ref int decimalSeparator, ref bool isSeparator)
        {
            // Only the first character of the current culture's decimal separator string is used.
            char numberDecimalSeparator = CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            bool isDecimalSeparator = false;
            bool isLastCharIsNumber = false;
            int decimalIndex = 0;
            bool prevIsNumber = false;
            for (int i = decimalTabStart; i <= decimalTabEnd; i++)
            {
                if (paragraph.ChildEntities[i] is WTextRange)
                {
                    // decimalSeparator is cleared for each text range before that range is
                    // examined.
                    decimalSeparator = 0;
                    char[] chars = ((paragraph.ChildEntities[i] as WTextRange).Text).ToCharArray();
                    for (int j = 0; j < chars.Length; j++)
                    {
                        // The flag is set when the range contains any digit and is not cleared for
                        // later ranges, so once it is set, each later range goes through
                        // IsDecimalSeparator.
                        if (char.IsNumber(chars[j]))
                        {
                            isLastCharIsNumber = true;
                            break;
                        }
                    }
                    if (isLastCharIsNumber)
                    {
                        isDecimalSeparator = IsDecimalSeparator(chars, ref decimalSeparator, prevIsNumber);
                    }

                    // A range with no digit counts as holding a separator when its text contains
                    // the culture's separator character; decimalSeparator is set to that character
                    // either way.
                    if (!isLastCharIsNumber && !isDecimalSeparator)
                    {
                        if ((paragraph.ChildEntities[i] as WTextRange).Text.Contains(numberDecimalSeparator.ToString()))
                            isDecimalSeparator = true;
                        decimalSeparator = numberDecimalSeparator;
                    }

                    if (!isDecimalSeparator)
                    {
                        // Each range before the separator adds its whole laid-out width.
                        SizeF size = ((IWidget)(paragraph.ChildEntities[i] as WTextRange)).LayoutInfo.Size;
                        leftWidth = leftWidth + size.Width;
                    }
                    else
                    {
                        decimalIndex = i;
                        isSeparator = true;
                        break;
                    }
                    // prevIsNumber tells IsDecimalSeparator whether a digit has been seen in an
                    // earlier range.
                    prevIsNumber = isLastCharIsNumber;
                }
            }
            return decimalIndex;
        }
        #endregion
    }
}
