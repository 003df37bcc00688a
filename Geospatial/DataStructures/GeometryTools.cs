/*
 * Stateless planar geometry helpers: point distance, square-versus-circle containment and overlap
 * tests, unit stepping along a segment, and the overlap area of two axis-aligned rectangles.
 */
namespace Geospatial.DataStructures
{
    using Geospatial.Vectors;
    using System;
    using System.Collections.Generic;

    public static class GeometryTools
    {
        public static double EuclideanDistance(Point pt1, Point pt2)
        {
            return Math.Sqrt(Math.Pow(pt1.X - pt2.X, 2) + Math.Pow(pt1.Y - pt2.Y, 2));
        }

        /// <summary>
        /// Compares the square's corner farthest from the circle center against the radius, and a
        /// corner exactly on the circle counts as inside. Example: circle at (0,0) with radius 2
        /// and square at (0,0) with side 2 give deltaX = deltaY = 1, and 4 &gt;= 2 returns true.
        /// </summary>
        public static bool CheckIfSquareIsCompletelyInsideCircle(Point circleCenter, double radius, Point squareCenter, double squareSideLen)
        {
            double maxX = squareCenter.X + squareSideLen / 2;
            double minY = squareCenter.Y - squareSideLen / 2;
            double minX = squareCenter.X - squareSideLen / 2;
            double maxY = squareCenter.Y + squareSideLen / 2;

            var deltaX = Math.Max(circleCenter.X - minX, maxX - circleCenter.X);
            var deltaY = Math.Max(maxY - circleCenter.Y, circleCenter.Y - minY);
            return radius * radius >= deltaX * deltaX + deltaY * deltaY;
        }

        /// <summary>
        /// Works on center offsets: being too far on either axis means no contact, a center inside
        /// the square's band on either axis means contact, and otherwise the nearest corner
        /// decides. Example: square at (0,0) with side 2 and circle at (2,2) with radius 1 pass the
        /// first two tests, but the corner check gives 1 + 1 &lt;= 1, so false.
        /// </summary>
        public static bool CheckIfSquareAndCircleInteresct(Point circleCenter, double circleRadius, Point squareCenter,
            double squareSideLen)
        {
            double xd = Math.Abs(circleCenter.X - squareCenter.X);
            double yd = Math.Abs(circleCenter.Y - squareCenter.Y);
            if (xd > squareSideLen / 2 + circleRadius)
            {
                return false;
            }

            if (yd > squareSideLen / 2 + circleRadius)
            {
                return false;
            }

            if (xd <= squareSideLen / 2)
            {
                return true;
            }

            if (yd <= squareSideLen / 2)
            {
                return true;
            }

            return Math.Pow(xd - squareSideLen / 2, 2) + Math.Pow(yd - squareSideLen / 2, 2) <=
                   Math.Pow(circleRadius, 2);
        }

        /// <summary>
        /// Steps one unit along the longer axis from end to end, using an error term to decide when
        /// the other coordinate moves. Example: (0,0) to (3,1) yields (0,0), (1,0), (2,1), (3,1).
        /// </summary>
        public static List<Point> GetPointsOnLine(double x0, double y0, double x1, double y1)
        {
            var ret = new List<Point>();

            // Swapping axes when steep keeps one point per unit along the longer extent, so the
            // line has no gaps; the coordinates are swapped back when each point is added.
            bool steep = Math.Abs(y1 - y0) > Math.Abs(x1 - x0);
            if (steep)
            {
                double t = x0;
                x0 = y0;
                y0 = t;

                t = x1;
                x1 = y1;
                y1 = t;
            }

            if (x0 > x1)
            {
                double t = x0;
                x0 = x1;
                x1 = t;

                t = y0;
                y0 = y1;
                y1 = t;
            }

            double dx = x1 - x0;
            double dy = Math.Abs(y1 - y0);

            double error = dx / 2.0f;
            int ystep = (y0 < y1) ? 1 : -1;
            double y = y0;

            for (double x = x0; x <= x1; x++)
            {
                ret.Add(new Point((steep ? y : x), (steep ? x : y)));

                error -= dy;
                if (error < 0)
                {
                    y += ystep;
                    error += dx;
                }
            }

            return ret;
        }

        /// <summary>
        /// Zero is returned when the rectangles are disjoint or only share an edge. Example:
        /// (0,0)-(2,2) and (1,1)-(3,3) overlap in a 1 by 1 area.
        /// </summary>
        public static double GetAreaOfIntersectingRectangles(double xBottomLeftRect1, double yBottomLeftRect1, double xTopRightRect1, double yTopRightRect1,
            double xBottomLeftRect2, double yBottomLeftRect2, double xTopRightRect2, double yTopRightRect2)
        {
            var minX = Math.Max(xBottomLeftRect1, xBottomLeftRect2);
            var maxX = Math.Min(xTopRightRect1, xTopRightRect2);
            var minY = Math.Max(yBottomLeftRect1, yBottomLeftRect2);
            var maxY = Math.Min(yTopRightRect1, yTopRightRect2);
            if (minX < maxX && minY < maxY)
            {
                return (maxX - minX) * (maxY - minY);
            }

            return 0;
        }
    }
}
