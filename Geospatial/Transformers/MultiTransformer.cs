/*
 * Chains spatial transformers into one. Transform feeds each step's output into the next step in
 * list order. ReverseTransform walks the steps from last to first, calling each step's
 * ReverseTransform, so the inverse of A then B is B's inverse followed by A's.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Vectors;

namespace Geospatial.Transformers
{
    public class MultiTransformer : ISpatialTransformer
    {
        private List<ISpatialTransformer> _steps;

        public bool IsReversible
        {
            // An empty chain reports true, as All is true over no elements.
            get { return _steps.All(step => step.IsReversible); }
        }

        public MultiTransformer(IList<ISpatialTransformer> steps)
        {
            if (steps == null) { throw new ArgumentNullException("steps"); }
            // Copies the list so later changes to the caller's list do not alter the chain.
            _steps = steps.ToList();
        }

        public List<Point> Transform(IList<Point> points)
        {
            // Copying first means an empty chain returns a new list, not the caller's own list.
            var retPts = points.ToList();

            foreach (var step in _steps)
                retPts = step.Transform(retPts);

            return retPts;
        }

        public List<Point> ReverseTransform(IList<Point> points)
        {
            var retPts = points.ToList();

            for (int i = _steps.Count - 1; i >= 0; i--)
                retPts = _steps[i].ReverseTransform(retPts);

            return retPts;
        }
    }
}
