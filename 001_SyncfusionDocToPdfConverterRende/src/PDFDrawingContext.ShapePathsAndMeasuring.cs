/*
 * Turns a Word shape's auto-shape type into a PDF path, and measures pictures, picture bullets and
 * text runs for layout. GetGraphicsPath builds one ShapePath from the shape's bounds and shape
 * guide. For most types it returns that ShapePath's outline for the caller to draw. Three types,
 * the smiley face, the arc and the horizontal scroll, are painted straight onto PDFGraphics here
 * and leave only an empty path to return. The measuring half chains three MeasureString overloads
 * into one worker that normalises the text, measures it with the Graphics and GraphicsBmp members,
 * then widens it for scaling and character spacing. A fourth MeasureString takes a default font
 * and hands the raw measuring to MeasureUnicodeString, and both text paths share the small-caps
 * step and the Arial Unicode MS line-height rule from GetExceededLineHeightForArialUnicodeMSFont.
 */
using System;
using System.Drawing;
using System.Text;
using Syncfusion.Pdf.Graphics;
using Syncfusion.DocIO;
using Syncfusion.DocIO.DLS;
using Syncfusion.DocIO.DLS.Rendering;
using Syncfusion.DocIO.Rendering;

namespace Syncfusion.DocToPdfConverter.Rendering
{
    /// <summary> Represents the rendering of a word document to image or PDF</summary>
    internal partial class PDFDrawingContext : DocumentLayouter
    {
        #region DrawShapes
        /// <summary>
        /// Gets the shape path.
        /// </summary>
        /// <param name="shape">The shape.</param>
        /// <param name="bounds">The bounds.</param>
        private PdfPath GetGraphicsPath(Shape shape, RectangleF bounds, ref PdfPen pen)
        {
            // graphicsPath is built once, up front, from bounds and shape.ShapeGuide, so every
            // ShapePath getter below reads the same adjustment values; the cases that build their
            // points by hand use bounds directly and ignore it.
            ShapePath graphicsPath = new ShapePath(bounds, shape.ShapeGuide);
            // newPath is the fallback result: it is returned still empty for any type without a
            // case, and for the smiley, arc and horizontal scroll cases, which draw themselves and
            // then break out of the switch.
            PdfPath newPath = new PdfPath();
            // Each case does one of three things: it returns the outline from the ShapePath getter
            // for that type, builds a simple outline by hand from bounds, or paints a multi-part
            // shape immediately.
            switch (shape.AutoShapeType)
            {
                //Rectangle
                case AutoShapeType.Rectangle:
                case AutoShapeType.Placeholder:
                    // Rectangle and Placeholder share this plain rectangle covering the whole of
                    // bounds; no shape-guide adjustment is applied to it.
                    newPath.AddRectangle(bounds);
                    return newPath;
                //Round Rectangle
                case AutoShapeType.RoundRectangle:
                    return graphicsPath.GetRoundedRectanglePath();
                case AutoShapeType.SnipSingleCornerRectangle:
                    return graphicsPath.GetSnipSingleCornerRectanglePath();
                case AutoShapeType.SnipSameSideCornerRectangle:
                    return graphicsPath.GetSnipSameSideCornerRectanglePath();
                case AutoShapeType.SnipDiagonalCornerRectangle:
                    return graphicsPath.GetSnipDiagonalCornerRectanglePath();
                case AutoShapeType.SnipAndRoundSingleCornerRectangle:
                    return graphicsPath.GetSnipAndRoundSingleCornerRectanglePath();
                case AutoShapeType.RoundSingleCornerRectangle:
                    return graphicsPath.GetRoundSingleCornerRectanglePath();
                case AutoShapeType.RoundSameSideCornerRectangle:
                    return graphicsPath.GetRoundSameSideCornerRectanglePath();
                case AutoShapeType.RoundDiagonalCornerRectangle:
                    return graphicsPath.GetRoundDiagonalCornerRectanglePath();
                //Straight connector and Straight Arrow Connector
                case AutoShapeType.StraightConnector:
                case AutoShapeType.StraightArrowConnector:
                    {
                        // A connector thinner than one unit is raised to width 1; since the pen
                        // object itself is changed, any later stroke the caller makes with the
                        // same pen also uses the raised width.
                        if (pen.Width < 1)
                        {
                            pen.Width = 1;
                        }
                        // DrawArrowHead sets this flag when it has already put the line into
                        // newPath together with its arrow heads, and in that case the bare line
                        // must not be added a second time.
                        bool isArrowDrawn = false;

                        // The two endpoints come from GetLinePointsBasedOnFlip using the shape and
                        // its bounds, and the same array feeds both the arrow-head drawing and the
                        // plain line.
                        PointF[] linePoints = GetLinePointsBasedOnFlip(shape, bounds);

                        DrawArrowHead(shape, pen, bounds, ref isArrowDrawn, ref newPath, linePoints);
                        // Without an arrow head the result is just the open polyline between the
                        // endpoints; CloseFigure is not called, so it stays an open figure.
                        if (!isArrowDrawn)
                            newPath.AddLines(linePoints);
                        return newPath;
                    }
                case AutoShapeType.BentConnector:
                    // Bent and curved connectors are taken entirely from ShapePath, unlike the
                    // straight connector above: the pen width is not raised and no arrow-head step
                    // runs here.
                    return graphicsPath.GetBentConnectorPath();
                case AutoShapeType.CurvedConnector:
                    return graphicsPath.GetCurvedConnectorPath();
                //Ellipse
                case AutoShapeType.Ellipse:
                    newPath.AddEllipse(bounds);
                    return newPath;
                //Right Triangle
                case AutoShapeType.RightTriangle:
                    // The right triangle is built by hand with its right angle at the bottom-left
                    // corner: bottom-left, top-left, bottom-right, then CloseFigure joins the last
                    // point back to the first to form the slanted side. Example: bounds (0, 0,
                    // 100, 50) gives (0, 50), (0, 0), (100, 50).
                    PointF[] trianglePoints = new PointF[3];
                    trianglePoints[0] = new PointF(bounds.X, bounds.Bottom);
                    trianglePoints[1] = new PointF(bounds.X, bounds.Y);
                    trianglePoints[2] = new PointF(bounds.Right, bounds.Bottom);
                    newPath.AddLines(trianglePoints);
                    newPath.CloseFigure();
                    return newPath;
                case AutoShapeType.Triangle:
                    return graphicsPath.GetTrianglePath();
                //Parallelogram
                case AutoShapeType.Parallelogram:
                // FlowChartData reuses the parallelogram outline, just as FlowChartDecision below
                // reuses the diamond.
                case AutoShapeType.FlowChartData:
                    return graphicsPath.GetParallelogramPath();
                //Trapezoid
                case AutoShapeType.Trapezoid:
                    // When Is2007Shape is set, a trapezoid is drawn with the flowchart
                    // manual-operation outline instead of the trapezoid getter; otherwise
                    // GetTrapezoidPath is used.
                    if (!shape.Is2007Shape)
                        return graphicsPath.GetTrapezoidPath();
                    else
                    {
                        return graphicsPath.GetFlowChartManualOperationPath();
                    }
                //Diamond
                case AutoShapeType.Diamond:
                case AutoShapeType.FlowChartDecision:
                    // The diamond touches the midpoint of each edge of bounds, in the order left,
                    // top, right, bottom. Example: bounds (10, 20, 40, 60) gives (10, 50), (30,
                    // 20), (50, 50), (30, 80). This case breaks instead of returning, so the four
                    // points reach the caller through the final return of newPath.
                    PointF[] diamondPoints = new PointF[4];
                    diamondPoints[0] = new PointF(bounds.X, bounds.Y + bounds.Height / 2);
                    diamondPoints[1] = new PointF(bounds.X + bounds.Width / 2, bounds.Y);
                    diamondPoints[2] = new PointF(bounds.Right, bounds.Y + bounds.Height / 2);
                    diamondPoints[3] = new PointF(bounds.X + bounds.Width / 2, bounds.Bottom);
                    newPath.AddLines(diamondPoints);
                    newPath.CloseFigure();
                    break;
                case AutoShapeType.Pentagon:
                    return graphicsPath.GetRegularPentagonPath();
                //Hexagon
                case AutoShapeType.Hexagon:
                    return graphicsPath.GetHexagonPath();
                case AutoShapeType.Heptagon:
                    return graphicsPath.GetHeptagonPath();
                case AutoShapeType.Octagon:
                    return graphicsPath.GetOctagonPath();
                case AutoShapeType.Decagon:
                    return graphicsPath.GetDecagonPath();
                case AutoShapeType.Dodecagon:
                    return graphicsPath.GetDodecagonPath();
                case AutoShapeType.Pie:
                    return graphicsPath.GetPiePath();
                case AutoShapeType.Chord:
                    return graphicsPath.GetChordPath();
                case AutoShapeType.Teardrop:
                    return graphicsPath.GetTearDropPath();
                case AutoShapeType.Frame:
                    return graphicsPath.GetFramePath();
                case AutoShapeType.HalfFrame:
                    return graphicsPath.GetHalfFramePath();
                case AutoShapeType.L_Shape:
                    return graphicsPath.GetL_ShapePath();
                case AutoShapeType.DiagonalStripe:
                    return graphicsPath.GetDiagonalStripePath();
                //Cross
                case AutoShapeType.Cross:
                    return graphicsPath.GetCrossPath();
                //Plaque
                case AutoShapeType.Plaque:
                    return graphicsPath.GetPlaquePath();
                //Can
                case AutoShapeType.Can:
                    return graphicsPath.GetCanPath();
                //Cube
                case AutoShapeType.Cube:
                    return graphicsPath.GetCubePath();
                //Bevel
                case AutoShapeType.Bevel:
                    return graphicsPath.GetBevelPath();
                //Donut
                case AutoShapeType.Donut:
                    return graphicsPath.GetDonutPath();
                //NoSymbol
                case AutoShapeType.NoSymbol:
                    return graphicsPath.GetNoSymbolPath();
                case AutoShapeType.BlockArc:
                    return graphicsPath.GetBlockArcPath();
                case AutoShapeType.FoldedCorner:
                    return graphicsPath.GetFoldedCornerPath();
                //Smiley
                case AutoShapeType.SmileyFace:
                    // The smiley face comes back as several separate paths, so it is painted here
                    // instead of being returned; after the loop the case breaks and the method
                    // returns the untouched, empty newPath.
                    PdfPath[] smileyFacePath = graphicsPath.GetSmileyFacePath();
                    // The fill colour falls back in order: FillFormat.Color if set, then ForeColor
                    // if set, otherwise Color.Empty, which means no fill at all.
                    Color fillColor = shape.FillFormat.Color.IsEmpty ? shape.FillFormat.ForeColor.IsEmpty ? Color.Empty : shape.FillFormat.ForeColor : shape.FillFormat.Color;
                    // A gradient fill with at least one stop is flattened to the colour of its
                    // last stop. For example, stops running red then blue give a solid blue fill.
                    if (shape.FillFormat.FillType == FillType.FillGradient && shape.FillFormat.GradientFill != null && shape.FillFormat.GradientFill.GradientStops.Count > 0)
                    {
                        GradientStop gradientStop = shape.FillFormat.GradientFill.GradientStops[shape.FillFormat.GradientFill.GradientStops.Count - 1];
                        fillColor = gradientStop.Color;
                    }
                    // Each part is filled first, when a fill colour exists, and then stroked with
                    // the pen, so each outline sits on top of its own fill and later parts paint
                    // over earlier ones.
                    foreach (PdfPath path in smileyFacePath)
                    {
                        if (fillColor != Color.Empty)
                        {
                            // A new solid brush is made for each part, all with the same fill
                            // colour.
                            PdfBrush brush = new PdfSolidBrush(fillColor);
                            PDFGraphics.DrawPath(brush, path);
                        }
                        PDFGraphics.DrawPath(pen, path);
                    }
                    break;
                //Heart
                case AutoShapeType.Heart:
                    return graphicsPath.GetHeartPath();
                //Lightning Bolt
                case AutoShapeType.LightningBolt:
                    return graphicsPath.GetLightningBoltPath();
                //Sun
                case AutoShapeType.Sun:
                    return graphicsPath.GetSunPath();
                //Moon
                case AutoShapeType.Moon:
                    return graphicsPath.GetMoonPath();
                //Cloud
                case AutoShapeType.Cloud:
                    return graphicsPath.GetCloudPath();
                //Arc
                case AutoShapeType.Arc:
                    // The arc comes back as two paths: index 1 is the region to fill and index 0
                    // is the line to stroke. The fill is painted first, so the stroke stays on
                    // top.
                    PdfPath[] arcPath = graphicsPath.GetArcPath();
                    fillColor = shape.FillFormat.Color;
                    // This is the same fallback as the smiley: an empty FillFormat.Color uses
                    // ForeColor when that is set, and otherwise stays empty.
                    fillColor = (fillColor.IsEmpty && !shape.FillFormat.ForeColor.IsEmpty) ? shape.FillFormat.ForeColor : (fillColor.IsEmpty) ? Color.Empty : fillColor;
                    // As with the smiley, a gradient with at least one stop collapses to the
                    // colour of its last stop.
                    if (shape.FillFormat.FillType == FillType.FillGradient && shape.FillFormat.GradientFill != null && shape.FillFormat.GradientFill.GradientStops.Count > 0)
                    {
                        GradientStop gradientStop = shape.FillFormat.GradientFill.GradientStops[shape.FillFormat.GradientFill.GradientStops.Count - 1];
                        fillColor = gradientStop.Color;
                    }
                    // With no fill colour the region at index 1 is skipped, and only the arc line
                    // at index 0 is drawn.
                    if (fillColor != Color.Empty)
                    {
                        PdfBrush brush = new PdfSolidBrush(fillColor);
                        PDFGraphics.DrawPath(brush, arcPath[1]);
                    }
                    PDFGraphics.DrawPath(pen, arcPath[0]);
                    // Like the smiley, this case breaks to the final return of an empty newPath
                    // after drawing.
                    break;
                //Double Bracket
                case AutoShapeType.DoubleBracket:
                    return graphicsPath.GetDoubleBracketPath();
                //Double Brace
                case AutoShapeType.DoubleBrace:
                    return graphicsPath.GetDoubleBracePath();
                //Left Bracket
                case AutoShapeType.LeftBracket:
                    return graphicsPath.GetLeftBracketPath();
                //Right Bracket
                case AutoShapeType.RightBracket:
                    return graphicsPath.GetRightBracketPath();
                //Left Brace
                case AutoShapeType.LeftBrace:
                    return graphicsPath.GetLeftBracePath();
                //Right Brace
                case AutoShapeType.RightBrace:
                    return graphicsPath.GetRightBracePath();
                //Right Arrow
                case AutoShapeType.RightArrow:
                    return graphicsPath.GetRightArrowPath();
                //Left Arrow
                case AutoShapeType.LeftArrow:
                    return graphicsPath.GetLeftArrowPath();
                //Up Arrow
                case AutoShapeType.UpArrow:
                    return graphicsPath.GetUpArrowPath();
                //Down Arrow
                case AutoShapeType.DownArrow:
                    return graphicsPath.GetDownArrowPath();
                //LeftRight Arrow
                case AutoShapeType.LeftRightArrow:
                    return graphicsPath.GetLeftRightArrowPath();
                //UpDown Arrow
                case AutoShapeType.UpDownArrow:
                    return graphicsPath.GetUpDownArrowPath();
                //LeftRightUp Arrow
                case AutoShapeType.QuadArrow:
                    return graphicsPath.GetQuadArrowPath();
                //BentArrow
                case AutoShapeType.BentArrow:
                    return graphicsPath.GetBentArrowPath();
                //LeftRightUpArrow
                case AutoShapeType.LeftRightUpArrow:
                    return graphicsPath.GetLeftRightUpArrowPath();
                //UTurnArrow
                case AutoShapeType.UTurnArrow:
                    return graphicsPath.GetUTrunArrowPath();
                //LeftUpArrow
                case AutoShapeType.LeftUpArrow:
                    return graphicsPath.GetLeftUpArrowPath();
                //BentUpArrow
                case AutoShapeType.BentUpArrow:
                    return graphicsPath.GetBentUpArrowPath();
                //CurvedRightArrow
                case AutoShapeType.CurvedRightArrow:
                    return graphicsPath.GetCurvedRightArrowPath();
                //CurvedLeftArrow
                case AutoShapeType.CurvedLeftArrow:
                    return graphicsPath.GetCurvedLeftArrowPath();
                //CurvedDownArrow
                case AutoShapeType.CurvedDownArrow:
                    return graphicsPath.GetCurvedDownArrowPath();
                //CurvedUpArrow
                case AutoShapeType.CurvedUpArrow:
                    return graphicsPath.GetCurvedUpArrowPath();
                //Striped Right Arrow
                case AutoShapeType.StripedRightArrow:
                    return graphicsPath.GetStripedRightArrowPath();
                //Notched Right Arrow
                case AutoShapeType.NotchedRightArrow:
                    return graphicsPath.GetNotchedRightArrowPath();
                //Pentagon
                case AutoShapeType.HomePlate:
                    return graphicsPath.GetPentagonPath();
                //Chevron
                case AutoShapeType.Chevron:
                    return graphicsPath.GetChevronPath();
                //RightArrowCallout
                case AutoShapeType.RightArrowCallout:
                    return graphicsPath.GetRightArrowCalloutPath();
                //DownArrowCallout
                case AutoShapeType.DownArrowCallout:
                    return graphicsPath.GetDownArrowCalloutPath();
                //LeftArrowCallout
                case AutoShapeType.LeftArrowCallout:
                    return graphicsPath.GetLeftArrowCalloutPath();
                //UpArrowCallout
                case AutoShapeType.UpArrowCallout:
                    return graphicsPath.GetUpArrowCalloutPath();
                //LeftRightArrowCallout
                case AutoShapeType.LeftRightArrowCallout:
                    return graphicsPath.GetLeftRightArrowCalloutPath();
                //QuadArrowCallout
                case AutoShapeType.QuadArrowCallout:
                    return graphicsPath.GetQuadArrowCalloutPath();
                //CircularArrow
                case AutoShapeType.CircularArrow:
                    return graphicsPath.GetCircularArrowPath();
                //MathPlus
                case AutoShapeType.MathPlus:
                    return graphicsPath.GetMathPlusPath();
                //MathMinus
                case AutoShapeType.MathMinus:
                    return graphicsPath.GetMathMinusPath();
                //MathMultiply
                case AutoShapeType.MathMultiply:
                    return graphicsPath.GetMathMultiplyPath();
                //MathDivision
                case AutoShapeType.MathDivision:
                    return graphicsPath.GetMathDivisionPath();
                //MathEqual
                case AutoShapeType.MathEqual:
                    return graphicsPath.GetMathEqualPath();
                //MathNotEqual
                case AutoShapeType.MathNotEqual:
                    return graphicsPath.GetMathNotEqualPath();
                //FlowChartAlternateProcess
                case AutoShapeType.FlowChartAlternateProcess:
                    return graphicsPath.GetFlowChartAlternateProcessPath();
                //FlowChartPredefinedProcess
                case AutoShapeType.FlowChartPredefinedProcess:
                    return graphicsPath.GetFlowChartPredefinedProcessPath();
                //FlowChartInternalStorage
                case AutoShapeType.FlowChartInternalStorage:
                    return graphicsPath.GetFlowChartInternalStoragePath();
                //FlowChartDocument
                case AutoShapeType.FlowChartDocument:
                    return graphicsPath.GetFlowChartDocumentPath();
                //FlowChartMultiDocument
                case AutoShapeType.FlowChartMultiDocument:
                    return graphicsPath.GetFlowChartMultiDocumentPath();
                //FlowChartPreparation
                case AutoShapeType.FlowChartPreparation:
                    return graphicsPath.GetFlowChartPreparationPath();
                //FlowChartManualInput
                case AutoShapeType.FlowChartManualInput:
                    return graphicsPath.GetFlowChartManualInputPath();
                //FlowChartManualOperation
                case AutoShapeType.FlowChartManualOperation:
                    return graphicsPath.GetFlowChartManualOperationPath();
                //FlowChartConnector
                case AutoShapeType.FlowChartConnector:
                    return graphicsPath.GetFlowChartConnectorPath();
                //FlowChartOffPageConnector
                case AutoShapeType.FlowChartOffPageConnector:
                    return graphicsPath.GetFlowChartOffPageConnectorPath();
                //FlowChartCard
                case AutoShapeType.FlowChartCard:
                    return graphicsPath.GetFlowChartCardPath();
                //FlowChartTerminator
                case AutoShapeType.FlowChartTerminator:
                    return graphicsPath.GetFlowChartTerminatorPath();
                case AutoShapeType.FlowChartPunchedTape:
                    return graphicsPath.GetFlowChartPunchedTapePath();
                //FlowChartSummingJunction
                case AutoShapeType.FlowChartSummingJunction:
                    return graphicsPath.GetFlowChartSummingJunctionPath();
                //FlowChartOr
                case AutoShapeType.FlowChartOr:
                    return graphicsPath.GetFlowChartOrPath();
                //FlowChartCollate
                case AutoShapeType.FlowChartCollate:
                    return graphicsPath.GetFlowChartCollatePath();
                //FlowChartSort
                case AutoShapeType.FlowChartSort:
                    return graphicsPath.GetFlowChartSortPath();
                //FlowChartExtract
                case AutoShapeType.FlowChartExtract:
                    return graphicsPath.GetFlowChartExtractPath();
                //FlowChartMerge
                case AutoShapeType.FlowChartMerge:
                    return graphicsPath.GetFlowChartMergePath();
                //FlowChartOnlineStorage
                case AutoShapeType.FlowChartOnlineStorage:
                    return graphicsPath.GetFlowChartOnlineStoragePath();
                //FlowChartDelay
                case AutoShapeType.FlowChartDelay:
                    return graphicsPath.GetFlowChartDelayPath();
                //FlowChartSequentialAccessStorage
                case AutoShapeType.FlowChartSequentialAccessStorage:
                    return graphicsPath.GetFlowChartSequentialAccessStoragePath();
                //FlowChartMagneticDisk
                case AutoShapeType.FlowChartMagneticDisk:
                    return graphicsPath.GetFlowChartMagneticDiskPath();
                //FlowChartDirectAccessStorage
                case AutoShapeType.FlowChartDirectAccessStorage:
                    return graphicsPath.GetFlowChartDirectAccessStoragePath();
                //FlowChartDisplay
                case AutoShapeType.FlowChartDisplay:
                    return graphicsPath.GetFlowChartDisplayPath();
                //Rectangular callount
                case AutoShapeType.RectangularCallout:
                    return graphicsPath.GetRectangularCalloutPath();
                //RoundedRectangularCallout
                case AutoShapeType.RoundedRectangularCallout:
                    return graphicsPath.GetRoundedRectangularCalloutPath();
                //OvalCallout
                case AutoShapeType.OvalCallout:
                    return graphicsPath.GetOvalCalloutPath();
                //CloudCallout
                case AutoShapeType.CloudCallout:
                    return graphicsPath.GetCloudCalloutPath();
                //LineCallout1, LineCallout1NoBorder
                case AutoShapeType.LineCallout1:
                // Each NoBorder, AccentBar or BorderAndAccentBar variant shares a getter with its
                // plain callout, so the outline returned does not differ between them here.
                case AutoShapeType.LineCallout1NoBorder:
                    return graphicsPath.GetLineCallout1Path();
                //LineCallout2, LineCallout2NoBorder
                case AutoShapeType.LineCallout2:
                case AutoShapeType.LineCallout2NoBorder:
                    return graphicsPath.GetLineCallout2Path();
                //LineCallout3, LineCallout3NoBorder
                case AutoShapeType.LineCallout3:
                case AutoShapeType.LineCallout3NoBorder:
                    return graphicsPath.GetLineCallout3Path();
                //LineCallout1AccentBar, LineCallout1BorderAndAccentBar
                case AutoShapeType.LineCallout1AccentBar:
                case AutoShapeType.LineCallout1BorderAndAccentBar:
                    return graphicsPath.GetLineCallout1AccentBarPath();
                //LineCallout2AccentBar, LineCallout2BorderAndAccentBar
                case AutoShapeType.LineCallout2AccentBar:
                case AutoShapeType.LineCallout2BorderAndAccentBar:
                    return graphicsPath.GetLineCallout2AccentBarPath();
                //LineCallout3AccentBar, LineCallout3BorderAndAccentBar
                case AutoShapeType.LineCallout3AccentBar:
                case AutoShapeType.LineCallout3BorderAndAccentBar:
                    return graphicsPath.GetLineCallout3AccentBarPath();
                //Explosion1
                case AutoShapeType.Explosion1:
                    return graphicsPath.GetExplosion1();
                //Explosion2
                case AutoShapeType.Explosion2:
                    return graphicsPath.GetExplosion2();
                //Star4Point
                case AutoShapeType.Star4Point:
                    return graphicsPath.GetStar4Point();
                //Star5Point
                case AutoShapeType.Star5Point:
                    return graphicsPath.GetStar5Point();
                //Star6Point
                case AutoShapeType.Star6Point:
                    return graphicsPath.GetStar6Point();
                //Star7Point
                case AutoShapeType.Star7Point:
                    return graphicsPath.GetStar7Point();
                //Star8Point
                case AutoShapeType.Star8Point:
                    return graphicsPath.GetStar8Point();
                //Star10Point
                case AutoShapeType.Star10Point:
                    return graphicsPath.GetStar10Point();
                //Star12Point
                case AutoShapeType.Star12Point:
                    return graphicsPath.GetStar12Point();
                //Star16Point
                case AutoShapeType.Star16Point:
                    return graphicsPath.GetStar16Point();
                //Star24Point
                case AutoShapeType.Star24Point:
                    return graphicsPath.GetStar24Point();
                //Star32Point
                case AutoShapeType.Star32Point:
                    return graphicsPath.GetStar32Point();
                //UpRibbon
                case AutoShapeType.UpRibbon:
                    return graphicsPath.GetUpRibbon();
                //DownRibbon
                case AutoShapeType.DownRibbon:
                    return graphicsPath.GetDownRibbon();
                //CurvedUpRibbon
                case AutoShapeType.CurvedUpRibbon:
                    return graphicsPath.GetCurvedUpRibbon();
                //CurvedDownRibbon
                case AutoShapeType.CurvedDownRibbon:
                    return graphicsPath.GetCurvedDownRibbon();
                //VerticalScroll
                case AutoShapeType.VerticalScroll:
                    return graphicsPath.GetVerticalScroll();
                //HorizontalScroll
                case AutoShapeType.HorizontalScroll:
                    // The horizontal scroll also yields several paths. They are drawn here in
                    // turn, each filled when a colour is found and then stroked, using the same
                    // colour fallback and last-gradient-stop rule as the smiley.
                    PdfPath[] scrollPaths = graphicsPath.GetHorizontalScroll();
                    fillColor = !shape.FillFormat.Color.IsEmpty ? shape.FillFormat.Color : !shape.FillFormat.ForeColor.IsEmpty ? shape.FillFormat.ForeColor : Color.Empty;
                    if (shape.FillFormat.FillType == FillType.FillGradient && shape.FillFormat.GradientFill != null && shape.FillFormat.GradientFill.GradientStops.Count > 0)
                    {
                        GradientStop gradientStop = shape.FillFormat.GradientFill.GradientStops[shape.FillFormat.GradientFill.GradientStops.Count - 1];
                        fillColor = gradientStop.Color;
                    }
                    foreach (PdfPath path in scrollPaths)
                    {
                        if (fillColor != Color.Empty)
                        {
                            PdfBrush brush = new PdfSolidBrush(fillColor);
                            PDFGraphics.DrawPath(brush, path);
                        }
                        PDFGraphics.DrawPath(pen, path);
                    }
                    break;
                //Wave
                case AutoShapeType.Wave:
                    return graphicsPath.GetWave();
                //DoubleWave
                case AutoShapeType.DoubleWave:
                    return graphicsPath.GetDoubleWave();
            }
            // Reached by types with no case (empty path), by the diamond (holding its four points)
            // and by the three self-drawing cases (empty path).
            return newPath;
        }
        #endregion

        #region Measures
        /// <summary>
        /// Measures the image.
        /// </summary>
        /// <param name="image">The image.</param>
        /// <returns>Measured Image</returns>
        internal SizeF MeasureImage(WPicture image)
        {
            // WidthScale and HeightScale are percentages of the picture's Size. Example: a 200 x
            // 100 picture with WidthScale 50 and HeightScale 150 measures 100 x 150.
            float width,
                height;
            width = image.Size.Width * image.WidthScale / 100;
            height = image.Size.Height * image.HeightScale / 100;
            return new SizeF(width, height);
        }

        /// <summary>
        /// Measures the picture bullet size.
        /// </summary>
        /// <param name="picture">The picture.</param>
        /// <param name="font">The font.</param>
        /// <returns></returns>
        internal SizeF MeasurePictureBulletSize(WPicture picture, Font font)
        {
            // Only the picture's aspect ratio is used from here on, not its absolute size; the
            // bullet is then sized from the font. Any font size of 4 or less is treated as 4.
            SizeF imageSize = MeasureImage(picture);
            float size =  font.Size <= 4? 4: font.Size;            
            // Both ratios are rounded to whole numbers, with halves rounded away from zero.
            // Example: a 300 x 100 picture gives a width ratio of 3 and a height ratio of
            // round(0.33) = 0, which the next lines raise to 1, so the bullet is 3 units wide for
            // every 1 unit high.
            float width = (float)Math.Round((double)(imageSize.Width / imageSize.Height), MidpointRounding.AwayFromZero);
            float height = (float)Math.Round((double)(imageSize.Height / imageSize.Width), MidpointRounding.AwayFromZero);
            // A ratio rounds to 0 when the picture is more than twice as long in the other
            // direction; clamping it to 1 keeps that side from vanishing.
            width = (width <= 0) ? 1 : width;
            height = (height <= 0) ? 1 : height;
            // At DEF_FONT_SIZE each ratio is multiplied by DEF_PICBULLET_SCALE_FACTOR. At any
            // other size the multiplier is that factor plus the difference from DEF_FONT_SIZE, so
            // each point of font size above the default adds the ratio once more to that side, and
            // each point below takes it away once.
            imageSize.Width = (size == DEF_FONT_SIZE) ? (width * DEF_PICBULLET_SCALE_FACTOR) : width * ((size - DEF_FONT_SIZE) + DEF_PICBULLET_SCALE_FACTOR);
            imageSize.Height = (size == DEF_FONT_SIZE) ? (height * DEF_PICBULLET_SCALE_FACTOR) : height * ((size -DEF_FONT_SIZE) + DEF_PICBULLET_SCALE_FACTOR);
            return imageSize;
        }

        /// <summary>
        /// Overriding MeasureString Method.
        /// </summary>
        /// <param name="text">Text should be measure.</param>
        /// <param name="font">Font of the Text.</param>
        /// <param name="format">StringFormat object</param>
        /// <returns>Measured SizeF Object.</returns>
        internal SizeF MeasureString(string text, Font font, StringFormat format)
        {
            // This short form passes no character format and a false tab-list flag to the
            // five-argument overload, which then passes false for the small-caps flag to the full
            // worker.
            return MeasureString(text, font, format, null, false);
        }

        /// <summary>
        /// Overriding MeasureString Method.
        /// </summary>
        /// <param name="text">Text should be measure.</param>
        /// <param name="font">Font of the Text.</param>
        /// <param name="format">StringFormat object</param>
        /// <param name="charFormat">WCharacterFormat object</param>
        /// <param name="isMeasureFromTabList">Characters in Italic form or not.Here It is used for Exceeded Height issue fix for Arial Unicode MS font.</param>
        /// <returns>Measured SizeF Object.</returns>
        internal SizeF MeasureString(string text, Font font, StringFormat format, WCharacterFormat charFormat, bool isMeasureFromTabList)
        {
            // Forwards with isMeasureFromSmallCapString false, so the worker applies character
            // scaling.
            return MeasureString(text, font, format, charFormat, isMeasureFromTabList, false);
        }

        /// <summary>
        /// Overriding MeasureString Method.
        /// </summary>
        /// <param name="text">Text should be measure.</param>
        /// <param name="font">Font of the Text.</param>
        /// <param name="format">StringFormat object</param>
        /// <param name="charFormat">WCharacterFormat object</param>
        /// <param name="isMeasureFromTabList">Characters in Italic form or not.Here It is used for Exceeded Height issue fix for Arial Unicode MS font.</param>
        /// <param name="isMeasureFromSmallCapString">To overcome the scaling again</param>
        /// <returns>Measured SizeF Object.</returns>
        internal SizeF MeasureString(string text, Font font, StringFormat format, WCharacterFormat charFormat, bool isMeasureFromTabList, bool isMeasureFromSmallCapString)
        {
            // Spacing and scaling stay 0 when there is no character format. The scaling step below
            // also requires charFormat to be non-null, so that 0 scale is never applied.
            float characterSpace = 0;
            float characterScale = 0;
            if (charFormat != null)
            {
                characterSpace = charFormat.CharacterSpacing;
                characterScale = charFormat.Scaling;
            }
            // Null or empty text measures as SizeF.Empty before any font or format work is done.
            if (text == null || text.Length == 0)
                return SizeF.Empty;
            //Replace Soft hyphen with Normal hyphen
            text = text.Replace(NONBREAK_HYPHEN.ToString(), "-");
            text = text.Replace(SOFT_HYPHEN.ToString(), "-");
            // With no format given, a fresh StringFormat copied from the StringFormt member is
            // used instead of the member itself.
            if (format == null)
                format = new StringFormat(StringFormt);
            // fontName is captured before the font may be replaced, and every later name check
            // uses it.
            string fontName = font.Name;
            // For Arial Unicode MS the italic flag is cleared, and a new Font with the same name,
            // size and other style flags is measured instead.
            if (fontName == "Arial Unicode MS")
            {
                FontStyle style = font.Style;
                style = style & ~FontStyle.Italic;
                font = new Font(fontName, font.Size, style);
            }
            SizeF size = SizeF.Empty;
            // Text longer than 4000 characters is cut to its first 4000, so both the measured
            // width and the character-spacing addition below cover at most 4000 characters.
            if (text.Length > 4000)
            {
                int maxString = 4000;
                text = text.Substring(0, maxString);
            }
            // AllCaps text is measured in upper case, so the width matches the capitals that will
            // be shown.
            if (charFormat != null && charFormat.AllCaps)
                text = text.ToUpper();
            //Replace Non breaking space with Space which is Arial Narrow bold
            StringBuilder sb = new StringBuilder(text);
            sb = sb.Replace(NONBREAK_HYPHEN.ToString(), "-");
            // Only a font named Arial Narrow whose style is exactly Bold, not Bold combined with
            // Italic or another flag, has its non-breaking spaces measured as ordinary spaces.
            if (fontName == "Arial Narrow" && font.Style == FontStyle.Bold)
                sb = sb.Replace(ControlChar.NonBreakingSpaceChar, ControlChar.SpaceChar);
            sb = sb.Replace(SOFT_HYPHEN.ToString(), "-");
            text = sb.ToString();
            // For subscript or superscript, width is measured with a font whose size is divided by
            // DEF_SCRIPT_FACTOR. The unreduced font is still used for height below.
            Font newFont = (charFormat != null && charFormat.SubSuperScript != SubSuperScript.None) ? new Font(fontName, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
            // Kerned text is measured in a single Graphics call with the original font, so both
            // width and height come from the full-size font, even for subscript or superscript.
            if (charFormat != null && charFormat.IsKernFont)
            {
                size = Graphics.MeasureString(text.ToString(), font, new PointF(0, 0), format);
            }
            else
            {
                // Otherwise the width comes from GraphicsBmp using the possibly reduced font. The
                // height is taken from measuring only the first character with the full font on
                // Graphics, so it is the height of one full-size character whatever the rest of
                // the string holds.
                SizeF textsize = GraphicsBmp.MeasureString(text, newFont, new PointF(0, 0), format);
                size.Width = textsize.Width;
                size.Height = Graphics.MeasureString(text[0].ToString(), font, new PointF(0, 0), format).Height;
            }
            // Small caps adjust size in place through MeasureSmallCapString, which is given the
            // possibly reduced font.
            if (charFormat != null && charFormat.SmallCaps)
                MeasureSmallCapString(text, ref size, newFont, format, charFormat);
            // Scaling is a percentage applied to width only: a width of 50 at scaling 80 becomes
            // 40, and height is untouched. It is skipped when isMeasureFromSmallCapString is true.
            if (characterScale != 100 && charFormat != null && !isMeasureFromSmallCapString)
            {
                size = new SizeF(size.Width * (characterScale / 100), size.Height);
            }
            // Character spacing is added once per character, including the last one. For example,
            // 10 characters with spacing 0.5 add 5 to the width, and negative spacing narrows it.
            if (characterSpace != 0)
                size.Width += (float)(text.Length * (characterSpace));
            // The Arial Unicode MS height replacement is skipped for tab-list measuring, for
            // complex-script runs and for text made only of spaces. When there is no character
            // format and the call is not from a tab list, it always applies to that font.
            if (!isMeasureFromTabList && (charFormat == null || (!charFormat.ComplexScript && text.Trim(' ') != "")))
            {
                //To fit exceeded line height for Arial Unicode MS font
                if (fontName == "Arial Unicode MS")
                    size.Height = GetExceededLineHeightForArialUnicodeMSFont(font, false);
            }
            return size;
        }

        internal float GetExceededLineHeightForArialUnicodeMSFont(Font font, bool isAscent)
        {
            // Works in font design units. The amount by which ascent plus descent exceeds the em
            // height is split between ascent and descent. An extra gap of 30% of ascent plus
            // descent, minus that excess, is added when it is positive. The total is converted to
            // font size units by multiplying by size divided by em height.
            float emHeight = font.FontFamily.GetEmHeight(font.Style);
            float size = font.Size;
            float scale = size / emHeight;
            float ascent = font.FontFamily.GetCellAscent(font.Style);
            float descent = font.FontFamily.GetCellDescent(font.Style);
            float lineSpacing = font.FontFamily.GetLineSpacing(font.Style);
            // Example with illustrative metrics em 2048, ascent 1800, descent 600 at size 12:
            // excess 352, halves 176 and 176, extra (int)(0.3 * 2400) - 352 = 368, ascent 1976,
            // descent 776, line spacing 3120, result 12 * 3120 / 2048, about 18.28.
            int addedAscentAndDescent = (int)(ascent + descent - emHeight);
            // Integer division puts any odd unit on the descent side: an excess of 353 gives 176
            // to ascent and 177 to descent.
            int halfExceededHeight = addedAscentAndDescent / 2;
            int exceededHeight = addedAscentAndDescent - halfExceededHeight;
            int exceededAscent = (int)(0.3 * (ascent + descent));
            exceededAscent -= addedAscentAndDescent;
            // addedAscentAndDescent is reused to hold the extra gap, which is clamped at zero when
            // negative.
            addedAscentAndDescent = (exceededAscent > 0) ? exceededAscent : 0;
            ascent = (int)(ascent + halfExceededHeight);
            descent = (int)(descent + exceededHeight);
            lineSpacing = (int)(ascent + descent + addedAscentAndDescent);
            // With isAscent the descent is removed, leaving ascent plus the extra gap. In the
            // example that is 3120 - 776 = 2344, about 13.73 at size 12.
            if (isAscent)
                lineSpacing = lineSpacing - descent;
            // The (int) cast drops any fraction of a design unit before the result is scaled by
            // size divided by em height.
            size = scale * (int)lineSpacing;
            return size;
        }

        /// <summary>
        /// Measures the string in rendering.
        /// </summary>
        /// <param name="text">The text.</param>
        /// <param name="font">The font.</param>
        /// <param name="defaultFont">The default font.</param>
        /// <param name="format">The format.</param>
        /// <param name="charFormat">The char format.</param>
        /// <returns></returns>
        internal SizeF MeasureString(string text, Font font, Font defaultFont, StringFormat format, WCharacterFormat charFormat)
        {
            // Unlike the worker above, this overload has no 4000-character cut, no AllCaps
            // uppercasing, no character scaling, no Arial Narrow space swap and no tab-list flag;
            // the measuring itself is handed to MeasureUnicodeString together with the default
            // font.
            float characterSpace = 0;
            if (charFormat != null)
                characterSpace = charFormat.CharacterSpacing;
            if (text == null || text.Length == 0)
                return SizeF.Empty;
            //Replace Soft hyphen with Normal hyphen
            text = text.Replace(NONBREAK_HYPHEN.ToString(), "-");
            text = text.Replace(SOFT_HYPHEN.ToString(), "-");
            // Here a null format is replaced by the StringFormt member itself, not by a copy.
            if (format == null)
                format = StringFormt;
            string fontName = font.Name;
            if (fontName == "Arial Unicode MS")
            {
                FontStyle style = font.Style;
                style = style & ~FontStyle.Italic;
                font = new Font(fontName, font.Size, style);
            }
            // MeasureUnicodeString receives the italic-stripped font for Arial Unicode MS, the
            // default font, the format and the character format.
            SizeF size = MeasureUnicodeString(text, font, defaultFont, format, charFormat);
            // newFont only feeds the small-caps adjustment in this overload; the main measurement
            // above is made with font.
            Font newFont = (charFormat != null && charFormat.SubSuperScript != SubSuperScript.None) ? new Font(fontName, font.Size / DEF_SCRIPT_FACTOR, font.Style) : font;
            if (charFormat != null && charFormat.SmallCaps)
                MeasureSmallCapString(text, ref size, newFont, format, charFormat);
            // Spacing is added once per character of the hyphen-replaced text, as in the other
            // worker: 4 characters at spacing 1.5 add 6.
            if (characterSpace != 0)
                size.Width += (float)(text.Length * (characterSpace));
            // This is the same Arial Unicode MS height rule as in the worker above, without the
            // tab-list exemption; fontName holds the name taken before the italic flag was
            // removed.
            if (charFormat == null || (!charFormat.ComplexScript && text.Trim(' ') != ""))
            {
                //To fit exceeded line height for Arial Unicode MS font
                if (fontName == "Arial Unicode MS")
                    size.Height = GetExceededLineHeightForArialUnicodeMSFont(font, false);
            }
            return size;
        }
        #endregion
    }
}
