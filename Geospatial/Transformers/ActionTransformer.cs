/*
 * Wraps caller-supplied delegates as a spatial transformer. Transform and TransformBuffer run the
 * forward delegate, and the reverse methods run the optional reverse delegate. IsReversible
 * depends only on whether a reverse delegate was supplied. The buffer methods call the same
 * delegate as the list methods, then copy its returned list back into the caller's list index by
 * index.
 */
using System;
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Transformers
{
    public class ActionTransformer : ISpatialTransformer
    {
        private Func<IList<Point>, List<Point>> _transformAction;
        private Func<IList<Point>, List<Point>> _reverseAction;

       public bool IsReversible
        {
            // Reversibility is decided at construction and cannot change, because only the
            // two-delegate constructor sets _reverseAction.
            get { return (_reverseAction != null); }
        }

        public ActionTransformer(Func<IList<Point>, List<Point>> transformAction)
        {
            _transformAction = transformAction;
        }

        public ActionTransformer(Func<IList<Point>, List<Point>> transformAction, Func<IList<Point>, List<Point>> reverseAction)
        {
            _transformAction = transformAction;
            _reverseAction = reverseAction;
        }

        public List<Point> ReverseTransform(IList<Point> points)
        {
            // Without a reverse delegate this returns null rather than throwing;
            // ReverseTransformBuffer throws NotSupportedException in the same case.
            return (_reverseAction == null) ? null : _reverseAction.Invoke(points);
        }

        public List<Point> Transform(IList<Point> points)
        {
            return _transformAction.Invoke(points);
        }

        public void TransformBuffer(IList<Point> points)
        {
            var result = _transformAction.Invoke(points);

            // Overwrites only the first result.Count entries, so points must hold at least that
            // many items; any entries past result.Count keep their old values.
            for (int i = 0; i < result.Count; i++)
            {
                points[i] = result[i];
            }
        }

        public void ReverseTransformBuffer(IList<Point> points)
        {
            if (_reverseAction == null) { throw new NotSupportedException("No reversible action provided."); };
            // The delegate sees the list before any entry is overwritten, because the copy loop
            // runs only after it returns.
            var result = _reverseAction.Invoke(points);

            for (int i = 0; i < result.Count; i++)
            {
                points[i] = result[i];
            }
        }
    }
}
