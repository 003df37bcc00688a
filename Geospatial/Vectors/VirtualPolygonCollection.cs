/*
 * Presents polygons as a read-only list whose Count is always zero; the generic and non-generic
 * enumerators both delegate to GetEnumerator_Internal.
 */
using System.Collections.Generic;

namespace Geospatial.Vectors {
    public partial class VirtualPolygonCollection : IReadOnlyList<Polygon> {
        public int Count => 0;
        public VirtualPolygonCollection() {

        }
        public IEnumerator<Polygon> GetEnumerator() {
            return this.GetEnumerator_Internal();
        }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() {
            return this.GetEnumerator_Internal();
        }
    }
}
