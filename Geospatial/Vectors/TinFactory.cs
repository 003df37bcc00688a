/*
 * Base for TIN builders, holding the Tin being built, its triangulation parameters and normalized
 * offset, and a stack of free triangle slots. AddTriangle fills a popped slot when one is free and
 * appends otherwise, so deleted slots are reused before the list grows.
 */
using System.Collections.Generic;
using Geospatial;
using Utility.Progress;


namespace Geospatial.Vectors
{
    public abstract class TinFactory
    {
        protected Vector _normalizedOffset;
        protected Tin _tin;


        /// <summary>
        /// Indices of triangle slots available for reuse; the most recently pushed slot is reused
        /// first.
        /// </summary>
        protected System.Collections.Generic.Stack<int> _deletedTrianglesStack;

        public TriangulationParameters TriangulationParameters { get; set; }

        public Vector ActualNormalizedOffset => _normalizedOffset;


        public Tin Tin => _tin;


        public bool HasZ => _tin.HasZ;
        public bool HasM => _tin.HasM;


        /// <summary>
        /// A null parameter set is replaced by defaults, so TriangulationParameters is non-null
        /// after construction.
        /// </summary>
        protected TinFactory(TriangulationParameters tparams = null)
        {
            if (tparams == null)
                tparams = new TriangulationParameters();

            TriangulationParameters = tparams;

            _deletedTrianglesStack = new System.Collections.Generic.Stack<int>();
        }

        /// <summary>
        /// Returns the new triangle's index: a popped free slot is overwritten in place; otherwise
        /// the definition is appended at index TriangleCount.
        /// </summary>
        protected int AddTriangle(int p0, int p1, int p2, int at0, int at1, int at2)
        {
            var triDef = new TriangleDefinition(p0, p1, p2, at0, at1, at2);

            int triIndex;
            if (_deletedTrianglesStack.Count > 0)
            {
                triIndex = _deletedTrianglesStack.Pop();
                _tin.TriangleDefinition[triIndex] = triDef;
            }
            else
            {
                triIndex = _tin.TriangleCount;
                _tin.TriangleDefinition.Add(triDef);
            }

            return triIndex;
        }

        /// <summary>
        /// A triangle whose only known neighbour is the one across p0→p1.
        /// </summary>
        protected int AddTriangle(int p0, int p1, int p2, int at0)
        {
            return AddTriangle(p0, p1, p2, at0, -1, -1);
        }

        /// <summary>
        /// Sets the perimeter flag when isPerimeter is true and the breakline flag otherwise, so
        /// every call sets one of the two.
        /// </summary>
        protected void SetEdgeType(int t, int pA, int pB, bool isPerimeter)
        {
            if (isPerimeter)
            {
                this._tin.SetEdgeFlags(t, pA, pB, isPerimeter: true);
            }
            else
            {
                this._tin.SetEdgeFlags(t, pA, pB, isBreakline: true);
            }
        }

        /// <summary>
        /// Reads the definition, marks it deleted, and writes it back into the list.
        /// </summary>
        protected void MarkDeleted(int t)
        {
            var td = this._tin.TriangleDefinition[t];
            td.MarkDeleted();
            this._tin.TriangleDefinition[t] = td;
        }


        /// <summary>
        /// Exact coordinate comparison with no tolerance, so nearly aligned points do not count as
        /// colinear.
        /// </summary>
        static protected bool IsXColinear(Point p1, Point p2, Point p3)
        {
            return (p1.X == p2.X && p2.X == p3.X);
        }

        static protected bool IsYColinear(Point p1, Point p2, Point p3)
        {
            return (p1.Y == p2.Y && p2.Y == p3.Y);
        }
    }


}
