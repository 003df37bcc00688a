/*
 * Defines a value type for one constrained edge between two point indices, carrying a triangle
 * index, a perimeter flag and the index it was enforced from, plus a writable vector collection
 * interface that adds indexed set, add, insert, remove and clear to the read-only one.
 */
using System.Collections.Generic;

using Geospatial.GeometricShapes;

using Utility.Progress;

namespace Geospatial.Vectors
{
    public struct ConstrainedEdge
    {
        public int PointA;
        public int PointB;
        public int Triangle;
        public bool IsPerimeter;
        public int EnforcedFromIndex;

        public ConstrainedEdge(int pA, int pB, int tri, bool isPerim, int enforceIdx)
        {
            PointA = pA;
            PointB = pB;
            this.Triangle = tri;
            IsPerimeter = isPerim;
            EnforcedFromIndex = enforceIdx;
        }

        /// <summary>
        /// Returns the two indices smaller first, so (7, 3) and (3, 7) both give (3, 7), the
        /// ordering UnconstrainEdge uses for its dictionary keys.
        /// </summary>
        public (int a, int b) SortedPointPair()
        {
            if (PointA <= PointB)
            {
                return (PointA, PointB);
            }
            else
            {
                return (PointB, PointA);
            }
        }
    }

    public interface IVectorCollection<V> : IReadOnlyVectorCollection<V>
    {
        public bool IsReadOnly { get; }

        V this[int index] { get; set; }
        /// <summary>
        /// Routes the base list's read-only indexer to the writable indexer, so implementers write
        /// one getter.
        /// </summary>
        V IReadOnlyList<V>.this[int index] { get => this[index]; }

        void Add(V item);
        void Insert(int index, V item);
        void RemoveAt(int index);
        void Clear();
    }
}
