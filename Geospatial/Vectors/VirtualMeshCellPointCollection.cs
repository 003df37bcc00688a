/*
 * Presents a mesh's cell points as a read-only list that holds no copy. Count, the indexer and
 * enumeration all read the mesh each time they are used.
 */
using System.Collections;
using System.Collections.Generic;

namespace Geospatial.Vectors
{
    public class VirtualMeshCellPointCollection
        : IReadOnlyList<Point>
    {
        private Mesh _mesh;

        /// <summary>
        /// Only the first NonVirtualCellCount cells are counted, so enumeration stops before any
        /// later cells.
        /// </summary>
        public int Count { get { return _mesh.NonVirtualCellCount; } }

        public Point this[int index] { get { return _mesh.Cells[index].Point; } }

        public VirtualMeshCellPointCollection(Mesh mesh)
        {
            _mesh = mesh;
        }

        public System.Collections.Generic.IEnumerator<Point> GetEnumerator()
        {
            return GetEnumerator_Internal();
        }
        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator_Internal();
        }

        private IEnumerator<Point> GetEnumerator_Internal()
        {
            // Count is read once, so the loop's bound stays fixed during the enumeration.
            for(int ct = Count, i = 0; i< ct; i++)
            {
                yield return _mesh.Cells[i].Point;
            }
        }
    }
}
