/*
 * Renders one laid-out page into PDF. Draw(Page) first paints the background picture or color and
 * possibly the watermark, then walks the page widgets in order. Around each widget it draws
 * behind-text items, footnotes and endnotes, the widget itself and overlapped shapes, and it can
 * defer the watermark until after the second widget. Draw(IWidget, LayoutedWidget) routes each
 * widget to a type-specific overload by entity or split-widget type, falling back to DrawImpl.
 * Page borders depend on the apply type and on whether adjacent pages share a section owner.
 * Bookmarks are recorded against the current PageNumber.
 */
using System;
using System.Linq;
using System.Drawing;
using Syncfusion.Layouting;
using System.Drawing.Imaging;
using System.Drawing.Drawing2D;
using Syncfusion.Pdf.Graphics;
using Syncfusion.Pdf;
using Syncfusion.Pdf.Parsing;
using Syncfusion.Pdf.Primitives;
using Syncfusion.Pdf.Fonts;
using Syncfusion.Pdf.Interactive;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using System.Diagnostics.CodeAnalysis;
using Syncfusion.Compression.Zlib;
using Syncfusion.Pdf.Security;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region Methods

        /// <summary>
        /// Fills a rectangle anchored at the page origin with a brush built from the color;
        /// Draw(Page) passes the page size truncated to whole points, so the fill covers the full
        /// page.
        /// </summary>
        internal void DrawBackgroundColor(Color bgColor, int width, int height)
        {
            PDFGraphics.DrawRectangle(
                (PdfBrush)GetPDFBrush(bgColor),
                new Rectangle(0, 0, width, height));
        }

        /// <summary>
        /// The image is stretched to the page width and height, whatever its own aspect ratio, and
        /// is drawn from the top-left corner.
        /// </summary>
        internal void DrawBackgroundImage(Image image, WPageSetup pageSetup)
        {
            PdfImage pdfImage = Syncfusion.Pdf.Graphics.PdfImage.FromImage(image);
            PDFGraphics.DrawImage(pdfImage, 0, 0, pageSetup.PageSize.Width, pageSetup.PageSize.Height);
        }

        internal void DrawWatermark(Watermark watermark,
            WPageSetup pageSetup, RectangleF bounds)
        {
            // Watermark types other than picture and text match no case and draw nothing; each
            // cast relies on Type agreeing with the concrete watermark class.
            switch (watermark.Type)
            {
                case WatermarkType.PictureWatermark:
                    DrawImageWatermark(watermark as PictureWatermark, bounds, pageSetup);
                    return;
                case WatermarkType.TextWatermark:
                    DrawTextWatermark(watermark as TextWatermark, bounds);
                    return;
            }
        }
        internal void Draw(Syncfusion.DocIO.DLS.Rendering.Page page)
        {
            // Stores the left margin in a field before any widget of this page is drawn.
            m_pageMarginLeft = page.Setup.Margins.Left;
            // Page width and height are truncated to integers before they become the PDF graphics
            // page bounds.
            PDFGraphics.DocIOPageBounds = new RectangleF(0, 0, (int)page.Setup.PageSize.Width, (int)page.Setup.PageSize.Height);
            bool isDraw = false;
            // Backgrounds and the early watermark are painted only on pages with layouted widgets,
            // and before any widget, so that page content lands on top of them.
            if (page.PageWidgets.Count != 0)
            {
                // A picture background needs both the document background type and a loaded page
                // image; with no image the page stays unpainted.
                if (page.DocSection.Document.Background.Type == Syncfusion.DocIO.DLS.BackgroundType.Picture&& page.BackgroundImage != null)
                {
                    DrawBackgroundImage(page.BackgroundImage, page.Setup);
                }

                if (page.DocSection.Document.Background.Type ==BackgroundType.Color)
                {
                    DrawBackgroundColor(page.BackgroundColor, (int)page.Setup.PageSize.Width, (int)page.Setup.PageSize.Height);
                }
                // PageWidgets[0] is cast to HeaderFooter, and its WriteWatermark flag gates the
                // watermark; empty text or picture watermarks are skipped entirely.
                if (((page.PageWidgets[0].Widget as HeaderFooter).WriteWatermark) && !IsEmptyWaterMark(page.DocSection.Document.Watermark))
                {
                    // An OrderIndex of int.MaxValue bypasses the z-order scan, so isDraw stays
                    // false and the watermark is drawn immediately beneath all content.
                    if (page.DocSection.Document.Watermark != null && page.DocSection.Document.Watermark.OrderIndex != int.MaxValue)
                       isDraw = IsWaterMarkNeedToBeDraw(page);
                    if (!isDraw)
                    {
                        // The watermark area starts at the top-left of PageWidgets[2], spans the
                        // client width and runs down to the top of PageWidgets[1]; for example, Y
                        // values of 72 and 770 give a height of 698.
                        DrawWatermark(page.DocSection.Document.Watermark, page.Setup,
                        new RectangleF(page.PageWidgets[2].Bounds.X, page.PageWidgets[2].Bounds.Y, page.Setup.ClientWidth, page.PageWidgets[1].Bounds.Y - page.PageWidgets[2].Bounds.Y));
                    }
                }
           }
            // Ensures the header/footer behind-text batch is drawn only once, on the first loop
            // pass.
            bool needTOBeDrawn = true;
            for (int collIndex = 0; collIndex < page.PageWidgets.Count; collIndex++)
            {
                LayoutedWidget widget = page.PageWidgets[collIndex];
                // Header and footer widgets count as behind-text only when they are a first-page
                // header or footer. Every other widget is always treated as behind-text.
                bool isBehindText = widget.Widget is HeaderFooter ? (widget.Widget as HeaderFooter).Type == HeaderFooterType.FirstPageHeader || (widget.Widget as HeaderFooter).Type== HeaderFooterType.FirstPageFooter : true;
                // When the header or footer holds behind-text widgets, their combined count is
                // drawn once with the first widget. Otherwise every non-header/footer widget
                // triggers a draw of the whole BehindWidgets list.
                if ((page.NumberOfBehindWidgetsInHeader > 0 || page.NumberOfBehindWidgetsInFooter > 0) && needTOBeDrawn)
                {
                    needTOBeDrawn = false;
                    int numOfBehindWidgets = page.NumberOfBehindWidgetsInHeader + page.NumberOfBehindWidgetsInFooter;                    
                    DrawBehindWidgets(page.BehindWidgets, widget.Widget, numOfBehindWidgets, isBehindText);
                }
                else if (!(widget.Widget is HeaderFooter) && page.BehindWidgets.Count > 0)
                {
                    DrawBehindWidgets(page.BehindWidgets, widget.Widget, (page.BehindWidgets.Count), isBehindText);
                }

                // Footnotes and endnotes are drawn before each non-header/footer widget, so they
                // come before that widget's own content.
                if (!(widget.Widget is HeaderFooter))
                {
                    for (int fIndex = 0; fIndex < page.FootnoteWidgets.Count; fIndex++)
                    {
                        Draw(page.FootnoteWidgets[fIndex], isBehindText);
                    }
                    for (int cIndex = 0; cIndex < page.EndnoteWidgets.Count; cIndex++)
                    {
                        Draw(page.EndnoteWidgets[cIndex], isBehindText);
                    }
                }

                // Each widget is drawn with the same behind-text flag that was used for its behind
                // widgets, and DrawOverLappedShapeWidgets follows every widget.
                Draw(widget, isBehindText);
               
                DrawOverLappedShapeWidgets(isBehindText);
                // When the scan found a header shape below the watermark's z-order, the watermark
                // is drawn here, after widgets 0 and 1. It then sits above them and below every
                // later widget.
                if (collIndex == 1)
                {
                      if (isDraw)
                       {                      
                            DrawWatermark(page.DocSection.Document.Watermark, page.Setup,
                            new RectangleF(page.PageWidgets[2].Bounds.X, page.PageWidgets[2].Bounds.Y, page.Setup.ClientWidth, page.PageWidgets[1].Bounds.Y - page.PageWidgets[2].Bounds.Y));
                       }
                }
            }
            
        }

        /// <summary>
        /// Method to determine whether the watermark is empty or not.
        /// </summary>
        private bool IsEmptyWaterMark(Watermark waterMark)
        {
            // A text watermark is empty when nothing is left after trimming; a picture watermark
            // is empty when it has no Picture. Any other watermark counts as non-empty.
            if (waterMark is TextWatermark)
            {
                string text = (waterMark as TextWatermark).Text;
                // Only ControlChar.SpaceChar is trimmed, so text made of tabs or other whitespace
                // still counts as content.
                if (text.Trim(new char[] { ControlChar.SpaceChar }) == string.Empty)
                {
                    return true;
                }
            }
            if (waterMark is PictureWatermark && (waterMark as PictureWatermark).Picture == null)
            {
                return true;
            }
            return false;
        }
        /// <summary>
        /// Method to determine whether wathermark needs to be drawn or not.
        /// </summary>
        private bool IsWaterMarkNeedToBeDraw(Syncfusion.DocIO.DLS.Rendering.Page page)
        {
            // Scans only the top-level paragraphs and tables of the HeaderFooter at PageWidgets[0]
            // and returns at the first match. If nothing matches, the result is false.
            bool needToBeDraw = false;
            for (int c = 0; c < (page.PageWidgets[0].Widget as HeaderFooter).ChildEntities.Count; c++)
            {
                if ((page.PageWidgets[0].Widget as HeaderFooter).ChildEntities[c] is WParagraph)
                {
                    WParagraph para = (page.PageWidgets[0].Widget as HeaderFooter).ChildEntities[c] as WParagraph;
                    needToBeDraw = IsWaterMarkInParagraph(para, page);
                }
                else if ((page.PageWidgets[0].Widget as HeaderFooter).ChildEntities[c] is WTable)
                {
                    WTable table = (page.PageWidgets[0].Widget as HeaderFooter).ChildEntities[c] as WTable;
                    needToBeDraw = IsWaterMarkInTable(table, page);
                }
                if (needToBeDraw)
                    return true;
            }
            return needToBeDraw;
        }
        /// <summary>
        /// Method to determine whether watermark in paragraph needing to be drawn or not
        /// </summary>
        private bool IsWaterMarkInParagraph(WParagraph paragraph, Syncfusion.DocIO.DLS.Rendering.Page page)
        {
            bool needToBeDraw =false ;
            // Only floating (non-inline) pictures and shapes take part. Pictures are compared by
            // OrderIndex and shapes by ZOrderPosition; the first positive result ends the scan.
            for (int i = 0; i < paragraph.ChildEntities.Count; i++)
            {
                if (paragraph.ChildEntities[i] is WPicture)
                {
                    if ((paragraph.ChildEntities[i] as WPicture).TextWrappingStyle != Syncfusion.DocIO.DLS.TextWrappingStyle.Inline)
                    {
                        WPicture shape = paragraph.ChildEntities[i] as WPicture;
                        needToBeDraw = IsWaterMarkOrderHasChanged(shape.OrderIndex, shape.IsBelowText, page);
                    }
                }
                else if (paragraph.ChildEntities[i] is Shape)
                {
                    if ((paragraph.ChildEntities[i] as Shape).WrapFormat.TextWrappingStyle != Syncfusion.DocIO.DLS.TextWrappingStyle.Inline)
                    {
                        Shape shape = paragraph.ChildEntities[i] as Shape;
                        needToBeDraw = IsWaterMarkOrderHasChanged(shape.ZOrderPosition, shape.IsBelowText, page);
                    }
                }
                if(needToBeDraw)
                    return true;
            }
            return needToBeDraw;
        }
        /// <summary>
        /// Method to determine whether watermark in a table needing to be drawn or not
        /// </summary>
        private bool IsWaterMarkInTable(WTable table, Syncfusion.DocIO.DLS.Rendering.Page page)
        {
            bool needToBeDraw=false;
            // Visits every cell of every row and recurses into nested tables, so floating items at
            // any nesting depth are checked. It returns true as soon as one paragraph or table
            // reports a match.
            for (int row = 0; row < table.Rows.Count; row++)
            {
                for (int cell = 0; cell < table.Rows[row].Cells.Count; cell++)
                {
                    WTableCell tableCell = table.Rows[row].Cells[cell];
                    for (int c = 0; c < tableCell.ChildEntities.Count; c++)
                    {
                        if (tableCell.ChildEntities[c] is WParagraph)
                        {
                            needToBeDraw = IsWaterMarkInParagraph(tableCell.ChildEntities[c] as WParagraph, page);                            
                        }
                        else if (tableCell.ChildEntities[c] is WTable)
                        {
                            needToBeDraw = IsWaterMarkInTable(tableCell.ChildEntities[c] as WTable, page);
                        }
                        if (needToBeDraw)
                            return true;
                    }
                }
            }
            return needToBeDraw;
        }
        /// <summary>
        /// Method to determine whether watermark Z-order has been changed or not
        /// </summary>
        private bool IsWaterMarkOrderHasChanged(int OrderIndex, bool IsBelowText, Syncfusion.DocIO.DLS.Rendering.Page page)
        {
            // The compatibility mode is compared by its enum name. In Word2013 mode only a lower
            // z-order counts. In other modes a below-text flag also counts: for a watermark at 10,
            // an item at 20 with IsBelowText true returns true only outside Word2013.
            if (page.DocSection.Document.Settings.CompatibilityMode.ToString() == "Word2013")
            {
                if (OrderIndex < page.DocSection.Document.Watermark.OrderIndex)
                {
                    return true;
                }
            }
            else
            {
                if (OrderIndex < page.DocSection.Document.Watermark.OrderIndex || IsBelowText)
                {
                    return true;
                }
            }
            return false;
        }

        internal void Draw(SplitWidgetContainer widget, LayoutedWidget layoutedWidget)
        {
            // Adjusts the last line of a split paragraph before drawing it. The first child must
            // itself be split, and its last child is taken as the line to rework.
            if (layoutedWidget.ChildWidgets.Count > 0)
            {
                LayoutedWidget lineWidget = layoutedWidget.ChildWidgets[0];

                if (lineWidget.Widget is SplitWidgetContainer && lineWidget.ChildWidgets.Count > 0)
                {
                    LayoutedWidget paraItem = lineWidget.ChildWidgets[lineWidget.ChildWidgets.Count - 1];
                    int count = paraItem.ChildWidgets.Count;
                    if (count > 0)
                    {
                        // Only non-justified lines that end in text are changed. Each item is
                        // marked as a last line, and the trailing word spacing is removed from the
                        // widths.
                        if (paraItem.ChildWidgets[0].HorizontalAlign != HAlignment.Justify)
                        {
                            if (paraItem.ChildWidgets[count - 1].Widget is SplitStringWidget || paraItem.ChildWidgets[count - 1].Widget is WTextRange)
                            {
                                for (int i = 0; i < paraItem.ChildWidgets.Count; i++)
                                {
                                    paraItem.ChildWidgets[i].IsLastLine = true;
                                }
                                // The first item loses Spaces * WordSpace from its width; for
                                // example, width 50 with 2 spaces and WordSpace 3 becomes 44.
                                paraItem.ChildWidgets[0].Bounds = new RectangleF(paraItem.ChildWidgets[0].Bounds.X,
                                                                     paraItem.ChildWidgets[0].Bounds.Y,
                                                                     paraItem.ChildWidgets[0].Bounds.Width - Convert.ToSingle(paraItem.ChildWidgets[0].Spaces * paraItem.ChildWidgets[0].WordSpace),
                                                                     paraItem.ChildWidgets[0].Bounds.Height);
                                for (int i = 1; i < paraItem.ChildWidgets.Count; i++)
                                {
                                    LayoutedWidget prevPara = paraItem.ChildWidgets[i - 1];
                                    LayoutedWidget nextPara = paraItem.ChildWidgets[i];
                                    // Neighbouring items are re-chained only when both are
                                    // text-like or inline. A floating text box, picture, chart or
                                    // shape keeps its own position and does not affect its
                                    // neighbour.
                                    if ((!(prevPara.Widget is WTextBox) &&
                                                             !(prevPara.Widget is WPicture) &&
                                                             !(prevPara.Widget is WChart) &&
                                                             !(prevPara.Widget is Shape)) ||
                                                             (prevPara.Widget as ParagraphItem).GetTextWrappingStyle() == TextWrappingStyle.Inline)
                                    {
                                        if ((!(nextPara.Widget is WTextBox) &&
                                                              !(nextPara.Widget is WPicture) &&
                                                              !(nextPara.Widget is WChart) &&
                                                               !(nextPara.Widget is Shape)) ||
                                                              (nextPara.Widget as ParagraphItem).GetTextWrappingStyle() == TextWrappingStyle.Inline)
                                        {
                                            RectangleF nextParaBounds = nextPara.Bounds;
                                            // Word spacing is subtracted only when SubWidth is
                                            // non-zero. The item then starts at the previous
                                            // item's right edge: a previous item at X=100 with
                                            // width 44 puts it at X=144.
                                            float subWidth = nextParaBounds.Width -
                                                (nextPara.SubWidth != 0 ? Convert.ToSingle(nextPara.Spaces * nextPara.WordSpace) : 0);
                                            nextPara.Bounds = new RectangleF(prevPara.Bounds.X + prevPara.Bounds.Width, nextPara.Bounds.Y, subWidth, nextPara.Bounds.Height);
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
            }
            // After the line fix-up, the real container is drawn through the IWidget overload,
            // which dispatches by its type.
            Draw(widget.RealWidgetContainer as IWidget, layoutedWidget);
        }
        /// <summary>
        /// Forwards to the virtual DrawImpl, whose base body draws nothing, so container output
        /// depends on an override.
        /// </summary>
        internal void Draw(IWidgetContainer widget, LayoutedWidget ltWidget)
        {
            DrawImpl(widget, ltWidget);
        }
        internal virtual void DrawImpl(IWidgetContainer widget, LayoutedWidget ltWidget)
        {
        }

        internal void Draw(IWidget widget, LayoutedWidget layoutedWidget)
        {
            // Entities are routed by EntityType, and each cast matches the case. Footnotes go to
            // DrawImpl with the footnote, and unlisted entity types go to DrawImpl with only the
            // layouted widget.
            if (widget is Entity)
            {
               switch ((widget as Entity).EntityType)
               {
                   case EntityType.BookmarkStart:
                       Draw(widget as BookmarkStart, layoutedWidget);
                       return;
                   case EntityType.Picture:
                       Draw(widget as WPicture, layoutedWidget);
                       return;
                   case EntityType.AutoShape:
                       Draw(widget as Shape, layoutedWidget);
                       return;
                   case EntityType.TextBox:
                       Draw(widget as WTextBox, layoutedWidget);
                       return;
                   case EntityType.TextRange:
                       Draw(widget as WTextRange, layoutedWidget);
                       return;
                   case EntityType.Chart:
                       Draw(widget as WChart, layoutedWidget);
                       return;
                   case EntityType.TableRow:
                       Draw(widget as WTableRow, layoutedWidget);
                       return;
                   case EntityType.TableCell:
                       Draw(widget as WTableCell, layoutedWidget);
                       return;
                   case EntityType.Table:
                       Draw(widget as WTable, layoutedWidget);
                       return;
                   case EntityType.Symbol:
                       Draw(widget as WSymbol, layoutedWidget);
                       return;
                   case EntityType.Paragraph:
                       Draw(widget as WParagraph, layoutedWidget);
                       return;
                   case EntityType.OleObject:
                       Draw(widget as WOleObject, layoutedWidget);
                       return;
                   case EntityType.Field:
                       Draw(widget as WField, layoutedWidget);
                       return;
                   case EntityType.DropDownFormField:
                       Draw(widget as WDropDownFormField, layoutedWidget);
                       return;
                   case EntityType.CheckBox:
                       Draw(widget as WCheckBox, layoutedWidget);
                       return;
                   case EntityType.AbsoluteTab:
                       Draw(widget as WAbsoluteTab, layoutedWidget);
                       return;
                   case EntityType.StructureDocumentTag:
                       Draw(widget as StructureDocumentTag, layoutedWidget);
                       return;
                   case EntityType.Footnote:
                       DrawImpl(widget as WFootnote, layoutedWidget);
                       return;
                   default:
                       DrawImpl(layoutedWidget);
                       return;
               }
            }
            // Non-entity widgets are checked against the split container, split string, split
            // table and empty-leaf types in that order. Anything else falls through to DrawImpl.
            if (widget is SplitWidgetContainer)
            {
                Draw((widget as SplitWidgetContainer), layoutedWidget);
                return;
            }
            else if (widget is SplitStringWidget)
            {
                Draw((widget as SplitStringWidget), layoutedWidget);
                return;
            }
            else if (widget is SplitTableWidget)
            {            
                Draw((widget as SplitTableWidget), layoutedWidget);
                return;
            }
            else if (widget is LeafEmtyWidget)
            {
                Draw((widget as LeafEmtyWidget), layoutedWidget);
                return;
            }
            DrawImpl(layoutedWidget);
        }
        /// <summary>
        /// Decides per apply type whether this page gets a border, comparing Setup.OwnerBase with
        /// the previous page to find section starts. With pages 0 and 1 in one section and page 2
        /// in another, FirstPage borders pages 0 and 2 and AllExceptFirstPage borders only page 1.
        /// </summary>
        internal void DrawPageBorder(int pageNumber, PageCollection pageCollection)
        {
            bool isDrawPageBorder = false;
            Syncfusion.DocIO.DLS.Rendering.Page page = pageCollection[pageNumber];
            switch (page.Setup.PageBordersApplyType)
            {
                case Syncfusion.DocIO.PageBordersApplyType.AllExceptFirstPage:
                    {
                        if (pageNumber > 0 && page.Setup.OwnerBase == pageCollection[pageNumber - 1].Setup.OwnerBase)
                        {
                            isDrawPageBorder = true;
                        }
                        break;
                    }
                case Syncfusion.DocIO.PageBordersApplyType.AllPages:
                    {
                        isDrawPageBorder = true;
                        break;
                    }
                case Syncfusion.DocIO.PageBordersApplyType.FirstPage:
                    {
                        if (pageNumber == 0 || (pageNumber > 0 && page.Setup.OwnerBase != pageCollection[pageNumber - 1].Setup.OwnerBase))
                        {
                            isDrawPageBorder = true;
                        }
                        break;
                    }
            }
            if (isDrawPageBorder)
            {
                // Pages without widgets get no border. Otherwise the first three page widgets
                // supply the bounds passed on.
                if (page.PageWidgets.Count == 0)
                    return;
                DrawPageBorder(page.Setup, page.PageWidgets[0].Bounds, page.PageWidgets[1].Bounds,
                    page.PageWidgets[2].Bounds);
            }
        }
        internal void Draw(BookmarkStart bookmarkStart, LayoutedWidget ltWidget)
        {
            // Bookmarks whose names start with an underscore are skipped. All others are recorded
            // with the current PageNumber and the widget's layout bounds.
            if (!bookmarkStart.Name.StartsWith("_"))
            {
                Bookmarks.Add(new BookmarkPosition(bookmarkStart.Name, PageNumber,
                    ltWidget.Bounds));
            }
        }
        #endregion
    }
}
