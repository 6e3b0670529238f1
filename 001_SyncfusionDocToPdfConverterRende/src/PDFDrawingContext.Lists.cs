/*
 * Draws list markers (numbers, bullets, picture bullets) and their tab leaders, absolute-tab
 * leaders, separator lines and text ranges onto the PDF page, working from already laid-out
 * LayoutedWidget trees. DrawList works out the marker's position through the same offset
 * arithmetic that GetListValue returns without drawing, then places the marker vertically with
 * GetYPosition and draws the optional leader with DrawListTabLeader and GetTabLeader.
 * DrawTextRange and DrawAbsoluteTab prepare bounds and a copied string format, then pass text to
 * the shared DrawString or DrawJustifiedLine. The class's IsListCharacter, currTextRange and
 * currHyperlink fields are set here across calls. GetIndexOfDecimalseparator, IsDecimalSeparator
 * and GetTabEndIndex find where a decimal tab's text splits.
 */
using System;
using System.Collections.Generic;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using System.Drawing;
using Syncfusion.Pdf.Graphics;
using Syncfusion.Layouting;
using Syncfusion.Pdf;
using Ntext = System.Text;
using System.Globalization;
namespace Syncfusion.DocToPdfConverter.Rendering
{
    internal partial class PDFDrawingContext:DocumentLayouter
    {
        /// <summary>
        /// Gets the index of decimal separator.
        /// </summary>
        /// <param name="ltWidget">The lt widget.</param>
        /// <param name="decimalTabStart">The decimal tab start.</param>
        /// <param name="decimalTabEnd">The decimal tab end.</param>
        /// <param name="leftWidth">Width of the left.</param>
        /// <param name="decimalSeparator">The decimal separator.</param>
        /// <param name="isSeparator">If set to <c>true</c> [is separator].</param>
        /// <returns></returns>
        private int GetIndexOfDecimalseparator(LayoutedWidget ltWidget,int decimalTabStart,int decimalTabEnd,ref float leftWidth,ref int decimalSeparator, ref bool isSeparator)
        {
            // Only the first character of the current culture's number decimal separator is used,
            // and only for runs that contain no digit; runs with digits go through
            // IsDecimalSeparator instead.
            char separator = System.Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator[0];
            bool isSeparatorPresent = false;
            bool hasNumber = false;
            // If no run in the range holds a separator, the method returns decimalTabStart,
            // isSeparator is left as the caller passed it, and leftWidth has grown by the width of
            // every text run in the range.
            int value = decimalTabStart;
            bool isPrevTextHasNumber = false; 
            // Both bounds are inclusive, so decimalTabEnd must be a valid child index.
            for (int i = decimalTabStart; i <= decimalTabEnd; i++)
            {
                // Only text ranges and split strings are inspected; any other child adds nothing
                // to leftWidth.
                if ((ltWidget.ChildWidgets[i].Widget as WTextRange) != null || (ltWidget.ChildWidgets[i].Widget as SplitStringWidget) != null)
                {
                    bool isTextRange = (ltWidget.ChildWidgets[i].Widget as WTextRange) != null;
                    // Reset for each run, so the value left on return belongs to the run that
                    // ended the scan or to the last run examined.
                    decimalSeparator = (int)0;
                    // A split string contributes only its split portion of the text, not the whole
                    // range it was cut from.
                    char[] ch = isTextRange ? (ltWidget.ChildWidgets[i].Widget as WTextRange).Text.ToCharArray() : (ltWidget.ChildWidgets[i].Widget as SplitStringWidget).SplittedText.ToCharArray();
                    for (int j = 0; j < ch.Length; j++)
                    {
                        if (char.IsNumber(ch[j]))
                        {
                            hasNumber = true;
                            break;
                        }
                    }
                    if (hasNumber)
                    {
                        isSeparatorPresent = IsDecimalSeparator(ch,ref decimalSeparator,isPrevTextHasNumber);
                    }
                    // A run without digits is checked only by a plain Contains test, and
                    // decimalSeparator takes the culture separator's code either way.
                    if (!hasNumber && !isSeparatorPresent)
                    {
                        if (isTextRange)
                            isSeparatorPresent = (ltWidget.ChildWidgets[i].Widget as WTextRange).Text.Contains(separator.ToString());
                        else
                            isSeparatorPresent = (ltWidget.ChildWidgets[i].Widget as SplitStringWidget).SplittedText.Contains(separator.ToString());
                        decimalSeparator = (int)separator;
                    }
                    if (!isSeparatorPresent)
                    {
                        // A split string's layout size belongs to its whole range, so its own
                        // piece is measured again with the real range's formatting.
                        SizeF size = isTextRange ? (ltWidget.ChildWidgets[i].Widget as WTextRange).LayoutInfo.Size : MeasureTextRange((ltWidget.ChildWidgets[i].Widget as SplitStringWidget).RealStringWidget as WTextRange, (ltWidget.ChildWidgets[i].Widget as SplitStringWidget).SplittedText);
                        leftWidth = leftWidth + size.Width;
                    }
                    else
                    {
                        // Example: runs "Total ", "12", ".50" with a '.' culture give index 2,
                        // because "12" has no non-digit candidate; leftWidth gains the widths of
                        // "Total " and "12".
                        value = i;
                        isSeparator = true;
                        break;
                    }
                    // Lets the next run's leading punctuation count as a separator when the run
                    // before ended a number, as ".50" does after "12".
                    isPrevTextHasNumber = hasNumber;
                }
            }
            return value;
        }

        /// <summary>
        /// Determines whether is decimal separator.
        /// </summary>
        /// <param name="ch">The CH.</param>
        /// <param name="decimalSeparator">The decimal separator.</param>
        /// <param name="isPrevTextHasNumber">If set to <c>true</c> [is previous text has number].</param>
        /// <returns></returns>
        private bool IsDecimalSeparator(char[] ch,ref int decimalSeparator,bool isPrevTextHasNumber)
        {
            // Besides code values 32 to 126, the two values held in leftQuote and rightQuote also
            // count as candidate separators.
            int leftQuote = 8217;
            int rightQuote = 8221;
            for (int i = 0; i < ch.Length; i++)
            {
                int value = ch[i];
                // Digits are skipped, so the scan stops at the first non-digit character that
                // meets every condition below.
                if (!char.IsNumber(ch[i]))
                {
                    if((value>31 && value<127) ||(value==leftQuote || value==rightQuote))
                    {
                        // Without a number in the previous run, a candidate must match the first
                        // character of the culture's currency decimal separator or follow a digit
                        // in this run; after a numeric run, any candidate in range qualifies.
                        if ((!isPrevTextHasNumber && (value == CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator[0] || (i>0 && Char.IsNumber(ch[i - 1])))) || isPrevTextHasNumber)
                        {
                            // The group separator is never accepted: in "1,234.5" with an en-US
                            // culture, ',' follows a digit but is skipped, and '.' is returned.
                            if (value != CultureInfo.CurrentCulture.NumberFormat.CurrencyGroupSeparator[0])
                            {
                                decimalSeparator = value;
                                return true;
                            }
                        }
                    }
                }
            }
            // On false, decimalSeparator keeps whatever value the caller had stored.
            return false;
        }

        /// <summary>
        /// Gets the owner paragraph.
        /// </summary>
        /// <param name="ltWidget">The lt widget.</param>
        /// <returns></returns>
        private WParagraph GetOwnerParagraph(LayoutedWidget ltWidget)
        {
            // Returns null when the widget is neither a paragraph nor a split container whose real
            // container is a paragraph.
            WParagraph ownerPara = null;
            if (ltWidget.Widget != null)
            {
                if (ltWidget.Widget is WParagraph)
                    ownerPara = ltWidget.Widget as WParagraph;
                else if (ltWidget.Widget is SplitWidgetContainer && (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer is WParagraph)
                    ownerPara = (ltWidget.Widget as SplitWidgetContainer).RealWidgetContainer as WParagraph;
            }
            return ownerPara;
        }

        /// <summary>
        /// Gets the index of the tab end.
        /// </summary>
        /// <param name="ltWidget">The lt widget.</param>
        /// <param name="startIndex">The start index.</param>
        /// <returns></returns>
        private int GetTabEndIndex(LayoutedWidget ltWidget, int startIndex)
        {
            // Scans forward from startIndex; a child counts as a tab when its layout info is
            // TabsLayoutInfo.
            for (int j = startIndex; j < ltWidget.ChildWidgets.Count; j++)
            {
                TabsLayoutInfo tabInfo = ltWidget.ChildWidgets[j].Widget.LayoutInfo as TabsLayoutInfo;
                if (tabInfo != null)
                {
                    // The range ends just before the tab, so a tab at startIndex itself yields
                    // startIndex - 1.
                    return (j - 1);
                }   
            }
            // With no tab after startIndex the range runs to the last child; an empty child list
            // gives -1.
            return ltWidget.ChildWidgets.Count -1;
        }
        /// <summary>
        /// Gets list value alignment spacing values.
        /// </summary>
        /// <param name="paragraph">The paragraph.</param>
        /// <param name="paragraphInfo">The paragraph info.</param>
        /// <param name="listFormat">The list format.</param>
        /// <returns></returns>
        internal float GetListValue(WParagraph paragraph, ParagraphLayoutInfo paragraphInfo, WListFormat listFormat)
        {
            float value = 0;
            //Update space before paragraph value.
            value = -Math.Abs(paragraphInfo.ListTab);
            SizeF size = new SizeF();
            Font listFont = paragraphInfo.ListFont.GetFont();
            WListLevel level = paragraph.GetListLevel(listFormat);
            // A picture bullet is measured as a picture; the offsets below apply to it as to text.
            if (paragraphInfo.CurrentListType == ListType.Bulleted && level.PicBullet != null)
            {
                size = MeasurePictureBulletSize(level.PicBullet, listFont);
            }
            else
                size = MeasureString(paragraphInfo.ListValue, listFont, null, paragraphInfo.CharacterFormat, true);
            // Example: ListTab 18 and a marker 10 wide give -18 for left, -23 for center and -28
            // for right alignment.
            if (paragraphInfo.ListAlignment == ListNumberAlignment.Center)
                value -= size.Width / 2;
            else if (paragraphInfo.ListAlignment == ListNumberAlignment.Right)
                value -= size.Width;

            // Right-to-left paragraphs mirror the offset, so -23 becomes 23.
            if (paragraph.ParagraphFormat.Bidi)
                value = -value;
            return value;
        }
        /// <summary>
        /// Draws the list.
        /// </summary>
        /// <param name="paragraph">The paragraph.</param>
        /// <param name="ltWidget">The lt widget.</param>
        /// <param name="listFormat">The list format.</param>
        /// 
        internal void DrawList(WParagraph paragraph, LayoutedWidget ltWidget, WListFormat listFormat)
        {
            ParagraphLayoutInfo paragraphInfo = ltWidget.Widget.LayoutInfo as ParagraphLayoutInfo;
            // Nothing is drawn for a line with no children or an empty list value.
            if (ltWidget.ChildWidgets.Count == 0 || paragraphInfo.ListValue == string.Empty)
                return;

            float value = 0;
            //Update space before paragraph value.
            value = -Math.Abs(paragraphInfo.ListTab);
            SizeF size = new SizeF();
            bool isPictureBullet = false;
            Font listFont = paragraphInfo.ListFont.GetFont();
            WListLevel level = paragraph.GetListLevel(listFormat);
            // Picture bullets are sized from the picture; every other marker is measured as
            // ListValue text in the list font.
            if (paragraphInfo.CurrentListType == ListType.Bulleted && level.PicBullet != null)
            {
                isPictureBullet = true;
                size = MeasurePictureBulletSize(level.PicBullet, listFont);
            }
            else
            {
                size = MeasureString(paragraphInfo.ListValue, listFont, null, paragraphInfo.CharacterFormat, true);
            }
            if (paragraphInfo.ListAlignment == ListNumberAlignment.Center)
                value -= size.Width / 2;
            else if (paragraphInfo.ListAlignment == ListNumberAlignment.Right)
                value -= size.Width;

            if (paragraph.ParagraphFormat.Bidi)
                value = -value;
            // rightPosition becomes the largest right edge among the first line's items, or the
            // line's own right edge when it has none; only the bidi branches use it.
            float rightPosition = 0;
            if (((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>).Count > 0)
            {
                for (int inlineIndex = 0; inlineIndex < ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>).Count; inlineIndex++)
                {
                    if (rightPosition < ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>)[inlineIndex].Bounds.Right)
                    {
                        rightPosition = ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>)[inlineIndex].Bounds.Right;
                    }
                }

            }
            else
                rightPosition = (ltWidget.ChildWidgets[0] as LayoutedWidget).Bounds.Right;
            // Left-to-right: the first line's X plus the negative offset, so the marker sits left
            // of the text. Right-to-left: the rightmost edge plus the mirrored offset minus the
            // marker width.
            float xPosition = !paragraph.ParagraphFormat.Bidi ? (ltWidget.ChildWidgets[0] as LayoutedWidget).Bounds.X + value : rightPosition + (value - size.Width);
            string printNumber = paragraphInfo.ListValue;

            // For right-to-left text the number suffix is moved from the end to the front, so "1."
            // with suffix "." becomes ".1".
            if(paragraph.ParagraphFormat.Bidi && !string.IsNullOrEmpty(level.NumberSufix))
            {
                int index = printNumber.LastIndexOf(level.NumberSufix);
                printNumber = printNumber.Remove(index);
                printNumber = printNumber.Insert(0, level.NumberSufix);
            }

            #region List xPosition
            if (((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>).Count > 0)
            {
                // Aligned the list value based on the first available item's Y position.
                // The item may be an empty paragraph or shape or Field, so we have to check whether the item is empty. If item is empty means we have to proceed to draw the next item.
                IWidget cWidget = ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>)[0].Widget;
                // A first item that is already text keeps the position from the line bounds.
                if (!(cWidget is WTextRange || cWidget is SplitStringWidget))
                {
                    // If the first item is neither an inline picture, shape, text box nor chart,
                    // the marker aligns with the next inline text or graphic item; when none
                    // follows, the earlier xPosition stays.
                    if (!(cWidget is WPicture || cWidget is Shape || cWidget is WTextBox || cWidget is WChart) || (cWidget as ParagraphItem).GetTextWrappingStyle() != TextWrappingStyle.Inline)
                    {
                        for (int i = 1; i < ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>).Count; i++)
                        {
                            IWidget followingWidget = ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>)[i].Widget;
                            if ((followingWidget is WTextRange || followingWidget is SplitStringWidget || followingWidget is WPicture || followingWidget is Shape || followingWidget is WTextBox || followingWidget is WChart) && (followingWidget as ParagraphItem).GetTextWrappingStyle() == TextWrappingStyle.Inline)
                            {
                                xPosition = !(paragraph.ParagraphFormat.Bidi) ? ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>)[i].Bounds.X + value : ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>)[i].Bounds.Right + (value - size.Width);
                                break;
                            }
                        }
                    }
                    else
                    {
                        // An inline graphic as the first item anchors the marker to that item's
                        // own X.
                        xPosition = !(paragraph.ParagraphFormat.Bidi) ? ((ltWidget.ChildWidgets[0] as LayoutedWidget).ChildWidgets as List<LayoutedWidget>)[0].Bounds.X + value : rightPosition + (value - size.Width);
                    }
                }
            }

            #endregion List xPosition

            // The marker's top is set so its bottom meets the bottom of the first text or inline
            // item; see GetYPosition.
            float yPosition = GetYPosition(ltWidget, size.Height, paragraphInfo.CurrentListType);

            // A marker taller than the line is raised by half the excess: height 20 on a 14-point
            // line moves it up 3.
            if (size.Height > (ltWidget.ChildWidgets[0] as LayoutedWidget).Bounds.Height)
                yPosition -= (size.Height - (ltWidget.ChildWidgets[0] as LayoutedWidget).Bounds.Height) / 2;
            // Set before the marker is drawn and not reset in this method.
            IsListCharacter = true;
            // A picture bullet without an image falls back to drawing ListValue as text, in a box
            // as wide as the list offset's magnitude; a leader follows only when the list tab stop
            // has one.
            if (isPictureBullet && level.PicBullet.Image != null)
            {
                PdfImage pdfImage = PdfImage.FromImage(level.PicBullet.Image);
                PDFGraphics.DrawImage(pdfImage, new RectangleF(xPosition, yPosition, size.Width, size.Height));
            }
            else
                DrawString(printNumber, paragraphInfo.CharacterFormat, paragraph.ParagraphFormat, new RectangleF(xPosition, yPosition, Math.Abs(value), size.Height), Math.Abs(value), ltWidget);
            //Draw list tab leader.
            if (paragraphInfo.ListTabStop != null && paragraphInfo.ListTabStop.TabLeader != Syncfusion.Layouting.TabLeader.NoLeader)
                DrawListTabLeader(paragraph, paragraphInfo, paragraphInfo.ListTab + size.Width + value, (ltWidget.ChildWidgets[0] as LayoutedWidget).Bounds.X, yPosition);
        }
        /// <summary>
        /// List Tab seprator.
        /// </summary>
        /// <param name="paragraph">The paragraph.</param>
        /// <param name="paragraphInfo">The paragraph info.</param>
        /// <param name="listWidth">Width of the list.</param>
        /// <param name="xPosition">The x position.</param>
        /// <param name="yPosition">The y position.</param>
        private void DrawListTabLeader(WParagraph paragraph, ParagraphLayoutInfo paragraphInfo, float listWidth, float xPosition, float yPosition)
        {
            // Leader kinds with no mapped character give an empty string, and then nothing is
            // drawn.
            string text = GetTabLeader(paragraphInfo);
            if (text != string.Empty)
            {
                // Width of one leader character in the list font, used as the step for all the
                // arithmetic below.
                float previousListTabWidth = MeasureString(text, paragraphInfo.ListFont.GetFont(), null, paragraphInfo.CharacterFormat, true, false).Width;
                // The marker width is rounded up to whole leader characters and taken from the
                // list tab. Example: ListTab 36, marker 10 wide, leader 3 wide: ceil(10/3)*3 = 12,
                // so lstTab = 24.
                float lstTab = (float)(paragraphInfo.ListTab - ((float)Math.Ceiling(listWidth / previousListTabWidth) * previousListTabWidth));
                string result = string.Empty;
                // Whole characters that fit in the remaining space: floor(24/3) = 8 dots in the
                // example; a zero or negative space gives none.
                int totalTabCharacterCount = (int)(Math.Floor(lstTab / previousListTabWidth));
                for (int i = 0; i < totalTabCharacterCount; i++)
                {
                    result += text;
                }
                SizeF size = MeasureString(result, paragraphInfo.ListFont.GetFont(), null, paragraphInfo.CharacterFormat, true, false);
                // The leader is drawn from lstTab before the text start, so it ends at the first
                // line's X.
                DrawString(result, paragraphInfo.CharacterFormat, paragraph.ParagraphFormat, new RectangleF(xPosition - lstTab, yPosition, size.Width, size.Height), size.Width, null);
            }
        }
        /// <summary>
        /// Gets the tab leader.
        /// </summary>
        /// <param name="paragraphInfo">The paragraph info.</param>
        /// <returns></returns>
        private string GetTabLeader(ParagraphLayoutInfo paragraphInfo)
        {
            string text = string.Empty;
            // Only the dotted, single and hyphenated leaders map to a character; every other value
            // leaves the string empty.
            switch (paragraphInfo.ListTabStop.TabLeader)
            {
                case Syncfusion.Layouting.TabLeader.Dotted:
                    text = ".";
                    break;
                case Syncfusion.Layouting.TabLeader.Single:
                    text = "_";
                    break;
                case Syncfusion.Layouting.TabLeader.Hyphenated:
                    text = "-";
                    break;
            }
            return text;
        }
        /// <summary>
        /// Gets the y position.
        /// </summary>
        /// <param name="ltWidget">The lt widget.</param>
        /// <param name="height">The height.</param>
        /// <returns></returns>
        private float GetYPosition(LayoutedWidget ltWidget, float height, ListType listType)
        {
            // Uses the first child that is text or an inline picture, shape or text box,
            // descending into nested paragraph lines recursively.
            for (int i = 0; i < ltWidget.ChildWidgets.Count; i++)
            {
                LayoutedWidget child = ltWidget.ChildWidgets[i];
                if (child.Widget is WTextRange || child.Widget is SplitStringWidget || ((child.Widget is WPicture || child.Widget is Shape || child.Widget is WTextBox) && (child.Widget as ParagraphItem).GetTextWrappingStyle() == TextWrappingStyle.Inline))
                {
                    // Aligns bottoms: a child with bottom 100 and marker height 12 gives 88; a
                    // zero-height child gives its own top.
                    return child.Bounds.Height == 0 ? child.Bounds.Y : child.Bounds.Bottom - height;
                }
                else if (child.Widget is WParagraph || (child.Widget is SplitWidgetContainer && (child.Widget as SplitWidgetContainer).RealWidgetContainer is WParagraph))
                {
                    return GetYPosition(child, height, listType);
                }
            }

            // With no such child, a zero-height line places the marker at the line's top.
            if (ltWidget.Bounds.Height == 0)
                return ltWidget.Bounds.Y;

            bool isApplyAfterSpacing = false;
            WParagraph para = ltWidget.Widget as WParagraph;
            // In a table cell whose row height is not exact, the last line's bounds include the
            // after spacing, which is removed so the marker sits on the text.
            if (para != null && para.IsInCell && !(((para.OwnerTextBody as WTableCell).Owner as WTableRow).m_layoutInfo as RowLayoutInfo).IsExactlyRowHeight)
            {
                isApplyAfterSpacing = (ltWidget.Widget as WParagraph).IsLastLine(ltWidget);
            }
            if (isApplyAfterSpacing)
            {
                // Example: bottom 120, after spacing 6, height 12 gives 102.
                return ltWidget.Bounds.Bottom - (ltWidget.Widget as WParagraph).ParagraphFormat.AfterSpacing - height;
            }
            return ltWidget.Bounds.Bottom - height;
        }

        /// <summary>
        /// Determines whether the specified para is empty.
        /// </summary>
        /// <param name="para">The para.</param>
        /// <returns>
        /// <c>true</c> if the specified para is empty; otherwise, <c>false</c>.
        /// </returns>
        internal bool IsEmptyParagraph(WParagraph para)
        {
            bool isEmpty = false;
            // True only when the paragraph exists and has both empty text and no items; null gives
            // false.
            if (para != null && para.Text == "" && para.Items.Count == 0)
                isEmpty = true;
            return isEmpty;
        }
        /// <summary>
        /// Draws the absolute tab.
        /// </summary>
        /// <param name="absoluteTab">The absolute tab.</param>
        /// <param name="ltWidget">The lt widget.</param>
        internal void DrawAbsoluteTab(WAbsoluteTab absoluteTab, LayoutedWidget ltWidget)
        {
            float left = ltWidget.Bounds.Left;
            float top = ltWidget.Bounds.Top;
            float height = ltWidget.Bounds.Height;
            // A copy of the shared format, so the direction flag set here does not change
            // StringFormt itself.
            System.Drawing.StringFormat format = new System.Drawing.StringFormat(StringFormt);
            if (absoluteTab.CharacterFormat.Bidi)
                format.FormatFlags |= System.Drawing.StringFormatFlags.DirectionRightToLeft;
            else
                format.FormatFlags &= ~System.Drawing.StringFormatFlags.DirectionRightToLeft;
            string text = string.Empty;
            TabsLayoutInfo tabInfo = (absoluteTab).m_layoutInfo as TabsLayoutInfo;
            // Without tab layout info or with alignment None, the text stays empty and only the
            // empty bounds are drawn.
            if (tabInfo != null && absoluteTab.Alignment != AbsoluteTabAlignment.None)
            {
                UpdateAbsoluteTabLeader(absoluteTab, ltWidget, ref text);
            }

            SizeF size = MeasureString(text, absoluteTab.CharacterFormat.Font, format);
            // Width is the measured leader text plus the widget's SubWidth, while the full layout
            // width is passed to DrawString separately.
            RectangleF bounds = new RectangleF(left, top, size.Width + ltWidget.SubWidth, height);

            DrawString(text, absoluteTab.CharacterFormat, absoluteTab.GetOwnerParagraph().ParagraphFormat, bounds, ltWidget.Bounds.Width, ltWidget);
        }
        /// <summary>
        /// Updates the absolute tab leader.
        /// </summary>
        /// <param name="absoluteTab">The absolute tab.</param>
        /// <param name="ltWidget">The lt widget.</param>
        /// <param name="text">The text.</param>
        private void UpdateAbsoluteTabLeader(WAbsoluteTab absoluteTab, LayoutedWidget ltWidget, ref string text)
        {
            TabsLayoutInfo tabInfo = (absoluteTab).m_layoutInfo as TabsLayoutInfo;
            text = string.Empty;
            System.Drawing.StringFormat stringFormat = new System.Drawing.StringFormat(StringFormt);
            WCharacterFormat textRangeFormat = absoluteTab.CharacterFormat;
            if (textRangeFormat.Bidi)
                stringFormat.FormatFlags |= System.Drawing.StringFormatFlags.DirectionRightToLeft;
            else
                stringFormat.FormatFlags &= ~System.Drawing.StringFormatFlags.DirectionRightToLeft;

            WTextRange textRange = new WTextRange(absoluteTab.Document);
            textRange.ApplyCharacterFormat(textRangeFormat);

            // Underlined or struck-out tabs are first filled with spaces so the line decoration
            // covers the tab's width.
            if (textRangeFormat.Font.Underline || textRangeFormat.Font.Strikeout)
                this.FillSpace(absoluteTab.m_layoutInfo.Font.GetFont(), ltWidget, stringFormat, ref text);

            // Only dotted, single and hyphenated leaders add characters; any other leader returns
            // after the optional space fill.
            switch (tabInfo.CurrTabLeader)
            {
                default:
                    return;
                case Syncfusion.Layouting.TabLeader.Dotted:
                    this.FillDots(absoluteTab.m_layoutInfo.Font.GetFont(), ltWidget, textRangeFormat, stringFormat, ref text);
                    return;
                case Syncfusion.Layouting.TabLeader.Single:
                    this.FillSingle(absoluteTab.m_layoutInfo.Font.GetFont(), ltWidget, textRangeFormat, stringFormat, ref text);
                    return;
                case Syncfusion.Layouting.TabLeader.Hyphenated:
                    this.FillHyphens(absoluteTab.m_layoutInfo.Font.GetFont(), ltWidget, textRangeFormat, stringFormat, ref text);
                    return;
            }
        }

        internal void DrawSeparator(WTextRange txtRange, LayoutedWidget ltWidget)
        {
            // A 0.5-point black line across the vertical middle of the widget, spanning its full
            // width.
            PdfPen borderPen = new PdfPen(new PdfColor(Color.Black), 0.5f);
            PDFGraphics.DrawLine(borderPen, new PointF(ltWidget.Bounds.X, ltWidget.Bounds.Y + ltWidget.Bounds.Height / 2), new PointF(ltWidget.Bounds.Right, ltWidget.Bounds.Y + ltWidget.Bounds.Height / 2));
        }
        /// <summary>
        /// Draws the string.
        /// </summary>
        /// <param name="txtRange">The WTextRange.</param>
        /// <param name="ltWidget">The LayoutedWidget.</param>
        internal void DrawTextRange(WTextRange txtRange, LayoutedWidget ltWidget, string text)
        {
            // A text made of the single character 3 or 4 is drawn as a horizontal line instead of
            // glyphs.
            if (text == ((char)3).ToString() || text == ((char)4).ToString())
            {
                DrawSeparator(txtRange, ltWidget);
                return;
            }
            // Stored in the shared field before any drawing of this range happens.
            currTextRange = txtRange;
            float left = ltWidget.Bounds.Left;
            float top = ltWidget.Bounds.Top;
            float width = ltWidget.Bounds.Width;
            float height = ltWidget.Bounds.Height;
            // Copied so that setting the right-to-left flag does not alter the shared StringFormt.
            System.Drawing.StringFormat stringFormat = new System.Drawing.StringFormat(StringFormt);
            if (txtRange.CharacterFormat.Bidi)
                stringFormat.FormatFlags |= System.Drawing.StringFormatFlags.DirectionRightToLeft;
            else
                stringFormat.FormatFlags &= ~System.Drawing.StringFormatFlags.DirectionRightToLeft;

            TabsLayoutInfo tabInfo = (txtRange).m_layoutInfo as TabsLayoutInfo;
            // For a tab range, the leader text replaces the drawn text unless the tab width was
            // already updated from the indent; the range's own Text is then set to a tab character
            // in the document model.
            if (tabInfo != null)
            {
                if (!tabInfo.IsTabWidthUpdatedBasedOnIndent)
                {
                    UpdateTabLeader(txtRange, ltWidget, ref text);
                }
                txtRange.Text = ControlChar.Tab;
            }

            // Defaults to the laid-out size; it is replaced by a fresh measurement unless the
            // trailing-space case below applies.
            SizeF actualTextSize = new SizeF(ltWidget.Widget.LayoutInfo.Size);
            // Inside a footnote, a text of the single character 2 is replaced by the footnote ID
            // stored in the footnote's layout info.
            if (text == ((char)2).ToString() && (txtRange.GetOwnerParagraph().OwnerTextBody).Owner is WFootnote)
                text = ((((txtRange.GetOwnerParagraph().OwnerTextBody).Owner as WFootnote)).m_layoutInfo as FootnoteLayoutInfo).FootnoteID;

            // Trailing spaces are dropped only when this is the paragraph's last item, the full
            // range text is drawn, and the text is not all blank; the layout size is then kept as
            // it is.
            if (txtRange.OwnerParagraph != null && txtRange.Text == text && txtRange.GetIndexInOwnerCollection() == txtRange.OwnerParagraph.Items.Count - 1 && txtRange.Text.Trim() != string.Empty)
            {
                text = text.TrimEnd();
            }
            else
                actualTextSize = MeasureTextRange(txtRange, text);

            // Width comes from the measured text plus SubWidth; the height is the line's.
            RectangleF bounds = new RectangleF(left, top, actualTextSize.Width + ltWidget.SubWidth, height);
            WParagraphFormat paraFormat = null;
            if (txtRange.OwnerParagraph != null)
            {
                paraFormat = txtRange.OwnerParagraph.ParagraphFormat;
            }
            WCharacterFormat format = txtRange.CharacterFormat;
            SolidBrush brush = new SolidBrush(format.TextColor);
            // Distributed alignment counts as justified here as well.
            bool isJustify = ltWidget.HorizontalAlign == HAlignment.Justify || ltWidget.HorizontalAlign == HAlignment.Distributed;
            // Plain drawing covers non-justified lines and the last line of a distributed
            // paragraph; a Justify line never takes this branch, and text for which
            // IsOwnerParagraphEmpty holds is not drawn in it.
            if ((!isJustify || ltWidget.IsLastLine) && ltWidget.HorizontalAlign != HAlignment.Justify && !IsOwnerParagraphEmpty(text))
            {
                DrawString(text, format, paraFormat, bounds, ltWidget.Bounds.Width, ltWidget);
            }
            else if (isJustify)
            {
                // Justified text followed by a tab is drawn plainly; otherwise the line is spread
                // by DrawJustifiedLine.
                if (IsTextRangeFollowWithTab(ltWidget))
                {
                    DrawString(text, format, paraFormat, bounds, ltWidget.Bounds.Width, ltWidget);
                }
                else
                {
                    DrawJustifiedLine(text, format, paraFormat, bounds, ltWidget);
                }
            }
            // While a hyperlink is open, each range adds a link area over its bounds; the link is
            // closed once the next sibling is a field end mark.
            if (currHyperlink != null)
            {
                AddHyperLink(currHyperlink, ltWidget.Bounds);
                if (txtRange.NextSibling is WFieldMark && (txtRange.NextSibling as WFieldMark).Type == FieldMarkType.FieldEnd)
                    currHyperlink = null;
            }
        }
    }
}
