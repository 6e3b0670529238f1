/*
 * Draws one justified line of text and the borders of a paragraph onto the PDF graphics of this
 * layout context. DrawJustifiedLine splits the line at spaces and draws each word on its own,
 * moving X by the word's measured width plus a per-gap extra taken from the widget's SubWidth and
 * Spaces. Horizontal character scaling goes through RotateAndScaleTransform, which sets the
 * graphics transform and divides X and width to match it. The widget overload of
 * DrawParagraphBorders works out the border rectangle and an ordered list of sides, then hands
 * both to the list overload. That overload first gathers half line widths and multi-line flags for
 * every side, then sends each border to its side drawer.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Drawing;
using System.Drawing.Imaging;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.DocIO.DLS;
using Syncfusion.Pdf.Graphics;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    /// <summary>
    /// Class PDFDrawingContext
    /// </summary>
    /// <seealso cref="Syncfusion.DocIO.DLS.Rendering.DocumentLayouter" />
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region PublicMethods

        #region Text Drawing And Formatting

        /// <summary>
        /// Draws the justified line.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <param name="charFormat">The char format.</param>
        /// <param name="paraFormat">The para format.</param>
        /// <param name="bounds">The bounds.</param>
        /// <param name="ltWidget">The lt widget.</param>
        internal void DrawJustifiedLine(string text, WCharacterFormat charFormat, WParagraphFormat paraFormat, RectangleF bounds, Layouting.LayoutedWidget ltWidget)
        {
            // Null text draws nothing. Empty text still goes on, and splitting it gives a single
            // empty token.
            if (text == null)
                return;
            // Trailing spaces are removed when the widget says it ends in one, so they are not
            // measured or drawn as a justified gap.
            if (ltWidget.IsContainsSpaceCharAtEnd)
            {
                text = text.TrimEnd(ControlChar.SpaceChar);
            }
            // The clip is saved before any per-word SetClip, so that each word can put it back
            // with ResetClip at the end of its loop pass.
            RectangleF oldClip = PDFGraphics.ClipBounds;
            if (text.Contains(NONBREAK_HYPHEN.ToString()))
            {
                // A non-breaking hyphen is drawn as a plain hyphen.
                text = text.Replace(NONBREAK_HYPHEN.ToString(), "-");
            }
            float space = 0;
            // Tokens are split here. The first-item trim below splits again, and a soft hyphen
            // replaces the first token.
            string[] strTokens =text.Split(' ');
            // The font already resolved in the current text range's layout info is preferred.
            // Without one, the font is resolved from the character format and the text.
            Font localFont = (currTextRange != null && currTextRange.m_layoutInfo != null) ?
                currTextRange.m_layoutInfo.Font.GetFont() : GetFont(charFormat, text);
            // The copy of StringFormt gets its right-to-left flag set or cleared from the run's
            // Bidi setting, leaving the shared format unchanged.
            StringFormat strFormat = new StringFormat(StringFormt);
            if (charFormat.Bidi)
                strFormat.FormatFlags |= StringFormatFlags.DirectionRightToLeft;
            else
                strFormat.FormatFlags &= ~StringFormatFlags.DirectionRightToLeft;
            Color textColor = GetTextColor(charFormat);
            Brush brush = GetBrush(textColor);
            // The default font is kept only when it differs from the run's font and the text
            // contains Unicode characters; otherwise the run's own font is used.
            Font newFont = GetDefaultFont(localFont, charFormat);
            if (localFont.Name != newFont.Name && !IsUnicodeText(text))
                newFont = localFont;
            // A soft-hyphen widget draws just "-". If the incoming bounds have no width, the
            // widget's width is used, so the highlight and the bounds.Width > 0 checks below have
            // something to work with.
            if (IsSoftHyphen(ltWidget))
            {
                text = "-";
                strTokens[0] = text;
                if (bounds.Width == 0)
                    bounds.Width = ltWidget.Bounds.Width;
            }
            // When true, measuring uses the overload that takes both fonts; otherwise only newFont
            // is measured.
            bool isUnicodeFont = localFont.Name != newFont.Name && IsUnicodeText(text);
            // The background colour fills the whole bounds before any text is drawn over it.
            if (!charFormat.TextBackgroundColor.IsEmpty)
                PDFGraphics.DrawRectangle(new PdfSolidBrush(charFormat.TextBackgroundColor), bounds);
            // Only for the first widget on its line, leading whitespace is removed (TrimStart with
            // an empty array trims whitespace) and the start moves right by its measured width.
            // For example, 50 with the whitespace and 42 without gives space = 8 and bounds.X +=
            // 8.
            if(ltWidget.Owner.ChildWidgets[0] == ltWidget)
            {
                strTokens = text.TrimStart(new char[0]).Split(' ');
                SizeF sizeBeforeTrim = MeasureString(text, localFont, newFont, strFormat, charFormat);
                SizeF sizeAfterTrim = MeasureString(text.TrimStart(new char[0]), localFont, newFont, strFormat, charFormat);
                if (sizeBeforeTrim != sizeAfterTrim)
                {
                    space = sizeBeforeTrim.Width - sizeAfterTrim.Width;
                    bounds.X += space;
                    text = text.TrimStart(new char[0]);
                }
            }
            if (!charFormat.HighlightColor.IsEmpty)
            {
                SolidBrush highlightBrush = new SolidBrush(charFormat.HighlightColor);
                SizeF textHeight = new SizeF();
                // The highlight takes its width from the bounds and its height from the measured
                // text, so it covers the glyph height rather than the whole line box.
                if(isUnicodeFont)
                    textHeight = MeasureString(text, localFont, newFont, strFormat, charFormat);
                else
                textHeight = MeasureString(text, newFont, strFormat, charFormat, false, true);
                    PDFGraphics.DrawRectangle(new PdfSolidBrush(charFormat.HighlightColor), bounds.X, bounds.Y, bounds.Width, textHeight.Height);
                highlightBrush.Dispose();
            }
            float width = ltWidget.Bounds.Width;
            float topPosition = GetClipTopPosition(bounds, false);
            float scaleFactor = charFormat.Scaling;
            // Scaling is a percentage, and 100 means no transform is applied.
            bool isNeedTransformation = (scaleFactor == 100f || (scaleFactor < 1f && scaleFactor > 600f)) ? false : true;
            PointF translatePoints = PointF.Empty;
            float rotationAngle = 0.0f;
            // The clip test uses the rectangle before the leading-whitespace shift, so the widget
            // is judged by its original start.
            RectangleF clipRect = (space != 0) ? new RectangleF(bounds.X-space,bounds.Y,bounds.Width,bounds.Height):bounds;
            // A zero-width widget, or one clipped away by its X position, returns after resetting
            // the transform. Background and highlight have already been drawn by then.
            if ((width == 0) || IsWidgetNeedToClipBasedOnXPosition(ltWidget, ref width, clipRect))
            {
                PDFGraphics.ResetTransform();
                return;
            }
            RectangleF clipBounds = GetClipBounds(bounds, width, topPosition);
            if (bounds.Width > 0)
            {
                if (isNeedTransformation)
                {
                    // This first transform uses an empty translation and zero angle. It only
                    // scales, for the emboss and engrave shadows drawn next.
                    RotateAndScaleTransform(ref bounds, ref clipBounds, scaleFactor, translatePoints, rotationAngle);
                    width = clipBounds.Width;
                }
            }
            bool isNormal = charFormat.SubSuperScript == SubSuperScript.None;
            // Upper-casing happens before emboss and engrave, so those shadows match the glyphs.
            if (charFormat.AllCaps)
                text = text.ToUpper();
            // Emboss draws a gray copy offset down and right by DEF_EMBOSS_ENGRAVE_FACTOR, and
            // engrave below does the same offset up and left. Sub- and superscript shrink the
            // shadow font by DEF_SCRIPT_FACTOR. Unicode text is drawn at a point through
            // PDFDrawString, and other text inside a rectangle.
            if (charFormat.Emboss)
            {
                Font embossFont = !isNormal ? new Font(charFormat.FontName, charFormat.FontSize / DEF_SCRIPT_FACTOR, charFormat.Font.Style) : charFormat.Font;
                PdfFont embossPdfFont = new PdfTrueTypeFont(embossFont);
                PdfBrush shadowBrush = new PdfSolidBrush(Color.Gray);
                PdfStringFormat format_emboss = new PdfStringFormat();
                format_emboss.Alignment = strFormat.Alignment;
                format_emboss.LineAlignment = strFormat.LineAlignment;
                if (IsUnicode(text))
                    PDFDrawString(text, embossPdfFont, shadowBrush, bounds.X + DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y + DEF_EMBOSS_ENGRAVE_FACTOR, format_emboss);
                else
                    PDFGraphics.DrawString(text, embossPdfFont, shadowBrush, new RectangleF(bounds.X + DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y + DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Width, bounds.Height), format_emboss, true);
            }
            if (charFormat.Engrave)
            {
                Font embossFont = !isNormal ? new Font(charFormat.FontName, charFormat.FontSize / DEF_SCRIPT_FACTOR, charFormat.Font.Style) : charFormat.Font;
                PdfFont embossPdfFont = new PdfTrueTypeFont(embossFont);
                PdfBrush shadowBrush = new PdfSolidBrush(Color.Gray);
                PdfStringFormat format_emboss = PDFGraphics.ConvertFormat(strFormat);
                if (IsUnicode(text))
                    PDFDrawString(text, embossPdfFont, shadowBrush, bounds.X - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y - DEF_EMBOSS_ENGRAVE_FACTOR, format_emboss);
                else
                    PDFGraphics.DrawString(text, embossPdfFont, shadowBrush, new RectangleF(bounds.X - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Y - DEF_EMBOSS_ENGRAVE_FACTOR, bounds.Width, bounds.Height), format_emboss, true);
            }
            SizeF textsize = new SizeF();
            if(isUnicodeFont)
                textsize = MeasureString(text, localFont, newFont, strFormat, charFormat);
            else
            textsize = MeasureString(text, newFont, strFormat, charFormat, false, false);
            // This reconciles the widget width with the measured text. For example, width 200,
            // space 0, text 180 and SubWidth 10 give sub = 10, so SubWidth becomes 20; with 4
            // spaces WordSpace becomes 5. With no spaces WordSpace is 0. The values are written
            // back onto the widget.
            if (ltWidget.Bounds.Width != (Convert.ToSingle(textsize.Width + ltWidget.SubWidth)) && text != string.Empty)
            {
                float sub = ltWidget.Bounds.Width - space - Convert.ToSingle((textsize.Width + ltWidget.SubWidth));
                ltWidget.SubWidth += sub;
                ltWidget.WordSpace = ltWidget.Spaces != 0 ? Convert.ToSingle(ltWidget.SubWidth / ltWidget.Spaces) : 0;
            }
            // Each word is drawn with this typographic format, which measures trailing spaces and
            // does not clip to the rectangle.
            StringFormat typographicFormat = new StringFormat(StringFormat.GenericTypographic);
            strFormat.FormatFlags &= ~StringFormatFlags.LineLimit;
            typographicFormat.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
            typographicFormat.FormatFlags |= StringFormatFlags.NoClip;
            // charSpace is the natural width of one space. For example, "ab cd ef" measuring 60
            // and "abcdef" measuring 50 with Spaces = 2 give (60 - 50) / 2 = 5.
            string textwithoutspace = text.Replace(" ", string.Empty);
            float xWidth = 0;
            if(isUnicodeFont)
                xWidth = MeasureString(text, localFont, newFont, strFormat, charFormat).Width;
            else
            xWidth = MeasureString(text, newFont, strFormat, charFormat, false, true).Width;
            float yWidth = 0;
            if (isUnicodeFont)
                yWidth = MeasureString(textwithoutspace, localFont, newFont, strFormat, charFormat).Width;
            else
            yWidth = MeasureString(textwithoutspace, newFont, strFormat, charFormat, false, true).Width;
            float charSpace = 0;
            if (ltWidget.Spaces > 0)
                charSpace = (xWidth - yWidth) / ltWidget.Spaces;
            float textWidth = 0;
            // The percent becomes a ratio, so 150 gives 1.5. Multiplying X and width by it undoes
            // the division from the earlier RotateAndScaleTransform call, so the call below
            // divides only once.
            float factor = (float)scaleFactor / 100;
            if (factor != 1)
            {
                clipBounds = new RectangleF(clipBounds.X * factor, clipBounds.Y, clipBounds.Width * factor, clipBounds.Height);
                bounds = new RectangleF(bounds.X * factor, bounds.Y, bounds.Width * factor, bounds.Height);
            }
            // The shadow-only transform is dropped. TransformGraphicsPosition then fills in the
            // translation and rotation for this widget before the scaling transform is built
            // again.
            PDFGraphics.ResetTransform();
            TransformGraphicsPosition(ltWidget, isNeedTransformation, ref translatePoints, ref rotationAngle);
            if (bounds.Width > 0)
            {
                if (isNeedTransformation)
                {
                    RotateAndScaleTransform(ref bounds, ref clipBounds, scaleFactor, translatePoints, rotationAngle);
                    width = clipBounds.Width;
                }
            }
            for (int i = 0; i < strTokens.Length; i++)
            {
                bool isFontChanged = false;
                // Each token is measured on its own, with both fonts only when they differ and the
                // token holds Unicode text.
                if (localFont.Name != newFont.Name && IsUnicodeText(strTokens[i]))
                    textWidth = MeasureString(strTokens[i], localFont, newFont, strFormat, charFormat).Width;
                else
                    textWidth = MeasureString(strTokens[i], newFont, strFormat, charFormat, false, true).Width;
                if (charFormat.AllCaps)
                    strTokens[i] = strTokens[i].ToUpper();
                // Unicode tokens are drawn by DrawChineseText in the run's font without the
                // per-word clip. They set isFontChanged, so any underline gap after them uses that
                // font.
                if (IsUnicode(strTokens[i]))
                {
                    DrawChineseText(strTokens[i], charFormat, localFont, brush, new RectangleF(bounds.X, bounds.Y, textWidth, bounds.Height), typographicFormat);
                    isFontChanged = true;
                }
                else
                {
                    // The clip runs from the current X to the widget's right edge plus the
                    // justification extra, both brought back by factor, and a negative value is
                    // clamped to 0. For example, width 200, widget X 100, bounds.X 150, SubWidth
                    // 20 and factor 1 give 200 - 50 + 20 = 170.
                    float subWidth = ltWidget.SubWidth / factor;
                    if (subWidth < 0)
                        subWidth = 0;
                    float newWidth = (width - (bounds.X - (ltWidget.Bounds.X / factor))) + subWidth;
                    if (newWidth < 0)
                        newWidth = 0;
                    clipBounds = new RectangleF(bounds.X, bounds.Y, newWidth, bounds.Height);
                    SetClip(clipBounds, oldClip);
                    // A word whose clip comes out empty is skipped, and bounds.X is not advanced
                    // for it.
                    if (IsClipBoundsNeedToBeUpdated)
                    {
                        if (PDFGraphics.ClipBounds.Width == 0)
                        {
                            //The text is entirely clipped(does not fit in the groupshape or textbox or cell)
                            PDFGraphics.ResetTransform();
                            ResetClip(oldClip);
                            continue;
                        }
                    }
                    // Small caps, non-zero character spacing and plain text each take their own
                    // drawing path. Sub- and superscript divide the font size by
                    // DEF_SCRIPT_FACTOR.
                    if (charFormat.SmallCaps)
                        DrawSmallCapString(strTokens[i], charFormat, new RectangleF(bounds.X, bounds.Y, textWidth, bounds.Height), newFont, typographicFormat, brush, false);
                    else
                    {
                        Font localNormalFont = !isNormal ? new Font(newFont.Name, newFont.Size / DEF_SCRIPT_FACTOR, newFont.Style) : newFont;
                        if (charFormat.CharacterSpacing != 0)
                            DrawStringBasedOnCharSpacing(localNormalFont, brush, new RectangleF(bounds.X, bounds.Y, textWidth, bounds.Height), strTokens[i], strFormat, charFormat);
                        else
                        {
                            PdfFont pdfFont = new PdfTrueTypeFont(localNormalFont);
                            PdfBrush pdfBrush = new PdfSolidBrush(textColor);
                            PdfStringFormat format_normal = PDFGraphics.ConvertFormat(typographicFormat);
                            PDFGraphics.DrawString(strTokens[i], pdfFont, pdfBrush, new RectangleF(bounds.X, bounds.Y, textWidth, bounds.Height), format_normal, true);
                        }
                    }
                }
                Font underlinedfont = isFontChanged ? localFont : newFont;
                // The gap after a word is the natural space plus the justification extra, brought
                // back by factor.
                float wordwidth = charSpace + ltWidget.WordSpace/factor;
                // An underlined run carries its underline across each gap except after the last
                // word. Spaces are added until their total width covers the gap, so a gap of 7
                // with a space width of 3 gives three spaces (7, 4, 1, then -2).
                if (underlinedfont.Underline && i != strTokens.Length - 1)
                {
                    string under = "";
                    int nCount = 0;
                    while (wordwidth > 0)
                    {
                        under += " ";
                        wordwidth -= MeasureString(" ", newFont, strFormat).Width;
                        nCount++;
                    }
                    float behindThewordwidth = MeasureString(under, underlinedfont, strFormat).Width;
                    Font localNormalFont = !isNormal ? new Font(underlinedfont.Name, underlinedfont.Size / DEF_SCRIPT_FACTOR, underlinedfont.Style) : underlinedfont;
                    //localFont is used for Unicode support
                    PdfFont pdfFont = new PdfTrueTypeFont(localFont);
                    PdfBrush pdfBrush = new PdfSolidBrush(GetTextColor(charFormat));
                    PdfStringFormat format_normal = PDFGraphics.ConvertFormat(strFormat);
                    PDFGraphics.DrawString(under, pdfFont, pdfBrush, new RectangleF(bounds.X + textWidth, bounds.Y, behindThewordwidth, bounds.Height), format_normal, true);
                }
                // Inside the line, except on the last line, a space is drawn in the gap and X
                // moves by the word, the justification extra and the natural space. After the last
                // token, or on a paragraph's last line, X moves by the word and one natural space
                // only.
                if (!ltWidget.IsLastLine && i != strTokens.Length - 1)
                {
                    RectangleF spaceBounds = new RectangleF(bounds.X + textWidth, bounds.Y, charSpace + ltWidget.WordSpace, bounds.Height);
                    Font localNormalFont = !isNormal ? new Font(underlinedfont.Name, underlinedfont.Size / DEF_SCRIPT_FACTOR, underlinedfont.Style) : underlinedfont;
                    PdfFont pdfFont = new PdfTrueTypeFont(localFont); //Here localFont is used for unicode support.
                    PdfBrush pdfBrush = new PdfSolidBrush(GetTextColor(charFormat));
                    PDFGraphics.DrawString(" ", pdfFont, pdfBrush, spaceBounds);
                    float xval = textWidth + (ltWidget.WordSpace/factor) + charSpace;
                    bounds.X += xval;
                }
                else
                    bounds.X = bounds.X + textWidth + charSpace;
                // The clip saved at the start is restored after every word, so one word's clip
                // never limits the next.
                ResetClip(oldClip);
            }
        }
        /// <summary>
        /// Rotates the and scale transform in PDF
        /// </summary>
        private void RotateAndScaleTransform(ref RectangleF bounds, ref RectangleF clipBounds, float scaleFactor, PointF translatePoints, float rotationAngle)
        {
            // The percent becomes a ratio, and 0 is treated as 1 so the divisions below never
            // divide by zero.
            scaleFactor = scaleFactor / 100;
            if (scaleFactor == 0)
                scaleFactor = 1;
            // Points are scaled along X only, then rotated, then translated, because Rotate and
            // Scale prepend and Translate appends.
            System.Drawing.Drawing2D.Matrix matrixTransformation = new System.Drawing.Drawing2D.Matrix();
            matrixTransformation.Rotate(rotationAngle);
            //Scaling text along the X-axis
            matrixTransformation.Scale(scaleFactor, 1);
            matrixTransformation.Translate(translatePoints.X, translatePoints.Y, System.Drawing.Drawing2D.MatrixOrder.Append);
            PDFGraphics.Transform = matrixTransformation;
            // X and width are divided by the scale so that the transform maps them back to their
            // page positions. At 200%, X 100 becomes 50 and is drawn at 100.
            bounds = new RectangleF(bounds.X / scaleFactor, bounds.Y, (float)(bounds.Width / scaleFactor), bounds.Height);
            clipBounds = new RectangleF(clipBounds.X / scaleFactor, clipBounds.Y, (float)(clipBounds.Width / scaleFactor), clipBounds.Height);
        }
        /// <summary>
        /// Prepares the matrix.
        /// </summary>
        /// <param name="matrix">The matrix.</param>
        /// <param name="pageScale">The page scale.</param>
        /// <returns>PDF Transformation Matrix</returns>
        private PdfTransformationMatrix PrepareMatrix(System.Drawing.Drawing2D.Matrix matrix, float pageScale)
        {
            // The page scale is applied with Y flipped, the given matrix is multiplied in, and Y
            // is flipped back, so a matrix written for Y-down coordinates acts in a Y-up space.
            PdfTransformationMatrix result = new PdfTransformationMatrix();
            PdfTransformationMatrix matrixPDF = new PdfTransformationMatrix();
            matrixPDF.Matrix = matrix;
            result.Scale(pageScale, -pageScale);
            result.Multiply(matrixPDF);
            result.Scale(1, -1);
            return result;
        }
        #endregion
        #region Borders

        /// <summary>
        /// Draws the paragraph borders.
        /// </summary>
        ///<param name="paragraph">Paragraph associated with the layouted widget.</param>
        /// <param name="paraFormat">The para format.</param>
        /// <param name="ltWidget">The lt widget.</param>
        /// <param name="isParagraphMarkIsHidden">Set whether the paragraph mark skip flag is set or not.</param>
        private void DrawParagraphBorders(WParagraph paragraph, WParagraphFormat paraFormat, Layouting.LayoutedWidget ltWidget, bool isParagraphMarkIsHidden)
        {
            // Starts from the widget's bounds, which the steps below adjust for cells, hidden
            // marks, indents, spacing and page splits.
            RectangleF currentBounds = ltWidget.Bounds;
            Layouting.ParagraphLayoutInfo paraInfo = paragraph.m_layoutInfo as Layouting.ParagraphLayoutInfo;
            // When all five sides are set to be skipped, nothing is drawn.
            if (paraInfo != null && paraInfo.SkipBottomBorder && paraInfo.SkipLeftBorder && paraInfo.SkipRightBorder && paraInfo.SkipTopBorder && paraInfo.SkipHorizonatalBorder)
                return;
            // A single line of zero width whose first non-bookmark item is a text-wrapping break
            // that ends the line gets no border.
            if (ltWidget.ChildWidgets.Count == 1)
            {
                RectangleF childbounds = ltWidget.ChildWidgets[0].Bounds;
                if (childbounds.Width == 0)
                {
                    Layouting.LayoutedWidget lineWidget = ltWidget.ChildWidgets[0];
                    bool isSkipBorder = false;
                    for (int i = 0; i < lineWidget.ChildWidgets.Count; i++)
                    {

                        if (!(lineWidget.ChildWidgets[i].Widget is BookmarkStart)
                            && !(lineWidget.ChildWidgets[i].Widget is BookmarkEnd))
                        {
                            if (lineWidget.ChildWidgets[i].Widget is Break && (lineWidget.ChildWidgets[i].Widget as Break).BreakType == BreakType.TextWrappingBreak && i == lineWidget.ChildWidgets.Count - 1)
                            {
                                isSkipBorder = true;
                                break;
                            }
                            else
                                break;
                        }
                    }
                    if (isSkipBorder)
                        return;
                }
            }
            //Adjust the bounds to draw the cell paragraph borders
            WTableCell tableCell = paragraph.GetOwnerEntity() as WTableCell;
            // In a row whose height is not exact, the paragraph's after-spacing is taken off the
            // height so the border does not enclose it.
            if (tableCell != null)
            {
                WTableRow row = tableCell.Owner as WTableRow;
                if (row != null)
                {
                    Layouting.RowLayoutInfo rowInfo = row.m_layoutInfo as Layouting.RowLayoutInfo;
                    if (rowInfo != null && paragraph.IsInCell && !rowInfo.IsExactlyRowHeight)
                        currentBounds.Height -= paragraph.ParagraphFormat.AfterSpacing;
                }
            }

            if (ltWidget.Owner != null)
            {
                //Add Next Paragraphs Bounds to Current Bounds
                if (isParagraphMarkIsHidden)
                {
                    AddNextParagraphBounds(ltWidget, ref currentBounds);
                }
            }

            bool isCurrLastPara = false;
            bool isPrevFirstPara = false;
            Layouting.ILayoutInfo layoutInfo = ltWidget.Widget.LayoutInfo;
            Layouting.ParagraphLayoutInfo paraLayoutInfo = layoutInfo as Layouting.ParagraphLayoutInfo;
            if (paraLayoutInfo != null)
            {
                // Only a negative (hanging) first-line indent moves the left edge; a positive one
                // is ignored.
                float firstLineIndentForBorder = paraLayoutInfo.FirstLineIndent;
                if (firstLineIndentForBorder > 0)
                    firstLineIndentForBorder = 0;
                float leftMargin = paraLayoutInfo.Paddings.Left + firstLineIndentForBorder;
                float rightMargin = paraLayoutInfo.Paddings.Right;

                IEntity afterPara = paragraph.NextSibling;
                // A paragraph split at the page end has its bottom suppressed through
                // isCurrLastPara, and its height loses the bottom border's space.
                if (ltWidget.IsLastItemInPage && ltWidget.TextTag == "Splitted")
                {
                    isCurrLastPara = true;
                    currentBounds.Height -= paragraph.ParagraphFormat.Borders.Bottom.Space;
                }
                // When the paragraph is last on the page and not split, its bottom is skipped only
                // if it has no bottom border type.
                if (ltWidget.IsLastItemInPage && ltWidget.TextTag != "Splitted")
                    paraInfo.SkipBottomBorder = paragraph.ParagraphFormat.Borders.Bottom.BorderType == BorderStyle.None;
                // A following paragraph with the same borders sets isCurrLastPara, which keeps
                // this paragraph's bottom border from being drawn.
                if (afterPara is WParagraph && !ltWidget.IsLastItemInPage)
                {
                    WParagraphFormat nextParaFormat = ((WParagraph)afterPara).ParagraphFormat;
                    Borders nextParaBorders = nextParaFormat.Borders;
                    if (!nextParaBorders.NoBorder)
                        isCurrLastPara = paragraph.IsAdjacentParagraphHaveSameBorders((WParagraph)afterPara, paraLayoutInfo.Margins.Left + firstLineIndentForBorder);
                }
                IEntity prevPara = paragraph.PreviousSibling;
                Borders prevParaBorders = null;
                // A previous paragraph with the same borders sets isPrevFirstPara, which drops the
                // top border and switches to the between-paragraphs horizontal border. When the
                // paragraph is first on the page or has no previous paragraph, the top is skipped
                // only if it has no type, and the horizontal border is always skipped.
                if (prevPara is WParagraph && !layoutInfo.IsFirstItemInPage)
                {
                    WParagraphFormat prevParaFormat = ((WParagraph)prevPara).ParagraphFormat;
                    prevParaBorders = prevParaFormat.Borders;
                    if (!prevParaBorders.NoBorder)
                        isPrevFirstPara = paragraph.IsAdjacentParagraphHaveSameBorders((WParagraph)prevPara, paraLayoutInfo.Margins.Left + firstLineIndentForBorder);
                }
                else if (paraInfo != null)
                {
                    paraInfo.SkipTopBorder = paragraph.ParagraphFormat.Borders.Top.BorderType == BorderStyle.None;
                    paraInfo.SkipHorizonatalBorder = true;
                }

                bool isShiftBounds = false;
                if (ltWidget.ChildWidgets.Count > 0)
                {
                    RectangleF bound = ltWidget.Bounds;
                    // When the first line starts below the widget's top, for example because of
                    // before-spacing, the border top moves up to that line. The gap left is the
                    // top border's width and space, or the previous horizontal border's when only
                    // that one is drawn. The bottom stays fixed.
                    if (Math.Round(bound.Y, 2) != Math.Round(ltWidget.ChildWidgets[0].Bounds.Y, 2))
                    {
                        float previousSpace = 0;
                        if (prevParaBorders != null)
                            previousSpace = prevParaBorders.Horizontal.GetLineWidth() + prevParaBorders.Horizontal.Space;
                        RectangleF firstLineBounds = ltWidget.ChildWidgets[0].Bounds;
                        currentBounds.Y = firstLineBounds.Y - (paraInfo.SkipTopBorder ? (paraInfo.SkipHorizonatalBorder ? 0 : previousSpace) : paraFormat.Borders.Top.GetLineWidth() + paraFormat.Borders.Top.Space);
                        currentBounds.Height = bound.Bottom - currentBounds.Y;
                        isShiftBounds = true;
                    }
                }
                // A skipped bottom stretches the height by the bottom margin. A paragraph with a
                // back colour that is not isCurrLastPara cancels that stretch.
                if (paraInfo.SkipBottomBorder)
                {
                    currentBounds.Height += paraInfo.BottomMargin;
                    if (!paraFormat.BackColor.IsEmpty && !isCurrLastPara)
                        currentBounds.Height -= paraInfo.BottomMargin;
                }
                // Width loses the left margin and the right indent. A lone, unsplit, auto-width
                // frame paragraph outside a cell, with no neighbour in the same frame, takes its
                // line's width instead.
                currentBounds.Width -= (layoutInfo as Layouting.ILayoutSpacingsInfo).Margins.Left + paraFormat.RightIndent;
                if (ltWidget.ChildWidgets.Count == 1)
                {
                    if (ltWidget.TextTag != "Splitted" && !paragraph.IsInCell && paragraph.ParagraphFormat.IsFrame && paragraph.ParagraphFormat.FrameWidth == 0 && !paragraph.ParagraphFormat.IsNextParagraphInSameFrame() && !paragraph.ParagraphFormat.IsPreviousParagraphInSameFrame())
                        currentBounds.Width = ltWidget.ChildWidgets[0].Bounds.Width;
                }
                // For example, left padding 4, first-line indent -18 and right padding 4 give
                // leftMargin -14, so X moves 14 left and the width grows by |-14 + 4| = 10.
                currentBounds.X += leftMargin;
                currentBounds.Width = currentBounds.Width + Math.Abs(leftMargin + rightMargin);
                if (!isShiftBounds)
                    currentBounds.Height = currentBounds.Bottom - currentBounds.Y;
                Borders border = paraFormat.Borders;
                // The list order is the drawing order, so a border added later is drawn over the
                // ones before it.
                List<Border> borderRenderingOrder = new List<Border>();
                if (!paraInfo.SkipHorizonatalBorder)
                {
                    // When the paragraph joins the previous one, the previous horizontal border is
                    // listed with whichever of the left and right sides are drawn. If their
                    // colours differ, they are reordered by SortByColorBrightness when all widths
                    // match, or by SortTwoBorders when only one pair of widths matches.
                    if (isPrevFirstPara)
                    {
                        if (!paraInfo.SkipLeftBorder && !paraInfo.SkipRightBorder)
                        {
                            borderRenderingOrder.Add(prevParaBorders.Horizontal);
                            borderRenderingOrder.Add(border.Left);
                            borderRenderingOrder.Add(border.Right);
                            if (prevParaBorders.Horizontal.Color != border.Left.Color || prevParaBorders.Horizontal.Color != border.Right.Color)
                            {
                                if (prevParaBorders.Horizontal.LineWidth == border.Left.LineWidth && prevParaBorders.Horizontal.LineWidth == border.Right.LineWidth)
                                    borderRenderingOrder.Sort(new SortByColorBrightness());
                                else if (prevParaBorders.Horizontal.LineWidth == border.Left.LineWidth)
                                    SortTwoBorders(borderRenderingOrder, prevParaBorders.Horizontal, border.Left, border, true);
                                else if (prevParaBorders.Horizontal.LineWidth == border.Right.LineWidth)
                                    SortTwoBorders(borderRenderingOrder, prevParaBorders.Horizontal, border.Right, border, false);
                            }
                        }
                        else if (!paraInfo.SkipLeftBorder)
                        {
                            borderRenderingOrder.Add(prevParaBorders.Horizontal);
                            borderRenderingOrder.Add(border.Left);
                            SortTwoBorders(borderRenderingOrder, prevParaBorders.Horizontal, border.Left, null, false);
                        }
                        else if (!paraInfo.SkipRightBorder)
                        {
                            borderRenderingOrder.Add(prevParaBorders.Horizontal);
                            borderRenderingOrder.Add(border.Right);
                            SortTwoBorders(borderRenderingOrder, prevParaBorders.Horizontal, border.Right, null, false);
                        }
                        else
                            borderRenderingOrder.Add(prevParaBorders.Horizontal);
                    }
                }
                // With the joined list, only the bottom may be added. Otherwise the sides go in as
                // left, right, top, bottom, each subject to its skip flag.
                if (borderRenderingOrder.Count > 0)
                {
                    if (!paraInfo.SkipBottomBorder && !isCurrLastPara)
                        borderRenderingOrder.Add(border.Bottom);
                }
                else
                {
                    if (!paraInfo.SkipLeftBorder)
                        borderRenderingOrder.Add(border.Left);
                    if (!paraInfo.SkipRightBorder)
                        borderRenderingOrder.Add(border.Right);
                    if (!paraInfo.SkipTopBorder && !isPrevFirstPara)
                        borderRenderingOrder.Add(border.Top);
                    if (!paraInfo.SkipBottomBorder && !isCurrLastPara)
                        borderRenderingOrder.Add(border.Bottom);
                }
                // Draw Borders
                if (borderRenderingOrder.Count > 0)
                    DrawParagraphBorders(borderRenderingOrder, currentBounds, border, prevParaBorders);
            }
        }
        /// <summary>
        /// Draw Borders for a given mrange based on the borders specified.
        /// If borders are specified inside wider borders must be drawn in this order
        /// to get nice borders.
        /// </summary>
        /// <param name="borderRenderingOrder">Ordered List of borders to Draw the Paragraph Borders</param>
        /// <param name="bounds">The bounds.</param>
        /// <param name="borders">Collection of Borders.</param>
        private void DrawParagraphBorders(List<Border> borderRenderingOrder, RectangleF bounds, Borders borders, Borders previousBorder)
        {
            // The rectangle is pushed left by DEF_SCRIPT_FACTOR and widened by 3 before any side
            // is drawn.
            bounds.X -= DEF_SCRIPT_FACTOR;
            bounds.Width += 3;
            bool lftLWMultiLine = false, rtLWMultiLine = false, topLWMultiLine = false, btmLWMultiLine = false, hztLWMultiLine = false;
            float leftOffset = 0, rightOffset = 0, topOffset = 0, bottomOffset = 0, horizontalOffset = 0;
            // The first pass records each listed side's half line width and multi-line style.
            // Every side drawer then gets its neighbours' values, so corners can meet whatever
            // order the sides are drawn in.
            foreach (Border border in borderRenderingOrder)
            {
                switch (border.BorderPosition)
                {
                    case Border.BorderPositions.Top:
                        topLWMultiLine = IsMultiLineParagraphBorder(border.BorderType);
                        topOffset = border.GetLineWidth() / 2;
                        break;
                    case Border.BorderPositions.Right:
                        rtLWMultiLine = IsMultiLineParagraphBorder(border.BorderType);
                        rightOffset = border.GetLineWidth() / 2;
                        break;
                    case Border.BorderPositions.Bottom:
                        btmLWMultiLine = IsMultiLineParagraphBorder(border.BorderType);
                        bottomOffset = border.GetLineWidth() / 2;
                        break;
                    case Border.BorderPositions.Left:
                        lftLWMultiLine = IsMultiLineParagraphBorder(border.BorderType);
                        leftOffset = border.GetLineWidth() / 2;
                        break;
                    case Border.BorderPositions.Horizontal:
                        hztLWMultiLine = IsMultiLineParagraphBorder(border.BorderType);
                        horizontalOffset = border.GetLineWidth() / 2;
                        break;
                }
            }
            // The second pass draws the sides in list order. A side that is not in the list keeps
            // an offset of 0 and a false flag.
            foreach (Border border in borderRenderingOrder)
            {
                switch (border.BorderPosition)
                {
                    case Border.BorderPositions.Horizontal:
                        DrawHorizontalBorder(borderRenderingOrder, bounds, borders, border, lftLWMultiLine,
                            rtLWMultiLine, hztLWMultiLine, horizontalOffset, leftOffset, rightOffset);
                        break;
                    case Border.BorderPositions.Left:
                        DrawLeftBorder(borderRenderingOrder, bounds, borders, border, previousBorder, topLWMultiLine,
                            btmLWMultiLine, lftLWMultiLine, hztLWMultiLine, leftOffset, topOffset, horizontalOffset, bottomOffset);
                        break;
                    case Border.BorderPositions.Right:
                        DrawRightBorder(borderRenderingOrder, bounds, borders, border, previousBorder, topLWMultiLine,
                            hztLWMultiLine, rtLWMultiLine, btmLWMultiLine, rightOffset, topOffset, horizontalOffset, bottomOffset);
                        break;
                    case Border.BorderPositions.Top:
                        DrawTopBorder(borderRenderingOrder, bounds, borders, border, topLWMultiLine,
                            topOffset, leftOffset, rightOffset);
                        break;
                    case Border.BorderPositions.Bottom:
                        DrawBottomBorder(borderRenderingOrder, bounds, borders, border, btmLWMultiLine, leftOffset, bottomOffset, rightOffset);
                        break;
                }
            }
        }
        #endregion
        #endregion
    }
}
