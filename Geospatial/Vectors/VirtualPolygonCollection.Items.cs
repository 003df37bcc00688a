using System;
using System.Collections.Generic;

namespace Geospatial.Vectors {
    /// <summary>
    /// Item access for VirtualPolygonCollection: it holds no polygons (Count is 0), so the indexer
    /// rejects every index and enumeration yields nothing.
    /// </summary>
    public partial class VirtualPolygonCollection {
        public Polygon this[int index] => throw new ArgumentOutOfRangeException(nameof(index));

        private IEnumerator<Polygon> GetEnumerator_Internal() {
            for (int i = 0; i < Count; i++) yield return this[i];
        }
    }
}
