/*
 * Two small value types for triangle meshes: a triple of barycentric weights that blends three
 * per-corner values, and an edge record. The edge record holds the edge's two end points, the
 * triangle on each side, and the edge's slot (0 to 2) within each of those triangles. A side with
 * no triangle holds -1, and an edge whose six fields are all -1 counts as null. Equality compares
 * only the triangle and slot pairs, in either order, so point indices play no part.
 */
using System.Diagnostics;

namespace Geospatial.Vectors
{
    public readonly struct BarycentricWeights
    {
        public readonly double Weight0;
        public readonly double Weight1;
        public readonly double Weight2;

        public BarycentricWeights(double w0, double w1, double w2)
        {
            Weight0 = w0;
            Weight1 = w1;
            Weight2 = w2;
        }
        /// <summary>Weight i belongs to point i.</summary>
        public double this[int i] => i == 0 ? Weight0 : i == 1 ? Weight1 : Weight2;

        /// <summary>
        /// Weighted sum of the three corner values. When the weights sum to 1 this is the blend at
        /// the point; for example, weights (0.5, 0.25, 0.25) on 10, 20 and 40 give 5 + 5 + 10 = 20.
        /// </summary>
        public double Interpolate(double v0, double v1, double v2)
        {
            return Weight0 * v0 + Weight1 * v1 + Weight2 * v2;
        }
        public float Interpolate(float v0, float v1, float v2)
        {
            // The sum is taken in double and narrowed to float once at the end.
            return (float)(Weight0 * v0 + Weight1 * v1 + Weight2 * v2);   
        }
    }

    [DebuggerDisplay(@"{ToDebuggerDisplay()}")]
    public struct EdgeDefinition
    {
        public int ATriangleIndex;
        public int BTriangleIndex;
        public int AEdge012;
        public int BEdge012;
        public int APointIndex;
        public int BPointIndex;

        public static EdgeDefinition NullEdgeDefinition()
        {
            return new EdgeDefinition(-1, -1, -1, -1, -1, -1);
        }

        public static bool IsNull(EdgeDefinition ed)
        {
            return ed.IsNull();
        }

        public bool IsNull()
        {
            if (ATriangleIndex == -1 && BTriangleIndex == -1 && AEdge012 == -1 && BEdge012 == -1 && APointIndex == -1 && BPointIndex == -1)
                return true;
            return false;
        }

        /// <summary>
        /// Parameters come as triangle A and its slot, then triangle B and its slot, then the two
        /// points, which is not the order the fields are declared in.
        /// </summary>
        public EdgeDefinition(int aTriIdx, int e012A, int bTriIdx, int e012B, int aPointIdx, int bPointIdx)
        {
            ATriangleIndex = aTriIdx;
            BTriangleIndex = bTriIdx;
            AEdge012 = e012A;
            BEdge012 = e012B;
            APointIndex = aPointIdx;
            BPointIndex = bPointIdx;
        }

        /// <summary>
        /// A null edge also counts as external, since both of its triangle indices are -1.
        /// </summary>
        public bool IsExternal
        {
            get
            {
                return ATriangleIndex == -1 || BTriangleIndex == -1;
            }
        }

        /// <summary>
        /// Throws ArgumentException when ptIdx is neither end of the edge.
        /// </summary>
        public int OtherPoint(int ptIdx)
        {
            if (APointIndex == ptIdx)
                return BPointIndex;
            else if (BPointIndex == ptIdx)
                return APointIndex;

            throw new System.ArgumentException(ptIdx.ToString() + " doesn't belong to this edge.");
        }

        /// <summary>The triangle on the other side of the edge from t (-1 where there is none).</summary>
        public int OtherTriangle(int t)
        {
            // If t is on neither side, A's triangle is returned rather than an error.
            return t == ATriangleIndex ? BTriangleIndex : ATriangleIndex;
        }

        /// <summary>
        /// Prefers A's triangle and returns -1 only when both sides are missing.
        /// </summary>
        public int EitherDefinedTriangleIndex()
        {
            if (ATriangleIndex == -1 && BTriangleIndex == -1)
            {
                return -1;
            }
            if (ATriangleIndex == -1)
            {
                return BTriangleIndex;
            }
            else
            {
                return ATriangleIndex;
            }
        }

        public override bool Equals(object obj)
        {
            if (obj is EdgeDefinition)
            {
                var objAsEdgeDefinition = (EdgeDefinition)obj;
                // Boxed comparisons go through the same two-way rule as ==.
                return objAsEdgeDefinition == this;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// Symmetric in the two sides, as == is, so an edge and its Flip() hash alike.
        /// </summary>
        public override int GetHashCode()
        {
            return System.HashCode.Combine(ATriangleIndex, AEdge012) ^ System.HashCode.Combine(BTriangleIndex, BEdge012);
        }

        public static bool operator ==(EdgeDefinition edge1, EdgeDefinition edge2)
        {
            if (edge1.ATriangleIndex == edge2.ATriangleIndex &&
                edge1.AEdge012 == edge2.AEdge012 &&
                edge1.BTriangleIndex == edge2.BTriangleIndex &&
                edge1.BEdge012 == edge2.BEdge012)
            {
                return true;
            }

            // Matches the same edge recorded from the other triangle, so (t3 slot 1 | t7 slot 2)
            // equals (t7 slot 2 | t3 slot 1).
            if (edge1.ATriangleIndex == edge2.BTriangleIndex &&
                edge1.AEdge012 == edge2.BEdge012 &&
                edge1.BTriangleIndex == edge2.ATriangleIndex &&
                edge1.BEdge012 == edge2.AEdge012)
            {
                return true;
            }

            return false;

        }

        public static bool operator !=(EdgeDefinition eA, EdgeDefinition eB)
        {
            return !(eA == eB);
        }

        public string ToDebuggerDisplay()
        {
            // Shows only the point indices, so two distinct edges between the same points display
            // alike.
            var ret = "Point " + this.APointIndex + " to " + this.BPointIndex;
            return ret;
        }

        public EdgeDefinition Flip()
        {
            // Swaps both the sides and the point order, and the result still equals the original
            // under ==.
            return new EdgeDefinition(this.BTriangleIndex, this.BEdge012, this.ATriangleIndex, this.AEdge012, this.BPointIndex, this.APointIndex);
        }
    }
}
