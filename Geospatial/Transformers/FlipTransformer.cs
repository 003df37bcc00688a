/*
 * Mirrors points across a horizontal line (XAxis, changing Y) or a vertical line (YAxis, changing
 * X) placed at _axisValue. Transform builds a new list, and TransformBuffer overwrites the
 * caller's list in place with the same formulas. A reflection undone by itself is the original
 * point, so the reverse methods just call the forward ones. A mirror value of zero uses plain
 * negation; any other value maps v to 2*_axisValue - v.
 */
using System;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Transformers
{
    public class FlipTransformer : ISpatialTransformer
    {
        /// <summary>
        /// Selects which coordinate is mirrored; an Axis value other than XAxis or YAxis matches
        /// neither branch, so Transform returns an empty list and TransformBuffer leaves points
        /// unchanged.
        /// </summary>
        private Axis _axis;
        /// <summary>
        /// Position of the mirror line on the other axis; 0, the default, puts it on the axis
        /// itself.
        /// </summary>
        private double _axisValue = 0;

        public bool IsReversible
        {
            // Always true: applying the same reflection twice returns every point to where it
            // started.
            get { return true; }
        }

        public FlipTransformer(Axis axis)
        {
            _axis = axis;
        }

        public FlipTransformer(Axis axis, double axisValue)
        {
            _axis = axis;
            _axisValue = axisValue;
        }

        public List<Point> Transform(IList<Point> points)
        {
            var ret = new List<Point>(points.Count);

            if (_axis == Axis.XAxis)
            {
                // With the line at zero, 2*0 - y reduces to -y, so this branch negates without the
                // multiply.
                if (_axisValue == 0)
                {
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        ret.Add(new Point(pt.X, -pt.Y));
                    }
                }
                else
                {
                    // Reflection about y = a maps y to 2a - y; with a = 3, y = 5 becomes 1, and
                    // mirroring 1 again gives 5.
                    var val = _axisValue * 2;
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        ret.Add(new Point(pt.X, val - pt.Y));
                    }
                }
            }
            else if (_axis == Axis.YAxis)
            {
                if (_axisValue == 0)
                {
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        ret.Add(new Point(-pt.X, pt.Y));
                    }
                }
                else
                {
                    // Same reflection for X about x = a; with a = -2, x = 1 becomes -5.
                    var val = _axisValue * 2;
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        ret.Add(new Point(val - pt.X, pt.Y));
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// In-place twin of Transform: each mirrored point is written back at its own index, so the
        /// list length and order are unchanged.
        /// </summary>
        public void TransformBuffer(IList<Point> points)
        {
            if (_axis == Axis.XAxis)
            {
                if (_axisValue == 0)
                {
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        points[i] = new Point(pt.X, -pt.Y);
                    }
                }
                else
                {
                    var val = _axisValue * 2;
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        points[i] = new Point(pt.X, val - pt.Y);
                    }
                }
            }
            else if (_axis == Axis.YAxis)
            {
                if (_axisValue == 0)
                {
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        points[i] = new Point(-pt.X, pt.Y);
                    }
                }
                else
                {
                    var val = _axisValue * 2;
                    for (int i = 0; i < points.Count; i++)
                    {
                        var pt = points[i];
                        points[i] = new Point(val - pt.X, pt.Y);
                    }
                }
            }
        }

        public List<Point> ReverseTransform(IList<Point> points)
        {
            // The forward mapping undoes itself, so it also serves as the inverse.
            return Transform(points);
        }

        public void ReverseTransformBuffer(IList<Point> points)
        {
            TransformBuffer(points);
        }
    }
}
