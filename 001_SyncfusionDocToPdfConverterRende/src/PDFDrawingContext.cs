/*
 * Draws laid-out Word content onto PDF pages: paragraph back colors and textures, justified last
 * lines, bar tab stops, borders, lists, text box fills and outlines, and shapes that overlap other
 * content. It extends the document layouter and holds a PdfGraphics for output and a
 * System.Drawing Graphics for measuring, both switched to the same page unit by the main
 * constructor. A 1x1 bitmap graphics, a font metric and a typographic string format are created
 * lazily on first use. DrawParagraph and DrawOverLappedShapeWidgets record the paragraph being
 * drawn in currParagraph before any drawing. Overlapping shape widgets are collected in a
 * dictionary keyed by order, then drawn in ascending key order, after which the dictionary is
 * cleared and the order counter goes back to 1.
 */
using System;
using System.Collections.Generic;
using Syncfusion.Pdf.Graphics;
using System.Drawing;
using Syncfusion.DocIO.DLS;
using Syncfusion.Layouting;
using Syncfusion.Drawing;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.DocToPdfConverter;

using Syncfusion.CompoundFile.DocIO.Detection;
using Syncfusion.CompoundFile.DocIO;
using Syncfusion.DocIO.DLS.Escher;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    /// <summary>
    /// Describes the drawing context for PDF.
    /// </summary>
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region Fields

        private const float DEF_SCRIPT_FACTOR = 1.5f;
        private const float DEF_EMBOSS_ENGRAVE_FACTOR = 0.2f;
        private const float DEF_FONT_SIZE = 12.0f;
        private const float DEF_PICBULLET_MIN_FONT_SIZE = 4.0f;
        private const float DEF_PICBULLET_SCALE_FACTOR = 10f;

        private const char NONBREAK_HYPHEN = (char)0x001E;
        /// <summary>
        /// U+00AD is the Unicode soft hyphen; the character above it is stored as control code
        /// 0x1E.
        /// </summary>
        private const char SOFT_HYPHEN = (char)0x00AD;
        private const char SPACE = ' ';

        private float[] ThinThickThinArray = new float[] { -0.75f, -0.75f, 1f, -0.75f, -0.75f };

        internal int m_footnoteId = 1;

        internal int m_endnoteId = 1;

        private PdfGraphics m_pdfgraphics;

        private Graphics m_graphics;

        private Graphics m_graphicsBmp;

        /// <summary>
        /// The current processing paragraph.
        /// </summary>
        internal WParagraph currParagraph;
        internal WTextRange currTextRange;
        internal Hyperlink currHyperlink;
        private WField m_currentField;
        private string m_currentBkName;
        /// <summary>
        /// Packs three flags into one byte: bit 0 backs IsListCharacter, bit 1
        /// IsClipBoundsNeedToBeUpdated and bit 2 IsTextBoxBoundsNeedToBeUpdated.
        /// </summary>
        private byte m_bFlag = 0;
        /// <summary>
        /// Each dictionary maps a name to a rectangle; the list is returned as is by Hyperlinks, so
        /// callers share this instance.
        /// </summary>
        private List<Dictionary<string, RectangleF>> m_hyperLinks = new List<Dictionary<string, RectangleF>>();
        internal float m_pageMarginLeft = 0f;
        /// <summary>
        /// Set by DrawParagraph to the bounds of the paragraph's layouted widget.
        /// </summary>
        internal RectangleF CurrParagraphBounds = new RectangleF();
        /// <summary>
        /// Stays null until OverLappedShapeWidgets is first read; keys give the drawing order.
        /// </summary>
        private Dictionary<int, LayoutedWidget> m_overLappedShapeWidgets = null;

        [ThreadStatic]
        private static List<Dictionary<string, DocIO.DLS.Rendering.DocumentLayouter.BookmarkHyperlink>> m_bookmarkHyperlinks;
        #endregion


        #region Properties

        private bool IsListCharacter
        {
            get { return (m_bFlag & 0x0001) != 0; }
            // The mask 0xfe clears bit 0, so adding 1 works like a bitwise OR; e.g. flags 0b110
            // set true gives 0b111, and set false keeps 0b110.
            set { m_bFlag = (byte)((m_bFlag & 0xfe) + (value ? 0x0001 : 0)); }
        }

        internal bool IsClipBoundsNeedToBeUpdated
        {
            get { return (((m_bFlag & 0x0002) >> 1) != 0); }
            // The mask 0xfd clears bit 1 before the shifted value is added; e.g. flags 0b011 set
            // false gives 0b001, set true gives 0b011.
            set { m_bFlag = (byte)((m_bFlag & 0xfd) + ((value ? 0x0001 : 0) << 1)); }
        }

        internal bool IsTextBoxBoundsNeedToBeUpdated
        {
            get { return (((m_bFlag & 0x0004) >> 2) != 0); }
            // The mask 0xfb clears bit 2; setting true on 0b001 gives 0b101.
            set { m_bFlag = (byte)((m_bFlag & 0xfb) + ((value ? 0x0001 : 0) << 2)); }
        }

        internal WField CurrentRefField
        {
            get
            {
                return this.m_currentField;
            }
            set
            {
                this.m_currentField = value;
            }
        }

        internal string CurrentBookmarkName
        {
            get
            {
                return this.m_currentBkName;
            }
            set
            {
                this.m_currentBkName = value;
            }
        }

        internal PdfGraphics PDFGraphics
        {
            get
            {
                return this.m_pdfgraphics;
            }
            set
            {
                if (m_pdfgraphics != value)
                {
                    m_pdfgraphics = value;
                }
            }
        }

        internal Graphics Graphics
        {
            get
            {
                return this.m_graphics;
            }
            set
            {
                if (m_graphics != value)
                {
                    m_graphics = value;
                }
            }
        }

        internal Graphics GraphicsBmp
        {
            get
            {
                // Created once on first access from a 1x1 bitmap, giving a Graphics with no
                // visible surface; PageUnit is set to points so measurements come back in points.
                if (m_graphicsBmp == null)
                {
                    Bitmap bit = new Bitmap(1, 1);
                    m_graphicsBmp = Graphics.FromImage(bit);
                    bit.SetResolution(120, 120);
                    m_graphicsBmp.PageUnit = GraphicsUnit.Point;
                }
                return this.m_graphicsBmp;
            }
        }

        public List<Dictionary<string, RectangleF>> Hyperlinks
        {
            get { return m_hyperLinks; }
        }

        /// <summary>
        /// Returns the base layouter's static BookmarkHyperlinks list.
        /// </summary>
        internal static List<Dictionary<string, DocIO.DLS.Rendering.DocumentLayouter.BookmarkHyperlink>> BookmarkHyperlinksList
        {
            get { return DocumentLayouter.BookmarkHyperlinks; }
        }

        /// <summary>
        /// Thread-static, so each thread gets its own list; the field starts as null on every
        /// thread.
        /// </summary>
        [ThreadStatic]
        private static List<BookmarkPosition> m_bookmarks;

        internal static List<BookmarkPosition> Bookmarks
        {
            get
            {
                // Created lazily because a thread-static field has no per-thread initializer; each
                // thread builds its list on its first read.
                if (m_bookmarks == null)
                    m_bookmarks = new List<BookmarkPosition>();
                return m_bookmarks;
            }
        }

        internal Dictionary<Int32, LayoutedWidget> OverLappedShapeWidgets
        {
            get
            {
                if (m_overLappedShapeWidgets == null)
                    m_overLappedShapeWidgets = new Dictionary<Int32, LayoutedWidget>();
                return m_overLappedShapeWidgets;
            }
        }
        /// <summary>
        /// Reset to 1 by DrawOverLappedShapeWidgets after the collected shapes are drawn.
        /// </summary>
        internal int m_orderIndex = 1;

        internal FontMetric FontMetric
        {
            get
            {
                if (this.m_fontmetric == null)
                {
                    this.m_fontmetric = new FontMetric();
                }
                return this.m_fontmetric;
            }
        }

        private Syncfusion.Layouting.FontMetric m_fontmetric;

        internal StringFormat StringFormt
        {
            get
            {
                // Built once and reused by every caller of this property.
                if (this.m_stringformat == null)
                {
                    // GenericTypographic drops the extra padding that GDI+ adds around measured
                    // text.
                    this.m_stringformat = new StringFormat(StringFormat.GenericTypographic);
                    // Clearing LineLimit lets a partly fitting last line be laid out instead of
                    // dropped.
                    m_stringformat.FormatFlags &= ~StringFormatFlags.LineLimit;
                    // Trailing spaces are otherwise excluded from measured width; including them
                    // keeps run widths consistent when text ends in a space.
                    m_stringformat.FormatFlags |= StringFormatFlags.MeasureTrailingSpaces;
                    // NoClip lets drawn text extend past its layout rectangle.
                    m_stringformat.FormatFlags |= StringFormatFlags.NoClip;
                    m_stringformat.Trimming = StringTrimming.Word;
                }
                return this.m_stringformat;
            }
        }

        private StringFormat m_stringformat;

        internal RectangleF TextBoxBounds
        {
            get
            {
                return this.m_textboxBounds;
            }
            set
            {
                this.m_textboxBounds = value;
            }
        }

        private RectangleF m_textboxBounds;

        #endregion

        #region Constructor

        /// <summary>
        /// Leaves both graphics objects null; they can be set later through the PDFGraphics and
        /// Graphics properties.
        /// </summary>
        internal PDFDrawingContext()
        {
        }

        /// <summary>
        /// A null pdfgraphics throws ArgumentException; graphics is used directly, so a null value
        /// fails at its PageUnit assignment. Both objects get the same unit so measured sizes match
        /// drawn sizes.
        /// </summary>
        internal PDFDrawingContext(PdfGraphics pdfgraphics, Graphics graphics, GraphicsUnit pageUnit)
        {
            if (pdfgraphics == null)
            {
                throw new ArgumentException("Graphics");
            }
            this.m_pdfgraphics = pdfgraphics;
            this.m_pdfgraphics.PageUnit = pageUnit;

            this.m_graphics = graphics;
            this.m_graphics.PageUnit = pageUnit;
        }
        #endregion

        /// <summary>
        /// Method for drawing overlapped shape widgets
        /// </summary>
        internal void DrawOverLappedShapeWidgets(bool isHaveToInitLayoutInfo)
        {
            // Iterating a sorted copy of the keys, not the dictionary itself, fixes the drawing
            // order and keeps the loop valid if the dictionary changes while drawing.
            List<int> keys = new List<int>(OverLappedShapeWidgets.Keys);
            //Sorting the overlapped widgets based on order 
            keys.Sort();
            //Draw the overlapped widgets based on order
            foreach (int key in keys)
            {
                // The owner paragraph is stored before drawing so the shape is drawn with its
                // paragraph as the current one.
                this.currParagraph = GetOwnerParagraph(OverLappedShapeWidgets[key]);
                this.Draw(OverLappedShapeWidgets[key], isHaveToInitLayoutInfo);

                DocIO.DLS.Entity entity = this.GetBaseEntity(OverLappedShapeWidgets[key].Widget as Entity);

                //Init the overlapped widgets layout information
                if (isHaveToInitLayoutInfo)
                    OverLappedShapeWidgets[key].InitLayoutInfoAll();
            }

            // Clearing the collection and resetting the counter lets the next batch start from key
            // 1.
            OverLappedShapeWidgets.Clear();
            m_orderIndex = 1;
        }

        /// <summary>
        /// Drawing the Paragraph with its child collection.
        /// </summary>
        /// <param name="paragraph">Paragraph to be drawn.</param>
        /// <param name="ltWidget">Current position of the paragraph.</param>
        internal void DrawParagraph(WParagraph paragraph, LayoutedWidget ltWidget)
        {
            paragraph.GetStyle();
            WListFormat listFormat = paragraph.GetListFormat();
            // The current paragraph, an empty text range and the widget bounds are stored before
            // any early return, so even a section end mark updates them.
            this.currParagraph = paragraph;
            this.currTextRange = null;
            this.CurrParagraphBounds = ltWidget.Bounds;

            // Paragraphs that are only section end marks draw nothing.
            if ((paragraph.m_layoutInfo as ParagraphLayoutInfo).IsSectionEndMark)
            {
                return;
            }
            // A hidden paragraph mark changes how far the background and borders reach.
            bool isHidden = false;
            //Check if paragraph mark is hidden
            if (paragraph.BreakCharacterFormat.Hidden)
                isHidden = true;

            WParagraphFormat paraFormat = paragraph.ParagraphFormat;

            if (paraFormat.TextureStyle != TextureStyle.TextureNone || !paraFormat.BackColor.IsEmpty)
            {
                //Skip the back color if the lines intersect with floating items
                if (!IsLinesIntersectWithFloatingItems(ltWidget, true))
                {
                    RectangleF r = GetBoundsToDrawParagraphBackGroundColor(paragraph, ltWidget, isHidden, false);

                    //Bug 37820: BackColor applied to paragraph text isn't visible if it is last of the cell.
                    ////if the paragraph is last of the cell and cell has AtLeast height then back color
                    ////should exclude the after spacing of the paragraph.
                    IEntity ent = paragraph.NextSibling;
                    // In a cell whose row is not exact height, the after spacing is cut from the
                    // background unless the next sibling is a paragraph with no back color and
                    // this widget is the last item on the page; e.g. height 30 with after spacing
                    // 6 becomes 24.
                    if (paragraph.IsInCell && !((paragraph.GetOwnerEntity() as WTableCell).OwnerRow.LayoutInfo as RowLayoutInfo).IsExactlyRowHeight)
                    {
                        if (ent == null || !(ent is WParagraph) || !(ent as WParagraph).ParagraphFormat.BackColor.IsEmpty || !ltWidget.IsLastItemInPage)
                        {
                            r.Height -= paraFormat.AfterSpacing;
                        }
                    }

                    // A texture wins over a plain back color; the back color then serves as the
                    // texture's background.
                    if (paraFormat.TextureStyle != TextureStyle.TextureNone)
                        DrawTextureStyle(paraFormat.TextureStyle, paraFormat.ForeColor, paragraph.ParagraphFormat.BackColor, r);
                    else if (!paraFormat.BackColor.IsEmpty)
                        PDFGraphics.DrawRectangle(new PdfSolidBrush(paraFormat.BackColor), r);
                }
            }

            //For drawing the splitted widget, need to consider the owner widget child collection
            if (ltWidget.TextTag != "Splitted" && ltWidget.ChildWidgets.Count > 0)
            {
                LayoutedWidget lastLine = ltWidget.ChildWidgets[ltWidget.ChildWidgets.Count - 1];
                // The last line of a justified paragraph must not be stretched, so when its first
                // run is justified every run on it is flagged as last line and its added word
                // spacing is removed.
                if (lastLine.ChildWidgets.Count > 0 && lastLine.ChildWidgets[0].HorizontalAlign == HAlignment.Justify)
                {
                    for (int j = 0; j < lastLine.ChildWidgets.Count; j++)
                        lastLine.ChildWidgets[j].IsLastLine = true;
                    // The first run loses Spaces × WordSpace; e.g. width 100 with 3 spaces of 2
                    // points each becomes 94.
                    lastLine.ChildWidgets[0].Bounds = new RectangleF(lastLine.ChildWidgets[0].Bounds.X, lastLine.ChildWidgets[0].Bounds.Y, lastLine.ChildWidgets[0].Bounds.Width - (Convert.ToSingle((float)lastLine.ChildWidgets[0].Spaces * lastLine.ChildWidgets[0].WordSpace)), lastLine.ChildWidgets[0].Bounds.Height);
                    for (int i = 1; i < lastLine.ChildWidgets.Count; i++)
                    {
                        LayoutedWidget prevWidget = lastLine.ChildWidgets[i - 1];
                        LayoutedWidget curWidget = lastLine.ChildWidgets[i];
                        // Later runs lose the extra spacing only when SubWidth is non-zero;
                        // pictures and shapes keep their width and position.
                        float width = curWidget.Bounds.Width - (curWidget.SubWidth != 0 ? Convert.ToSingle((float)curWidget.Spaces * curWidget.WordSpace) : 0);
                        if (!(curWidget.Widget is WPicture) && !(curWidget.Widget is Shape))
                        {
                            width = curWidget.Bounds.Width - (curWidget.SubWidth != 0 ? Convert.ToSingle((float)curWidget.Spaces * curWidget.WordSpace) : 0);

                            // Runs after a right or center tab keep their X, since the tab placed
                            // them; others are moved to start where the previous run ends, closing
                            // the removed space.
                            if (curWidget.PrevTabJustification != Layouting.TabJustification.Right
                                && curWidget.PrevTabJustification != Layouting.TabJustification.Center)
                            {
                                curWidget.Bounds = new RectangleF(prevWidget.Bounds.X + prevWidget.Bounds.Width, curWidget.Bounds.Y, width, curWidget.Bounds.Height);
                            }
                        }
                    }
                }
                DrawBarTabStop(paragraph, ltWidget);
            }
            if (!IsEmptyParagraph(paragraph))
            {
                for (int i = 0; i < ltWidget.ChildWidgets.Count; i++)
                {
                    LayoutedWidget layouted = ltWidget.ChildWidgets[i];
                }
            }
            if (!paraFormat.Borders.NoBorder && listFormat != null && listFormat.ListType == ListType.NoList)
            {
                DrawParagraphBorders(paragraph, paraFormat, ltWidget, isHidden);
            }
            else
            {
                DrawParagraphBorders(paragraph, paraFormat, ltWidget, isHidden);
            }
            // The list label is not drawn when the first line begins with a break other than a
            // line break outside a table cell.
            if (!IsParagraphContainingListHasBreak(ltWidget))
                DrawList(paragraph, ltWidget, listFormat);
        }

        /// <summary>
        /// Drawing the TextBox with its child collection.
        /// </summary>
        /// <param name="textBox">TextBox to be drawn.</param>
        /// <param name="ltWidget">Current position of the text box.</param>
        internal void DrawTextBox(Syncfusion.DocIO.DLS.WTextBox textBox, LayoutedWidget ltWidget)
        {
            System.Drawing.Color shapeFillcolor = new System.Drawing.Color();
            WTextBoxFormat textBoxFormat = textBox.TextBoxFormat;

            shapeFillcolor = textBoxFormat.FillColor;
            Borders borders = new Borders();
            // With no background, the fill color is kept only for text boxes in front of text;
            // others get a transparent fill.
            if (textBoxFormat.FillEfects.Type == BackgroundType.NoBackground)
            {
                if (textBoxFormat.TextWrappingStyle == TextWrappingStyle.InFrontOfText)
                {
                    shapeFillcolor = textBoxFormat.FillColor;
                }
                else
                {
                    shapeFillcolor = Color.Transparent;
                }
            }

            // A gradient is drawn as a 30 percent texture with the theme text color over the
            // gradient's second color.
            if (textBoxFormat.FillEfects.Type == BackgroundType.Gradient)
            {
                shapeFillcolor = textBoxFormat.FillEfects.Gradient.Color2;
                DrawTextureStyle(TextureStyle.Texture30Percent, textBoxFormat.TextThemeColor, shapeFillcolor, ltWidget.Bounds);
            }
            else
                PDFGraphics.DrawRectangle(new PdfSolidBrush(new PdfColor(shapeFillcolor)), ltWidget.Bounds);
            // A background picture is stretched over the fill to the full widget bounds.
            if (IsTexBoxHaveBackgroundPicture(textBox))
            {
                PdfImage img = PdfImage.FromImage(textBoxFormat.FillEfects.Picture);
                PDFGraphics.DrawImage(img, ltWidget.Bounds);
            }

            borders.Color = textBoxFormat.LineColor;
            borders.BorderType = textBox.GetBordersStyle(textBoxFormat.LineStyle);
            if (!textBoxFormat.NoLine)
            {

                float width = textBoxFormat.LineWidth;
                // The stored line width is divided among the strokes of a compound line: a 3 point
                // double line gives 1, a 5 point triple line gives 1.
                if (textBoxFormat.LineStyle == TextBoxLineStyle.Double)
                {
                    width = width / 3;
                }
                else if (textBoxFormat.LineStyle == TextBoxLineStyle.Triple)
                {
                    width = width / 5;
                }
                borders.LineWidth = width;

                borders.Color = textBoxFormat.LineColor;
                PdfPen pen = GetPen(borders.Left, false);

                PDFGraphics.DrawRectangle(pen, ltWidget.Bounds.X, ltWidget.Bounds.Y, ltWidget.Bounds.Width, ltWidget.Bounds.Height);
            }
        }

        /// <summary>
        /// Method for drawing bar tab stop
        /// </summary>
        private void DrawBarTabStop(WParagraph paragraph, LayoutedWidget ltWidget)
        {
            // Each bar tab becomes a black vertical line at the tab position measured from the
            // widget's left edge, reaching past the bottom by the after spacing; e.g. position 72
            // with X 90 draws at 162.
            TabCollection tabs = paragraph.ParagraphFormat.Tabs;
            for (int i = 0; i < tabs.Count; i++)
            {
                if (tabs[i].Justification == DocIO.DLS.TabJustification.Bar)
                {
                    PointF start = new PointF(tabs[i].Position + ltWidget.Bounds.X, ltWidget.Bounds.Y);
                    PointF end = new PointF(tabs[i].Position + ltWidget.Bounds.X, ltWidget.Bounds.Bottom + paragraph.ParagraphFormat.AfterSpacing);
                    PdfPen pen = new PdfPen(new PdfColor(Color.Black));
                    PDFGraphics.DrawLine(pen, start, end);
                }
            }
        }

        /// <summary>
        /// Method for getting correct bounds of paragraph background color
        /// </summary>
        private RectangleF GetBoundsToDrawParagraphBackGroundColor(WParagraph paragraph, LayoutedWidget ltWidget, bool isParagraphMarkIsHidden, bool isLineDrawing)
        {
            RectangleF bounds = ltWidget.Bounds;
            bool isFirstLine = false;
            bool isLastLine = false;

            // When a single line is passed, the method records whether it is the paragraph's first
            // and/or last line and then works on the owning paragraph widget; middle lines get
            // neither flag, so first-line and last-line adjustments skip them.
            if (isLineDrawing == true && ltWidget.Owner.ChildWidgets.Count > 0)
            {
                LayoutedWidget owner = ltWidget.Owner;

                if (owner.ChildWidgets.Count == 1)
                {
                    isFirstLine = true;
                    isLastLine = true;
                }
                else if (owner.ChildWidgets[0] == ltWidget)
                {
                    isFirstLine = true;
                }
                else if (owner.ChildWidgets[owner.ChildWidgets.Count - 1] == ltWidget)
                {
                    isLastLine = true;
                }
                ltWidget = owner;
            }
            // With a hidden paragraph mark the background runs on into the next paragraph; when
            // drawing per line, only the last line is extended.
            if (ltWidget.Owner != null)
            {
                if (isParagraphMarkIsHidden)
                {
                    if (isLineDrawing ? isLastLine : true)
                    {
                        AddNextParagraphBounds(ltWidget, ref bounds);
                    }
                }
            }
            ParagraphLayoutInfo paraLayoutInfo = paragraph.m_layoutInfo as ParagraphLayoutInfo;

            //In Word, rendering of background color wont be padded till top margin
            if (ltWidget.ChildWidgets.Count > 0)
            {
                // Rounding to two decimals ignores tiny float differences; a real gap means space
                // above the first line, which the background must not cover.
                if (Math.Round(ltWidget.Bounds.Y, 2) != Math.Round(ltWidget.ChildWidgets[0].Bounds.Y, 2))
                {
                    if (isLineDrawing ? isFirstLine : true)
                    {
                        //For first line of the paragraph need to render back color till top border space if border exists
                        bounds.Y = ltWidget.ChildWidgets[0].Bounds.Y - (paraLayoutInfo.SkipTopBorder ? (paraLayoutInfo.SkipHorizonatalBorder ? 0 : paragraph.ParagraphFormat.Borders.Horizontal.Space) : paragraph.ParagraphFormat.Borders.Top.Space);
                        bounds.Height = (ltWidget.Bounds.Bottom) - bounds.Y;
                    }
                }
            }

            WParagraph nextParagraph = paragraph.NextSibling as WParagraph;
            bool isSamePara = false;
            if (nextParagraph != null && !paragraph.ParagraphFormat.Borders.NoBorder)
            {
                // When the next paragraph has the same borders and this widget is not last on the
                // page, the bottom margin is included so the two backgrounds join; isSamePara
                // stops the margin being added again below.
                if (paragraph.IsAdjacentParagraphHaveSameBorders(nextParagraph, paraLayoutInfo.Margins.Left + (paraLayoutInfo.FirstLineIndent > 0 ? 0 : paraLayoutInfo.FirstLineIndent)) && !ltWidget.IsLastItemInPage)
                {
                    if (isLineDrawing ? isLastLine : true)
                    {
                        bounds.Height += paraLayoutInfo.Margins.Bottom;
                        isSamePara = true;
                    }
                }
            }
            Entity ownerEntity = paragraph.Owner;
            WSection section = null;
            if (ownerEntity is WSection == false)
            {
                // Walks up to the nearest section, cell, text box or footnote. If none is found,
                // ownerEntity ends as null and the bounds are returned unchanged.
                while (ownerEntity != null)
                {
                    if (ownerEntity is WSection || ownerEntity is WTableCell || ownerEntity is WTextBox || ownerEntity is WFootnote)
                        break;
                    ownerEntity = ownerEntity.Owner;
                }
            }
            // Only a negative (hanging) first-line indent moves the left edge; e.g. left margin 36
            // with indent -18 starts the background at 18.
            float firstlineIndent = paraLayoutInfo.FirstLineIndent;

            if (firstlineIndent > 0)
                firstlineIndent = 0;
            //In word, rendering of background color wont be padded till bottom margin
            IEntity prevSibling = paragraph.PreviousSibling;
            WParagraph prevParagraph = prevSibling is WParagraph ? prevSibling as WParagraph : null;
            if (prevParagraph != null && !prevParagraph.ParagraphFormat.Borders.NoBorder && !prevParagraph.SectionEndMark)
            {
                if (isLineDrawing ? isFirstLine : true)
                {
                    float spaceBasedonBorder = 0;
                    // When this paragraph has no top border and the previous one has a bottom
                    // border, the background starts below half that border's width; e.g. 1.5
                    // points moves it down 0.75.
                    if (paragraph.ParagraphFormat.Borders.Top.BorderType == BorderStyle.None && prevParagraph.ParagraphFormat.Borders.Bottom.BorderType != BorderStyle.None)
                    {
                        spaceBasedonBorder += (prevParagraph.ParagraphFormat.Borders.Bottom.LineWidth / 2);
                    }
                    bounds.Y += spaceBasedonBorder;
                    bounds.Height -= spaceBasedonBorder;
                }
            }
            ILayoutSpacingsInfo slLayoutInfo = ltWidget.Widget.LayoutInfo as ILayoutSpacingsInfo;


            float boundsX = firstlineIndent;
            float rightIndent = 0;
            //Owner paragraph indentation    
            if (slLayoutInfo != null)
            {
                // Left margin and padding shift the left edge, and right margin and padding narrow
                // the width.
                boundsX += slLayoutInfo.Margins.Left + slLayoutInfo.Paddings.Left;
                rightIndent = slLayoutInfo.Margins.Right + slLayoutInfo.Paddings.Right;

            }

            float boundsHeight = bounds.Height;

            IEntity nextSibling = paragraph.NextSibling;

            if (nextSibling != null && nextSibling is WParagraph)
            {
                // Bottom margin is added when the next paragraph has its own back color, closing
                // the gap between the two colored areas, unless the shared-border case already
                // added it.
                if (!(nextSibling as WParagraph).ParagraphFormat.BackColor.IsEmpty && !ltWidget.IsLastItemInPage && !isSamePara)
                {
                    if (isLineDrawing ? isLastLine : true)
                    {
                        boundsHeight += (slLayoutInfo != null ? slLayoutInfo.Margins.Bottom : 0);
                    }

                }
            }
            if (ownerEntity is WSection)
            {
                section = ownerEntity as WSection;
                float clientWidth = section.PageSetup.ClientWidth;
                float xpos = section.PageSetup.Margins.Left;
                // In multi-column sections the width is the column's width and X is the left
                // margin plus each earlier column's width and spacing; e.g. margin 72 and one
                // earlier column of 200 with spacing 20 give 292.
                if (section.Columns.Count > 1)
                {
                    int colIndx = GetColumnIndex(section, ltWidget.Owner.Bounds);
                    if (colIndx > -1 && colIndx < section.Columns.Count)
                    {
                        clientWidth = section.Columns[colIndx].Width;
                        while (colIndx > 0)
                        {
                            xpos += section.Columns[colIndx - 1].Width + section.Columns[colIndx - 1].Space;
                            colIndx--;
                        }
                    }
                }
                // Framed paragraphs use the frame's set size, or the inner items' size when a
                // dimension is zero, plus after spacing for the height.
                if (paragraph.ParagraphFormat.IsInFrame())
                {
                    RectangleF FramesetBounds = GetInnerItemsRenderingBounds(ltWidget.ChildWidgets[0]);
                    float frameSetWidth = paragraph.ParagraphFormat.FrameWidth != 0 ? paragraph.ParagraphFormat.FrameWidth : FramesetBounds.Width;
                    float frameSetHeight = paragraph.ParagraphFormat.FrameHeight != 0 ? paragraph.ParagraphFormat.FrameHeight : FramesetBounds.Height + paragraph.ParagraphFormat.AfterSpacing;
                    float frameSetXPosition = FramesetBounds.X;
                    float frameSetYPosition = FramesetBounds.Y;
                    return new RectangleF(frameSetXPosition, frameSetYPosition, frameSetWidth, frameSetHeight);

                }
                else
                    return new RectangleF(xpos + boundsX, bounds.Y, clientWidth - boundsX - rightIndent, boundsHeight);
            }
            else if (ownerEntity is WTableCell && paragraph.IsInCell)
            {
                WTableCell cell = ownerEntity as WTableCell;
                CellLayoutInfo cellInfo = cell.m_layoutInfo as CellLayoutInfo;
                LayoutedWidget ownerCellWidget = GetOwnerCellLayoutedWidget(ltWidget);
                if (ownerCellWidget != null)
                {
                    //In table, back color rendering wont be padding till left and right borders
                    float boundsRendering = bounds.X;
                    // Within a cell the background starts no further left than the cell widget
                    // owner's X plus the cell's left padding.
                    if (boundsRendering <= ownerCellWidget.Owner.Bounds.X)
                        boundsRendering = ownerCellWidget.Owner.Bounds.X + cellInfo.Paddings.Left;
                    float boundsWidth = 0;
                    // The right edge stops at the owner's right edge, keeps its own right edge
                    // between the cell and the owner, and is extended to the cell's right edge
                    // when shorter.
                    if (bounds.Right > ownerCellWidget.Owner.Bounds.Right)
                        boundsWidth = ownerCellWidget.Owner.Bounds.Right - boundsRendering;
                    else if (bounds.Right > ownerCellWidget.Bounds.Right)
                        boundsWidth = bounds.Right - boundsRendering;
                    else
                        boundsWidth = ownerCellWidget.Bounds.Right - boundsRendering;
                    float boundsY = bounds.Y;
                    // Top and bottom are clamped to the cell widget's vertical bounds.
                    if (boundsY < ownerCellWidget.Bounds.Top)
                        boundsY = ownerCellWidget.Bounds.Top;
                    float boundsheight = bounds.Bottom - boundsY;
                    if (bounds.Bottom > ownerCellWidget.Bounds.Bottom)
                        boundsheight = ownerCellWidget.Bounds.Bottom - boundsY;


                    return new RectangleF(boundsRendering, boundsY, boundsWidth, boundsheight);
                }
                // Without a layouted cell widget the bounds are returned unchanged.
                return bounds;
            }
            return bounds;
        }

        /// <summary>
        /// Method for checking whether the current paragraph contains list item in the collection
        /// </summary>
        internal bool IsParagraphContainingListHasBreak(LayoutedWidget ltWidget)
        {
            if (ltWidget != null)
            {
                if (ltWidget.ChildWidgets.Count > 0)
                {
                    // Only the first line is scanned; bookmarks are skipped and the first other
                    // item decides the result.
                    for (int i = 0; i < ltWidget.ChildWidgets[0].ChildWidgets.Count; i++)
                    {
                        if (!(ltWidget.ChildWidgets[0].ChildWidgets[i].Widget is BookmarkStart) && !(ltWidget.ChildWidgets[0].ChildWidgets[i].Widget is BookmarkEnd))
                        {
                            // A non-break item, a line break or a paragraph in a table cell gives
                            // false; any other break gives true. An empty or null widget also
                            // gives false.
                            if (!(ltWidget.ChildWidgets[0].ChildWidgets[i].Widget is Break) || (ltWidget.ChildWidgets[0].ChildWidgets[i].Widget as Break).BreakType == BreakType.LineBreak || GetOwnerParagraph(ltWidget).IsInCell)
                                break;
                            else
                                return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Method for getting base owner entity
        /// </summary>
        private DocIO.DLS.Entity GetBaseEntity(DocIO.DLS.Entity entity)
        {
            DocIO.DLS.Entity ownerEntity = entity;
            // The starting entity itself is never tested; the walk returns the first owner that is
            // a section, header/footer, text box or shape, or the topmost owner when none is
            // found.
            while (ownerEntity.Owner != null)
            {
                ownerEntity = ownerEntity.Owner;
                if (ownerEntity is WSection || ownerEntity is HeaderFooter || ownerEntity is WTextBox || ownerEntity is Shape)
                    return ownerEntity;
            }
            return ownerEntity;
        }

    }
}
