/*
 * Reverses the order of a point sequence without changing any coordinate. Reversing twice restores
 * the order, so the reverse methods repeat the forward ones: the list method returns a new list
 * and the buffer method swaps in place.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Transformers
{
    public class ReverseTransformer : ISpatialTransformer
    {
        public bool IsReversible
        {
            get { return true; }
        }

        public ReverseTransformer()
        {
        }

        public List<Point> Transform(IList<Point> points)
        {
            // points is typed as IList, so this is Enumerable.Reverse, which leaves the input
            // untouched and yields a new list.
            return points.Reverse().ToList();
        }

        public void TransformBuffer(IList<Point> points)
        {
            // Swaps mirrored pairs up to the middle. A count of 5 gives mid 2, swapping 0 with 4
            // and 1 with 3 while index 2 stays put; a count of 0 or 1 swaps nothing.
            var mid = (int)Math.Floor(points.Count / 2f);
            for (int i = 0; i < mid; i++)
            {
                var temp = points[i];
                var cat = points.Count - i - 1;
                points[i] = points[cat];
                points[cat] = temp;
            }
        }

        public List<Point> ReverseTransform(IList<Point> points)
        {
            return points.Reverse().ToList();
        }

        public void ReverseTransformBuffer(IList<Point> points)
        {
            TransformBuffer(points);
        }
    }
}
