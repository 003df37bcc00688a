/*
 * Rotates points about a fixed origin by an angle held in radians, counter-clockwise positive.
 * Degrees are converted on construction, and a clockwise request is stored negated. Transform
 * rotates by the stored angle and ReverseTransform by its negative. The Memory overload copies the
 * rotated points into a caller-supplied buffer.
 */
using System;
using System.Collections.Generic;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;

namespace Geospatial.Transformers
{
    public class RotateTransformer : ISpatialTransformer
    {
        /// <summary>
        /// Multiplier from degrees to radians, equal to π/180.
        /// </summary>
        private const double DEG_TO_RAD = 0.017453292519943295d;

        private Point _origin;
        private readonly double _rotationAngle;

        public bool IsReversible
        {
            get { return true; }
        }

        public RotateTransformer(Point origin, double angle, RotationUnits units, Orientation rotationOrientation)
        {
            _origin = origin;

            if (units == RotationUnits.Degrees)
            {
                this._rotationAngle = angle * DEG_TO_RAD;
            }
            else
            {
                this._rotationAngle = angle;
            }

            // The rotation formula below turns counter-clockwise when Y increases upward, so
            // clockwise is expressed as a negative angle.
            if (rotationOrientation == Orientation.Clockwise)
                _rotationAngle = -_rotationAngle; //flip it for this coordinate system
        }

        public List<Point> Transform(IList<Point> points)
        {
            return RotatePoints(points, _origin, _rotationAngle);
        }

        public List<Point> ReverseTransform(IList<Point> points)
        {
            return RotatePoints(points, _origin, -_rotationAngle);
        }

        public void Transform(Memory<Point> points, Memory<Point> transformed)
        {
            // Copies points to an array, rotates them, then copies the result into transformed;
            // transformed must be at least as long as points, or CopyTo throws.
            RotatePoints(points.ToArray(), _origin, _rotationAngle).ToArray().CopyTo(transformed);
        }

        /// <summary>
        /// Moves each point so the origin sits at zero, applies the 2x2 rotation matrix, then moves
        /// it back. With origin (1,1), point (2,1) and angle π/2, px = 1 and py = 0 turn into
        /// (0,1), giving (1,2).
        /// </summary>
        private static List<Point> RotatePoints(IList<Point> points, Point origin, double angle)
        {
            var ret = new List<Point>(points.Count);

            // Sine and cosine are computed once per call, not per point.
            var sin = System.Math.Sin(angle);
            var cos = System.Math.Cos(angle);

            for (int i = 0; i < points.Count; i++)
            {
                var pt = points[i];
                var px = pt.X - origin.X;
                var py = pt.Y - origin.Y;

                var p2x = px * cos - py * sin;
                var p2y = px * sin + py * cos;

                ret.Add(new Point(p2x + origin.X, p2y + origin.Y));
            }
            return ret;
        }
    }
}
