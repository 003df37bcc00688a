using System;
using System.Windows.Media;
using System.Windows;
using System.Windows.Shapes;

namespace GARNEMEX.Plotting.Core.DataModel
{
    /// <summary>
    /// Define common Brushes to meet custom requirements of plotting applications
    /// </summary>
    public static class RmaBrushes
    {
        #region Fields

        /// <summary>
        /// Size in device-independent units of one hatch tile; the tile is repeated to fill the
        /// brush area.
        /// </summary>
        private const int MAX_X = 7;

        private const int MAX_Y = 7;

        #endregion Fields

        #region Methods

        /// <summary>
        /// Creates a Brush for a FillPattern.  The Color for the returned brush is the color.Color,
        /// and the Brush is modeled after the FillPattern
        /// This Brush returned are Frozen for better performance
        /// </summary>
        /// <param name="color">Color for the Brush</param>
        /// <param name="pattern">Fill pattern to use for Brush return type</param>
        /// <returns></returns>
        public static Brush CreateBrush(System.Windows.Media.Color color, FillPattern pattern)
        {
            Brush hatch = null;

            switch (pattern)
            {
                case FillPattern.Solid:
                    hatch = new SolidColorBrush(color);
                    break;
                case FillPattern.BackSlash:
                case FillPattern.ForwardSlash:
                case FillPattern.CrossHatch:
                case FillPattern.HorizontalLines:
                case FillPattern.VerticalLines:
                case FillPattern.StraightHatch:
                    // Viewport and Viewbox have the same 7 by 7 absolute size, so the path is
                    // drawn unscaled and the tile repeats every 7 units.
                    var tb = new VisualBrush(BuildPath(color, pattern));
                    tb.TileMode = TileMode.Tile;
                    tb.Viewport = new Rect(0, 0, MAX_X, MAX_Y);
                    tb.ViewportUnits = BrushMappingMode.Absolute;
                    tb.Viewbox = new System.Windows.Rect(0, 0, MAX_X, MAX_Y);
                    tb.ViewboxUnits = BrushMappingMode.Absolute;

                    hatch = tb;
                    break;
                default:
                    Console.WriteLine($"Unsupported Fill Pattern, returning solid brush: {pattern.ToString()}");
                    // Unknown patterns fall back to a solid brush; the recursive call freezes it,
                    // and the CanFreeze check below then has no further effect.
                    hatch = CreateBrush(color, FillPattern.Solid);
                    break;
            }

            // A frozen brush cannot be changed later and can be shared between threads; FillBrush
            // builds a new one on every read.
            if (hatch.CanFreeze)
                hatch.Freeze();

            return hatch;
        }

        // Buils a Path for Creating a Brush
        private static Path BuildPath(System.Windows.Media.Color color, FillPattern pattern)
        {
            Geometry pathPattern = BuildGeometryPattern(pattern);

            Path path = new Path();
            path.Stroke = new SolidColorBrush(color);
            path.Data = pathPattern;
            path.StrokeThickness = 1;

            //To get a crisp boundary along the pathPattern, choose whether or not rendered path geometry
            //should be rendered using anti-aliasing.
            //Set to aliased because anti-aliasing causes adjacent grid squares of a hatch pattern to blend together,
            //and change the hatch pattern in the plot which isn't desired.
            RenderOptions.SetEdgeMode(path, EdgeMode.Aliased);

            return path;
        }

        // Builds the geometry used in a path
        private static Geometry BuildGeometryPattern(FillPattern pattern)
        {
            PathFigureCollection figures = BuildPathFigures(pattern);

            PathGeometry drawPath = new PathGeometry { Figures = figures };

            return drawPath;
        }

        // Builds a path used for a pass in finition
        // This list of figures may be empty or contain multiple paths, depending on the pattern
        private static PathFigureCollection BuildPathFigures(FillPattern pattern)
        {
            PathFigureCollection figures = new PathFigureCollection();

            switch (pattern)
            {
                // Only one diagonal per tile; neighbouring tiles join end to end into continuous
                // diagonal lines.
                case FillPattern.BackSlash: //diagonal(top left to bottom right)
                    figures.Add(new PathFigure(new Point(0, 0), new[] { new LineSegment(new Point(MAX_X, MAX_Y), true) }, false));
                    break;
                case FillPattern.ForwardSlash: //diagonal (bottom left to top right)
                    figures.Add(new PathFigure(new Point(0, MAX_Y), new[] { new LineSegment(new Point(MAX_X, 0), true) }, false));
                    break;
                // The middle segment is not stroked, so it only moves the pen back to the top left
                // before the second diagonal.
                case FillPattern.CrossHatch: //diagonally up and down crossed
                    figures.Add(new PathFigure(new Point(0, MAX_Y), new[] {
                                                                          new LineSegment(new Point(MAX_X, 0), true),
                                                                          new LineSegment(new  Point(0, 0), false),
                                                                          new LineSegment(new Point(MAX_X, MAX_Y), true)
                    }, false));
                    break;
                case FillPattern.HorizontalLines: //horizontal
                    // Integer division: 7 / 2 is 3, so the line sits at y = 3, not at the exact
                    // centre 3.5.
                    figures.Add(new PathFigure(new Point(0, MAX_Y / 2), new[] { new LineSegment(new Point(MAX_X, MAX_Y / 2), true) }, false));
                    break;
                case FillPattern.VerticalLines: //vertical lines
                    figures.Add(new PathFigure(new Point(MAX_X / 2, 0), new[] { new LineSegment(new Point(MAX_X / 2, MAX_Y), true) }, false));
                    break;
                case FillPattern.StraightHatch:  //horizontal and vertical lines
                    // The unstroked segment moves the pen from the end of the horizontal line to
                    // the top of the vertical one, so both lines sit in one figure.
                    figures.Add(new PathFigure(new Point(0, MAX_Y / 2), new[] {
                                                                          new LineSegment(new Point(MAX_X, MAX_Y / 2), true),
                                                                          new LineSegment(new Point(MAX_X / 2, 0), false),
                                                                          new LineSegment(new Point( MAX_X /2,MAX_Y), true)
                    }, false));
                    break;
            }

            return figures;
        }
        #endregion Methods

    }
}
