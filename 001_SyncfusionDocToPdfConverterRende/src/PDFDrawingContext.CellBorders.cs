/*
 * Draws the borders of one laid-out table cell into the PDF output. DrawCellBorders reads the
 * cell's CellLayoutInfo and the cell's position among its sibling rows and cells, then draws the
 * left, right, top and bottom borders, followed by the two diagonals. Single-line borders go
 * through DrawBorder. Styles that IsMultiLineBorder accepts go through the DrawMultiLine methods
 * to the DrawDoubleLine methods, which stroke two parallel lines using widths from
 * GetBorderLineWidthArray and pens from GetPen. Those double-line methods lengthen or trim strokes
 * wherever a neighbouring border has the same style and rendering width, so that corners join.
 * They draw straight to PDFGraphics, so it must be set before any double border is drawn.
 */
#region System Namespaces
using System;
using System.Collections.Generic;
using System.Drawing;
#endregion
#region Syncfusion Namespaces
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.Pdf;
using Syncfusion.Pdf.Graphics;
using Syncfusion.Layouting;
#endregion
#region Namespace
namespace Syncfusion.DocToPdfConverter.Rendering
#endregion
{
	/// <summary>
	/// Derived Drawing Context.
	/// </summary>
	internal partial class PDFDrawingContext : DocumentLayouter
	{
		#region Properties
		/// <summary>
		/// Gets or sets pdf graphics.
		/// </summary>
		/// <value>The pdf graphics.</value>
		internal PdfGraphics PDFGraphics { get; set; }
		/// <summary>
		/// Gets or sets graphics.
		/// </summary>
		/// <value>The graphics.</value>
		internal Graphics Graphics { get; set; }
		#endregion
		#region Methods
		/// <summary>
		/// Draws every border of one cell. ltWidget is the cell's laid-out widget; its Owner is the
		/// row widget and Owner.Owner the widget holding the rows. The cell's LayoutInfo must be a
		/// CellLayoutInfo, and both ChildWidgets collections are read as
		/// List&lt;LayoutedWidget&gt;. Edge order matters: the left and right borders are drawn
		/// before the top border may be replaced by the header-row step, and the top border is
		/// drawn over the side borders' ends.
		/// </summary>
		internal virtual void DrawCellBorders(WTableCell cell, LayoutedWidget ltWidget)
		{
			// Every later step reads borders, skip flags and merge flags from this object, so it
			// must not be null.
			CellLayoutInfo cellLayoutInfo = ltWidget.Widget.LayoutInfo as CellLayoutInfo;
			LayoutInfo rowLayoutInfo = ltWidget.Owner.Widget.LayoutInfo;
			RectangleF cellRect = ltWidget.Bounds;
			//To preserve left, right borders on row spacing mode
			bool cellSpacingMode = false;
#region ForRowSpacingMode
			// Spacing can come from either the row or the table format. The rectangle is then
			// narrowed by half of each side border's width, so borders stroked centred on the
			// edges stay inside the bounds. Example: Left 100 and Width 50, with left width 2 and
			// right width 4, give a new Left of 101, Width 50 - (1 + 2) = 47 and Right 148.
			if (cell.OwnerRow.RowFormat.CellSpacing > 0 || cell.OwnerRow.OwnerTable.TableFormat.CellSpacing > 0)
			{
				cellSpacingMode = true;
				cellRect = new RectangleF(cellRect.Left + (cellLayoutInfo.LeftBorder != null ? cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : 0), cellRect.Top,
					 cellRect.Width - ((cellLayoutInfo.LeftBorder != null ? cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : 0)
					 + (cellLayoutInfo.RightBorder != null ? cellLayoutInfo.RightBorder.RenderingLineWidth / 2 : 0)), cellRect.Height);
			}
#endregion
			// Row position is measured among the rows held by this widget, so first and last refer
			// to its child list.
			LayoutedWidget widget = ltWidget.Owner.Owner;
			int row = (widget.ChildWidgets as List<LayoutedWidget>).IndexOf(ltWidget.Owner);
			bool isFirstRow = row == 0;
			bool isLastRow = row == (widget.ChildWidgets as List<LayoutedWidget>).Count - 1;
			// The first and last cell flags decide at 80, 93 and 157 whether a side border is
			// shifted or extended at the table's outer edge.
			bool isLastCell = (ltWidget.Owner.ChildWidgets as List<LayoutedWidget>).IndexOf(ltWidget) == (ltWidget.Owner.ChildWidgets as List<LayoutedWidget>).Count - 1;
			bool isFirstCell = (ltWidget.Owner.ChildWidgets as List<LayoutedWidget>).IndexOf(ltWidget) == 0;
			// When the row above is a header row and split top borders were recorded,
			// UpdatedTopBorders is refilled from UpdatedSplittedTopBorders. This changes the
			// shared layout info, so the top-border pass below and the double-line helpers all see
			// the replaced segments.
			if (!isFirstRow && (widget.ChildWidgets as List<LayoutedWidget>)[row - 1].Widget as WTableRow != null && (widget.ChildWidgets as List<LayoutedWidget>)[row - 1].Widget as WTableRow != null)
			{
				WTableRow prevRow = (widget.ChildWidgets as List<LayoutedWidget>)[row - 1].Widget as WTableRow;
				if (prevRow.IsHeader && cellLayoutInfo.UpdatedSplittedTopBorders != null)
				{
					cellLayoutInfo.UpdatedTopBorders.Clear();
					foreach (CellLayoutInfo.CellBorder cellBorder in cellLayoutInfo.UpdatedSplittedTopBorders.Keys)
					{
						cellLayoutInfo.UpdatedTopBorders.Add(cellBorder, cellLayoutInfo.UpdatedSplittedTopBorders[cellBorder]);
					}
				}
			}
			// A left border is drawn only when it exists and the layout has not marked it as
			// skipped.
			if (!cellLayoutInfo.SkipLeftBorder && cellLayoutInfo.LeftBorder != null)
			{
				if (IsMultiLineBorder(cellLayoutInfo.LeftBorder.BorderType))
				{
					// The points are moved left by half the rendering width, so the double-line
					// helper receives the outer edge of the border. The last-row flag is also true
					// in spacing mode for a cell that does not continue a row merge, the same rule
					// the bottom border uses.
					DrawMultiLineLeftBorder(cellLayoutInfo, new PointF(cellRect.Left - cellLayoutInfo.LeftBorder.RenderingLineWidth / 2, cellRect.Top), new PointF(cellRect.Left - cellLayoutInfo.LeftBorder.RenderingLineWidth / 2, cellRect.Bottom), isFirstRow, isLastRow || cellSpacingMode && !cellLayoutInfo.IsRowMergeContinue, isFirstCell, isLastCell);
				}
				else
				{
					// Picks the top border that meets this corner: the cell's own TopBorder in the
					// first row, otherwise the first (leftmost) segment of UpdatedTopBorders, or
					// null when there are none. If that border is double and this is not the first
					// cell, the line starts lower by its width. For example, a double top of width
					// 3 makes the left line begin at Top + 3.
					CellLayoutInfo.CellBorder topBorder = isFirstRow ? cellLayoutInfo.TopBorder : cellLayoutInfo.UpdatedTopBorders.Count > 0 ? new List<CellLayoutInfo.CellBorder>(cellLayoutInfo.UpdatedTopBorders.Keys)[0] : null;
					float cellVerticaloffset = topBorder != null && IsMultiLineBorder(topBorder.BorderType) && !isFirstCell ? topBorder.RenderingLineWidth : 0;
					DrawBorder(cellLayoutInfo.LeftBorder, new PointF(cellRect.Left, cellRect.Top + cellVerticaloffset), new PointF(cellRect.Left, cellRect.Bottom));
				}
			}
			if (!cellLayoutInfo.SkipRightBorder && cellLayoutInfo.RightBorder != null)
			{
				if (IsMultiLineBorder(cellLayoutInfo.RightBorder.BorderType))
				{
					DrawMultiLineRightBorder(cellLayoutInfo, new PointF(cellRect.Right - cellLayoutInfo.RightBorder.RenderingLineWidth / 2, cellRect.Top), new PointF(cellRect.Right - cellLayoutInfo.RightBorder.RenderingLineWidth / 2, cellRect.Bottom), isFirstRow, isLastRow || cellSpacingMode && !cellLayoutInfo.IsRowMergeContinue, isFirstCell, isLastCell);
				}
				else
				{
					// Mirrors the left side, but uses the last (rightmost) top segment and applies
					// the offset only when the cell is not the last in its row.
					CellLayoutInfo.CellBorder topBorder = isFirstRow ? cellLayoutInfo.TopBorder : cellLayoutInfo.UpdatedTopBorders.Count > 0 ? new List<CellLayoutInfo.CellBorder>(cellLayoutInfo.UpdatedTopBorders.Keys)[cellLayoutInfo.UpdatedTopBorders.Count - 1] : null;
					float cellVerticaloffset = topBorder != null && IsMultiLineBorder(topBorder.BorderType) && !isLastCell ? topBorder.RenderingLineWidth : 0;
					DrawBorder(cellLayoutInfo.RightBorder, new PointF(cellRect.Right, cellRect.Top + cellVerticaloffset), new PointF(cellRect.Right, cellRect.Bottom));
				}
			}
			// A cell that continues a row merge or a column merge draws no top border, and neither
			// does one whose top border is marked skipped.
			if (!cellLayoutInfo.SkipTopBorder && !cellLayoutInfo.IsRowMergeContinue && !cellLayoutInfo.IsColumnMergeContinue)
			{
				// Below the first row, the top edge can be split into segments. Each key is a
				// border and its value is that segment's length. lineOffset adds up the lengths,
				// so segment j starts at Left plus the sum of the lengths before it. Example:
				// lengths 30 and 20 with Left 100 give spans of 100 to 130 and 130 to 150, before
				// the end offsets are added.
				if (cellLayoutInfo.UpdatedTopBorders.Count > 0 && !isFirstRow)
				{
					float lineOffset = 0;
					List<CellLayoutInfo.CellBorder> borders = new List<CellLayoutInfo.CellBorder>(cellLayoutInfo.UpdatedTopBorders.Keys);
					for (int j = 0; j < borders.Count; j++)
					{
						// Null, Cleared and None segments draw nothing, but they still advance
						// lineOffset at 126, so later segments keep their positions.
						if (borders[j] != null && borders[j].BorderType != BorderStyle.Cleared && borders[j].BorderType != BorderStyle.None)
						{
							if (IsMultiLineBorder(borders[j].BorderType))
							{
								// A double segment is extended outward by half the adjacent cell's
								// side border. The first and last segments use the cell's own left
								// or right half-width instead whenever that is larger.
								float leftTopBorderOffset = borders[j].AdjCellLeftBorder != null ? borders[j].AdjCellLeftBorder.RenderingLineWidth / 2 : 0;
								leftTopBorderOffset = j == 0 && cellLayoutInfo.LeftBorder != null && cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 > leftTopBorderOffset ? cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : leftTopBorderOffset;
								float rightTopBorderOffset = borders[j].AdjCellRightBorder != null ? borders[j].AdjCellRightBorder.RenderingLineWidth / 2 : 0;
								rightTopBorderOffset = j == borders.Count - 1 && cellLayoutInfo.RightBorder != null && cellLayoutInfo.RightBorder.RenderingLineWidth / 2 > rightTopBorderOffset ? cellLayoutInfo.RightBorder.RenderingLineWidth / 2 : rightTopBorderOffset;
								DrawMultiLineTopBorder(cellLayoutInfo, borders[j], new PointF(cellRect.Left - leftTopBorderOffset + lineOffset, cellRect.Top), new PointF(cellRect.Left + lineOffset + cellLayoutInfo.UpdatedTopBorders[borders[j]] + rightTopBorderOffset, cellRect.Top), j == 0, j == borders.Count - 1);
							}
							else
							{
								// For a single segment the offset sign depends on the side border
								// it meets. A positive half-width extends the line outward over a
								// single side border. When the side border is double, the negated
								// half-width pulls the end inward instead. At the cell's own ends
								// this applies only if that side border is not skipped.
								float leftTopBorderOffset = borders[j].AdjCellLeftBorder != null ? IsMultiLineBorder(borders[j].AdjCellLeftBorder.BorderType) ? -(borders[j].AdjCellLeftBorder.RenderingLineWidth / 2) : borders[j].AdjCellLeftBorder.RenderingLineWidth / 2 : 0;
								leftTopBorderOffset = j == 0 && cellLayoutInfo.LeftBorder != null && !cellLayoutInfo.SkipLeftBorder && cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 > leftTopBorderOffset ? IsMultiLineBorder(cellLayoutInfo.LeftBorder.BorderType) ? -(cellLayoutInfo.LeftBorder.RenderingLineWidth / 2) : cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : leftTopBorderOffset;
								float rightTopBorderOffset = borders[j].AdjCellRightBorder != null ? IsMultiLineBorder(borders[j].AdjCellRightBorder.BorderType) ? -(borders[j].AdjCellRightBorder.RenderingLineWidth / 2) : borders[j].AdjCellRightBorder.RenderingLineWidth / 2 : 0;
								rightTopBorderOffset = j == borders.Count - 1 && cellLayoutInfo.RightBorder != null && !cellLayoutInfo.SkipRightBorder && cellLayoutInfo.RightBorder.RenderingLineWidth / 2 > rightTopBorderOffset ? IsMultiLineBorder(cellLayoutInfo.RightBorder.BorderType) ? -(cellLayoutInfo.RightBorder.RenderingLineWidth / 2) : cellLayoutInfo.RightBorder.RenderingLineWidth / 2 : rightTopBorderOffset;
								// Both end points sit half the border width below Top, so the
								// centred stroke fills the band from Top down to Top plus the
								// width.
								PointF startWithOffset = new PointF(cellRect.Left - leftTopBorderOffset + lineOffset, cellRect.Top + borders[j].RenderingLineWidth / 2);
								PointF endWithOffset = new PointF(cellRect.Left + lineOffset + cellLayoutInfo.UpdatedTopBorders[borders[j]] + rightTopBorderOffset, cellRect.Top + borders[j].RenderingLineWidth / 2);
								DrawBorder(borders[j], startWithOffset, endWithOffset);
							}
						}
						// Advanced for every segment, drawn or not.
						lineOffset += cellLayoutInfo.UpdatedTopBorders[borders[j]];
					}
				}
				else if (cellLayoutInfo.TopBorder != null && cellLayoutInfo.TopBorder.BorderType != BorderStyle.Cleared && cellLayoutInfo.TopBorder.BorderType != BorderStyle.None)
				{
					if (IsMultiLineBorder(cellLayoutInfo.TopBorder.BorderType))
					{
						// The double top is widened by half of each side border, whatever the skip
						// flags say, and is marked as both the start and the end of the edge.
						DrawMultiLineTopBorder(cellLayoutInfo, cellLayoutInfo.TopBorder, new PointF(cellRect.Left - (cellLayoutInfo.LeftBorder != null ? cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : 0), cellRect.Top), new PointF(cellRect.Right + (cellLayoutInfo.RightBorder != null ? cellLayoutInfo.RightBorder.RenderingLineWidth / 2 : 0), cellRect.Top), true, true);
					}
					else
					{
						// The single top extends over a side border only when that side is present
						// and not skipped.
						float leftTopBorderOffset = cellLayoutInfo.LeftBorder != null && !cellLayoutInfo.SkipLeftBorder ? cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : 0;
						float rightTopBorderOffset = cellLayoutInfo.RightBorder != null && !cellLayoutInfo.SkipRightBorder ? cellLayoutInfo.RightBorder.RenderingLineWidth / 2 : 0;
						PointF startWithOffset = new PointF(cellRect.Left - leftTopBorderOffset, cellRect.Top + cellLayoutInfo.TopBorder.RenderingLineWidth / 2);
						PointF endWithOffset = new PointF(cellRect.Right + rightTopBorderOffset, cellRect.Top + cellLayoutInfo.TopBorder.RenderingLineWidth / 2);
						DrawBorder(cellLayoutInfo.TopBorder, startWithOffset, endWithOffset);
					}
				}
			}
			// A skipped bottom border is never drawn.
			if (!cellLayoutInfo.SkipBottomBorder)
			{
				// A bottom border is drawn only in the last row, or in spacing mode when the cell
				// does not continue a row merge. In every other row no bottom stroke is drawn
				// here.
				if (isLastRow || cellSpacingMode && !cellLayoutInfo.IsRowMergeContinue)
				{
					if (cellLayoutInfo.BottomBorder != null)
					{
						if (IsMultiLineBorder(cellLayoutInfo.BottomBorder.BorderType))
						{
							// The left end is moved out by half the left border width. The right
							// end is given as Right minus half the right border width.
							DrawMultiLineBottomBorder(cellLayoutInfo, new PointF(cellRect.Left - (cellLayoutInfo.LeftBorder != null ? cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : 0), cellRect.Bottom), new PointF(cellRect.Right - (cellLayoutInfo.RightBorder != null ? cellLayoutInfo.RightBorder.RenderingLineWidth / 2 : 0), cellRect.Bottom));
						}
						else
						{
							// The line is drawn half the cell's BottomPadding below Bottom. Its
							// right end is extended by half the right border width only for the
							// last cell or in spacing mode.
							DrawBorder(cellLayoutInfo.BottomBorder, new PointF(cellRect.Left - (cellLayoutInfo.LeftBorder != null ? cellLayoutInfo.LeftBorder.RenderingLineWidth / 2 : 0), cellRect.Bottom + cellLayoutInfo.BottomPadding / 2), new PointF(cellRect.Right + ((isLastCell || cellSpacingMode) && cellLayoutInfo.RightBorder != null ? cellLayoutInfo.RightBorder.RenderingLineWidth / 2 : 0), cellRect.Bottom + cellLayoutInfo.BottomPadding / 2));
						}
					}
				}
			}
			// The diagonal border is taken from the cell format, then the row format, then the
			// table format; the first one that is defined wins.
			Border diagonalDown = cell.CellFormat.Borders.DiagonalDown;
			if (!diagonalDown.IsBorderDefined)
			{
				diagonalDown = cell.OwnerRow.RowFormat.Borders.DiagonalDown;
			}
			if (!diagonalDown.IsBorderDefined)
			{
				diagonalDown = cell.OwnerRow.OwnerTable.TableFormat.Borders.DiagonalDown;
			}
			// It is drawn from the top-left to the bottom-right corner of cellRect, so in spacing
			// mode it uses the narrowed rectangle.
			if ((diagonalDown.IsBorderDefined && diagonalDown.BorderType != BorderStyle.Cleared) && diagonalDown.BorderType != BorderStyle.None)
			{
				DrawBorder(diagonalDown, new PointF(cellRect.Left, cellRect.Top), new PointF(cellRect.Right, cellRect.Bottom));
			}
			// Resolved in the same cell, row, table order, then drawn from the bottom-left to the
			// top-right corner.
			Border diagonalUp = cell.CellFormat.Borders.DiagonalUp;
			if (!diagonalUp.IsBorderDefined)
			{
				diagonalUp = cell.OwnerRow.RowFormat.Borders.DiagonalUp;
			}
			if (!diagonalUp.IsBorderDefined)
			{
				diagonalUp = cell.OwnerRow.OwnerTable.TableFormat.Borders.DiagonalUp;
			}
			if ((diagonalUp.IsBorderDefined && diagonalUp.BorderType != BorderStyle.Cleared) && diagonalUp.BorderType != BorderStyle.None)
			{
				DrawBorder(diagonalUp, new PointF(cellRect.Left, cellRect.Bottom), new PointF(cellRect.Right, cellRect.Top));
			}
		}
		/// <summary>
		/// Sends the left border by style. The seven two-stroke styles go to
		/// DrawDoubleLineLeftBorder. The two three-stroke styles, and any other style, draw nothing
		/// here. IsMultiLineBorder does not accept the three-stroke styles, so DrawCellBorders only
		/// sends the two-stroke styles here.
		/// </summary>
		private void DrawMultiLineLeftBorder(CellLayoutInfo cellLayoutInfo, PointF start, PointF end, bool isFirstRow, bool isLastRow, bool isFirstCell, bool isLastCell)
		{
			switch (cellLayoutInfo.LeftBorder.BorderType)
			{
				case BorderStyle.Double:
				case BorderStyle.ThinThickSmallGap:
				case BorderStyle.ThickThinSmallGap:
				case BorderStyle.ThinThickMediumGap:
				case BorderStyle.ThickThinMediumGap:
				case BorderStyle.ThinThickLargeGap:
				case BorderStyle.ThickThinLargeGap:
					DrawDoubleLineLeftBorder(cellLayoutInfo, start, end, isFirstRow, isLastRow, isFirstCell, isLastCell);
					break;
				case BorderStyle.ThinThickThinSmallGap:
				case BorderStyle.ThinThickThinMediumGap:
					break;
			}
		}
		/// <summary>
		/// borderWidths is read as first stroke, gap, second stroke. start.X is the border's outer
		/// edge: the outer stroke is centred at X + w0/2 and the inner one at X + w0 + w1 + w2/2.
		/// Example: widths 1, 1, 1 at X 99 put the strokes at 99.5 and 101.5, covering 99 to 102.
		/// </summary>
		private void DrawDoubleLineLeftBorder(CellLayoutInfo cellLayoutInfo, PointF start, PointF end, bool isFirstRow, bool isLastRow, bool isFirstCell, bool isLastCell)
		{
			float[] borderWidths = GetBorderLineWidthArray(cellLayoutInfo.LeftBorder.BorderType, cellLayoutInfo.LeftBorder.BorderLineWidth);
			PdfPen firstLine = GetPen(cellLayoutInfo.LeftBorder.BorderType, borderWidths[0], cellLayoutInfo.LeftBorder.BorderColor);
			PointF firstLineStart = new PointF(start.X + borderWidths[0] / 2, start.Y);
			PointF firstLineEnd = new PointF(end.X + borderWidths[0] / 2, end.Y);
			// If the previous cell's top border has the same style and width, the outer stroke
			// starts lower by the first stroke plus the gap.
			if (cellLayoutInfo.PrevCellTopBorder != null && cellLayoutInfo.PrevCellTopBorder.BorderType == cellLayoutInfo.LeftBorder.BorderType
				&& cellLayoutInfo.PrevCellTopBorder.RenderingLineWidth == cellLayoutInfo.LeftBorder.RenderingLineWidth)
			{
				firstLineStart = new PointF(firstLineStart.X, firstLineStart.Y + borderWidths[0] + borderWidths[1]);
			}
			// Because && binds tighter than ||, either condition is enough. The first: the last
			// row, the previous cell's bottom differs in both style and width, and this cell's
			// bottom matches the left border. The second: the first cell with a matching bottom.
			// Either way the outer stroke runs down by the full double width.
			if (isLastRow && cellLayoutInfo.PrevCellBottomBorder != null && cellLayoutInfo.PrevCellBottomBorder.BorderType != cellLayoutInfo.LeftBorder.BorderType
				&& cellLayoutInfo.PrevCellBottomBorder.RenderingLineWidth != cellLayoutInfo.LeftBorder.RenderingLineWidth
				&& cellLayoutInfo.BottomBorder != null && cellLayoutInfo.BottomBorder.BorderType == cellLayoutInfo.LeftBorder.BorderType
				&& cellLayoutInfo.BottomBorder.RenderingLineWidth == cellLayoutInfo.LeftBorder.RenderingLineWidth
				|| isFirstCell && cellLayoutInfo.BottomBorder != null && cellLayoutInfo.BottomBorder.BorderType == cellLayoutInfo.LeftBorder.BorderType
				&& cellLayoutInfo.BottomBorder.RenderingLineWidth == cellLayoutInfo.LeftBorder.RenderingLineWidth)
			{
				firstLineEnd = new PointF(firstLineEnd.X, firstLineEnd.Y + borderWidths[0] + borderWidths[1] + borderWidths[2]);
			}
			PDFGraphics.DrawLine(firstLine, firstLineStart, firstLineEnd);
			PointF secondLineStart = new PointF(start.X + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2, start.Y);
			PointF secondLineEnd = new PointF(end.X + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2, end.Y);
			PdfPen secondLine = GetPen(cellLayoutInfo.LeftBorder.BorderType, borderWidths[2], cellLayoutInfo.LeftBorder.BorderColor);
			// The inner stroke is checked against the same corner top border chosen at 79. A match
			// starts it lower by the first stroke plus the gap, inside the top border's strokes.
			CellLayoutInfo.CellBorder borderToCompare = isFirstRow ? cellLayoutInfo.TopBorder : cellLayoutInfo.UpdatedTopBorders.Count > 0 ? new List<CellLayoutInfo.CellBorder>(cellLayoutInfo.UpdatedTopBorders.Keys)[0] : null;
			if (borderToCompare != null && borderToCompare.BorderType == cellLayoutInfo.LeftBorder.BorderType && borderToCompare.RenderingLineWidth == cellLayoutInfo.LeftBorder.RenderingLineWidth)
			{
				secondLineStart = new PointF(secondLineStart.X, secondLineStart.Y + borderWidths[0] + borderWidths[1]);
			}
			PDFGraphics.DrawLine(secondLine, secondLineStart, secondLineEnd);
		}
		/// <summary>
		/// Sends the right border by style, with the same cases and the same no-op for the
		/// three-stroke styles as the left side.
		/// </summary>
		private void DrawMultiLineRightBorder(CellLayoutInfo cellLayoutInfo, PointF start, PointF end, bool isFirstRow, bool isLastRow, bool isFirstCell, bool isLastCell)
		{
			switch (cellLayoutInfo.RightBorder.BorderType)
			{
				case BorderStyle.Double:
				case BorderStyle.ThinThickSmallGap:
				case BorderStyle.ThickThinSmallGap:
				case BorderStyle.ThinThickMediumGap:
				case BorderStyle.ThickThinMediumGap:
				case BorderStyle.ThinThickLargeGap:
				case BorderStyle.ThickThinLargeGap:
					DrawDoubleLineRightBorder(cellLayoutInfo, start, end, isFirstRow, isLastRow, isFirstCell, isLastCell);
					break;
				case BorderStyle.ThinThickThinSmallGap:
				case BorderStyle.ThinThickThinMediumGap:
					break;
			}
		}
		/// <summary>
		/// start.X here is already moved in by half the width. So the first stroke, at X + w0/2, is
		/// the inner one and is checked against this cell's rightmost top segment. The second, at X
		/// + w0 + w1 + w2/2, is the outer one and is checked against the next cell's top and bottom
		/// borders.
		/// </summary>
		private void DrawDoubleLineRightBorder(CellLayoutInfo cellLayoutInfo, PointF start, PointF end, bool isFirstRow, bool isLastRow, bool isFirstCell, bool isLastCell)
		{
			float[] borderWidths = GetBorderLineWidthArray(cellLayoutInfo.RightBorder.BorderType, cellLayoutInfo.RightBorder.BorderLineWidth);
			PdfPen firstLine = GetPen(cellLayoutInfo.RightBorder.BorderType, borderWidths[0], cellLayoutInfo.RightBorder.BorderColor);
			CellLayoutInfo.CellBorder borderToCompare = isFirstRow ? cellLayoutInfo.TopBorder : cellLayoutInfo.UpdatedTopBorders.Count > 0 ? new List<CellLayoutInfo.CellBorder>(cellLayoutInfo.UpdatedTopBorders.Keys)[cellLayoutInfo.UpdatedTopBorders.Count - 1] : null;
			PointF firstLineStart = new PointF(start.X + borderWidths[0] / 2, start.Y);
			PointF firstLineEnd = new PointF(end.X + borderWidths[0] / 2, end.Y);
			if (borderToCompare != null && borderToCompare.BorderType == cellLayoutInfo.RightBorder.BorderType
				&& borderToCompare.RenderingLineWidth == cellLayoutInfo.RightBorder.RenderingLineWidth)
			{
				firstLineStart = new PointF(firstLineStart.X, firstLineStart.Y + borderWidths[0] + borderWidths[1]);
			}
			PDFGraphics.DrawLine(firstLine, firstLineStart, firstLineEnd);
			PointF secondLineStart = new PointF(start.X + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2, start.Y);
			PointF secondLineEnd = new PointF(end.X + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2, end.Y);
			PdfPen secondLine = GetPen(cellLayoutInfo.RightBorder.BorderType, borderWidths[2], cellLayoutInfo.RightBorder.BorderColor);
			if (cellLayoutInfo.NextCellTopBorder != null && cellLayoutInfo.NextCellTopBorder.BorderType == cellLayoutInfo.RightBorder.BorderType
				&& cellLayoutInfo.NextCellTopBorder.RenderingLineWidth == cellLayoutInfo.RightBorder.RenderingLineWidth)
			{
				secondLineStart = new PointF(secondLineStart.X, secondLineStart.Y + borderWidths[0] + borderWidths[1]);
			}
			// Mirrors the left side's grouping: either the last-row case against the next cell's
			// bottom, or the last cell with a matching bottom, extends the outer stroke by the
			// full double width.
			if (isLastRow && cellLayoutInfo.NextCellBottomBorder != null && cellLayoutInfo.NextCellBottomBorder.BorderType != cellLayoutInfo.RightBorder.BorderType
				&& cellLayoutInfo.NextCellBottomBorder.RenderingLineWidth != cellLayoutInfo.RightBorder.RenderingLineWidth
				&& cellLayoutInfo.BottomBorder != null && cellLayoutInfo.BottomBorder.BorderType == cellLayoutInfo.RightBorder.BorderType
				&& cellLayoutInfo.BottomBorder.RenderingLineWidth == cellLayoutInfo.RightBorder.RenderingLineWidth
				|| isLastCell && cellLayoutInfo.BottomBorder != null && cellLayoutInfo.BottomBorder.BorderType == cellLayoutInfo.RightBorder.BorderType
				&& cellLayoutInfo.BottomBorder.RenderingLineWidth == cellLayoutInfo.RightBorder.RenderingLineWidth)
			{
				secondLineEnd = new PointF(secondLineEnd.X, secondLineEnd.Y + borderWidths[0] + borderWidths[1] + borderWidths[2]);
			}
			PDFGraphics.DrawLine(secondLine, secondLineStart, secondLineEnd);
		}
		/// <summary>
		/// Sends the bottom border by style. Only the seven two-stroke styles draw anything.
		/// </summary>
		private void DrawMultiLineBottomBorder(CellLayoutInfo cellLayoutInfo, PointF start, PointF end)
		{
			switch (cellLayoutInfo.BottomBorder.BorderType)
			{
				case BorderStyle.Double:
				case BorderStyle.ThinThickSmallGap:
				case BorderStyle.ThickThinSmallGap:
				case BorderStyle.ThinThickMediumGap:
				case BorderStyle.ThickThinMediumGap:
				case BorderStyle.ThinThickLargeGap:
				case BorderStyle.ThickThinLargeGap:
					DrawDoubleLineBottomBorder(cellLayoutInfo, start, end);
					break;
				case BorderStyle.ThinThickThinSmallGap:
				case BorderStyle.ThinThickThinMediumGap:
					break;
			}
		}
		/// <summary>
		/// The strokes run horizontally: the upper one is centred at Y + w0/2 and the lower one at
		/// Y + w0 + w1 + w2/2. A left border of the same style and width moves the upper stroke's
		/// start right by w0 + w1.
		/// </summary>
		private void DrawDoubleLineBottomBorder(CellLayoutInfo cellLayoutInfo, PointF start, PointF end)
		{
			float[] borderWidths = GetBorderLineWidthArray(cellLayoutInfo.BottomBorder.BorderType, cellLayoutInfo.BottomBorder.BorderLineWidth);
			PdfPen firstLine = GetPen(cellLayoutInfo.BottomBorder.BorderType, borderWidths[0], cellLayoutInfo.BottomBorder.BorderColor);
			PointF firstLineStart = new PointF(start.X, start.Y + borderWidths[0] / 2);
			PointF firstLineEnd = new PointF(end.X, end.Y + borderWidths[0] / 2);
			if (cellLayoutInfo.LeftBorder != null && cellLayoutInfo.LeftBorder.BorderType == cellLayoutInfo.BottomBorder.BorderType && cellLayoutInfo.LeftBorder.RenderingLineWidth == cellLayoutInfo.BottomBorder.RenderingLineWidth)
			{
				firstLineStart = new PointF(firstLineStart.X + borderWidths[0] + borderWidths[1], firstLineStart.Y);
			}
			// A matching right border extends the upper stroke by w0 here and the lower stroke by
			// the full double width at 326.
			if (cellLayoutInfo.RightBorder != null && cellLayoutInfo.RightBorder.BorderType == cellLayoutInfo.BottomBorder.BorderType && cellLayoutInfo.RightBorder.RenderingLineWidth == cellLayoutInfo.BottomBorder.RenderingLineWidth)
			{
				firstLineEnd = new PointF(firstLineEnd.X + borderWidths[0], firstLineEnd.Y);
			}
			PDFGraphics.DrawLine(firstLine, firstLineStart, firstLineEnd);
			PdfPen secondLine = GetPen(cellLayoutInfo.BottomBorder.BorderType, borderWidths[2], cellLayoutInfo.BottomBorder.BorderColor);
			PointF secondLineStart = new PointF(start.X, start.Y + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2);
			PointF secondLineEnd = new PointF(end.X, start.Y + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2);
			if (cellLayoutInfo.RightBorder != null && cellLayoutInfo.RightBorder.BorderType == cellLayoutInfo.BottomBorder.BorderType && cellLayoutInfo.RightBorder.RenderingLineWidth == cellLayoutInfo.BottomBorder.RenderingLineWidth)
			{
				secondLineEnd = new PointF(secondLineEnd.X + borderWidths[0] + borderWidths[1] + borderWidths[2], secondLineEnd.Y);
			}
			PDFGraphics.DrawLine(secondLine, secondLineStart, secondLineEnd);
		}
		/// <summary>
		/// isStart and isEnd say whether this top segment touches the cell's own left or right end.
		/// Only then are the cell's side borders used to trim the lower stroke.
		/// </summary>
		private void DrawMultiLineTopBorder(CellLayoutInfo cellLayoutInfo, CellLayoutInfo.CellBorder topBorder, PointF start, PointF end, bool isStart, bool isEnd)
		{
			switch (topBorder.BorderType)
			{
				case BorderStyle.Double:
				case BorderStyle.ThinThickSmallGap:
				case BorderStyle.ThickThinSmallGap:
				case BorderStyle.ThinThickMediumGap:
				case BorderStyle.ThickThinMediumGap:
				case BorderStyle.ThinThickLargeGap:
				case BorderStyle.ThickThinLargeGap:
					DrawDoubleLineTopBorder(cellLayoutInfo, topBorder, start, end, isStart, isEnd);
					break;
				case BorderStyle.ThinThickThinSmallGap:
				case BorderStyle.ThinThickThinMediumGap:
					break;
			}
		}
		/// <summary>
		/// The upper stroke is trimmed against the side borders stored on the top border itself:
		/// its start moves right by w0 + w1 and its end left by w1 + w2 when the style and width
		/// match. The lower stroke is trimmed against the cell's own left and right borders, and
		/// only at the cell's ends.
		/// </summary>
		private void DrawDoubleLineTopBorder(CellLayoutInfo cellLayoutInfo, CellLayoutInfo.CellBorder topBorder, PointF start, PointF end, bool isStart, bool isEnd)
		{
			float[] borderWidths = GetBorderLineWidthArray(topBorder.BorderType, topBorder.BorderLineWidth);
			PdfPen firstLine = GetPen(topBorder.BorderType, borderWidths[0], topBorder.BorderColor);
			PointF firstLineStart = new PointF(start.X, start.Y + borderWidths[0] / 2);
			PointF firstLineEnd = new PointF(end.X, end.Y + borderWidths[0] / 2);
			if (topBorder.AdjCellLeftBorder != null && topBorder.AdjCellLeftBorder.BorderType == topBorder.BorderType && topBorder.AdjCellLeftBorder.RenderingLineWidth == topBorder.RenderingLineWidth)
			{
				firstLineStart = new PointF(firstLineStart.X + borderWidths[0] + borderWidths[1], firstLineStart.Y);
			}
			if (topBorder.AdjCellRightBorder != null && topBorder.AdjCellRightBorder.BorderType == topBorder.BorderType && topBorder.AdjCellRightBorder.RenderingLineWidth == topBorder.RenderingLineWidth)
			{
				firstLineEnd = new PointF(firstLineEnd.X - (borderWidths[1] + borderWidths[2]), firstLineEnd.Y);
			}
			PDFGraphics.DrawLine(firstLine, firstLineStart, firstLineEnd);
			PdfPen secondLine = GetPen(topBorder.BorderType, borderWidths[2], topBorder.BorderColor);
			PointF secondLineStart = new PointF(start.X, start.Y + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2);
			PointF secondLineEnd = new PointF(end.X, end.Y + borderWidths[0] + borderWidths[1] + borderWidths[2] / 2);
			if (isStart && cellLayoutInfo.LeftBorder != null && cellLayoutInfo.LeftBorder.BorderType == topBorder.BorderType && cellLayoutInfo.LeftBorder.RenderingLineWidth == topBorder.RenderingLineWidth)
			{
				secondLineStart = new PointF(secondLineStart.X + borderWidths[0] + borderWidths[1], secondLineStart.Y);
			}
			if (isEnd && cellLayoutInfo.RightBorder != null && cellLayoutInfo.RightBorder.BorderType == topBorder.BorderType && cellLayoutInfo.RightBorder.RenderingLineWidth == topBorder.RenderingLineWidth)
			{
				secondLineEnd = new PointF(secondLineEnd.X - (borderWidths[1] + borderWidths[2]), secondLineEnd.Y);
			}
			PDFGraphics.DrawLine(secondLine, secondLineStart, secondLineEnd);
		}
		/// <summary>
		/// Returns true only for the seven two-stroke styles. Every other style, including the
		/// three-stroke ones, takes the single-line DrawBorder path in DrawCellBorders.
		/// </summary>
		private bool IsMultiLineBorder(BorderStyle borderType)
		{
			switch (borderType)
			{
				case BorderStyle.Double:
				case BorderStyle.ThinThickSmallGap:
				case BorderStyle.ThickThinSmallGap:
				case BorderStyle.ThinThickMediumGap:
				case BorderStyle.ThickThinMediumGap:
				case BorderStyle.ThinThickLargeGap:
				case BorderStyle.ThickThinLargeGap:
					return true;
			}
			return false;
		}
		#endregion
	}
}
