using System;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Transformers
{
    /// <summary>
    /// Scales each point's distance from the origin: p' = origin + (p - origin)·strength. Origin
    /// (0,0), strength 2 moves (3,4) to (6,8).
    /// </summary>
    public class MagneticTransformer : ISpatialTransformer
    {
        private Point _origin = new Point(0, 0);
        private double _strength = 1; //1 = no change, 2 = double the distance, 0.5 = half the distance.

        public bool IsReversible
        {
            get { return true; }
        }

        public MagneticTransformer(Point origin, double strength)
        {
            _origin = origin;
            _strength = strength;
        }

        public List<Point> Transform(IList<Point> points)
        {
            return TransformInternal(points, _strength);
        }

        public List<Point> ReverseTransform(IList<Point> points)
        {
            // Reverse uses 1/strength. Strength 0 maps every point onto the origin, and 1/0 makes
            // the reverse factor infinite.
            return TransformInternal(points, 1.0 / _strength);
        }

        private List<Point> TransformInternal(IList<Point> points, double stren)
        {
            var ret = new List<Point>(points.Count);
            for (int i = 0; i < points.Count; i++)
            {
                var pt = points[i];
                var vec = _origin.To(pt); // the translation vector
                vec = vec.Ratio(stren); //scale the translation vector by the selected amount
                ret.Add(_origin.Translate(vec)); //translate from the selected origin, by the vector.
            }
            return ret;
        }

        public void TransformBuffer(IList<Point> points)
        {
            TransformSelfInternal(points, _strength);
        }

        public void ReverseTransformBuffer(IList<Point> points)
        {
            TransformSelfInternal(points, 1.0 / _strength);
        }

        /// <summary>
        /// Writes into the caller's list in place; the list must allow setting by index.
        /// </summary>
        private void TransformSelfInternal(IList<Point> points, double stren)
        {
            for (int i = 0; i < points.Count; i++)
            {
                var pt = points[i];
                var vec = _origin.To(pt); // the translation vector
                vec = vec.Ratio(stren); //scale the translation vector by the selected amount
                points[i] = _origin.Translate(vec); //translate from the selected origin, by the vector.
            }
        }
    }
}
