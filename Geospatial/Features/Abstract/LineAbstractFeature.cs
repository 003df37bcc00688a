/*
 * Base for features made of several lines of one polyline type, kept in a list copied from the
 * input sequence; subclasses supply cloning through CloneInternal, which the generic clone path
 * returns.
 */
using Geospatial.Vectors;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Features.Abstract
{
    public abstract class LineAbstractFeature<T> : Feature where T : Polyline
    {
        protected List<T> _lines;

        protected LineAbstractFeature(IEnumerable<T> lines) {
            _lines = lines.ToList();
        }

        public override Extent ComputeExtent() {
            // With no lines there is no extent to combine.
            if (_lines.Count == 0) return Extent.NullExtent;

            _lines[0].ComputeExtent();
            for (int n = 1; n < _lines.Count; ++n) {
                var poly = _lines[n];
            }
            throw new System.NotImplementedException();
        }

        protected abstract LineAbstractFeature<T> CloneInternal();
        protected override Feature CloneGeneric() => CloneInternal();
    }
}
