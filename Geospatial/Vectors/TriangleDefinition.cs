/*
 * Describes one triangle of a triangulation by reference: three vertex indices into a shared point
 * list, three neighbour triangle indices, and a flags word with a deleted mark plus breakline and
 * perimeter marks for each edge. Edge k runs from pk to the next vertex (edge 0 = p0–p1, edge 1 =
 * p1–p2, edge 2 = p2–p0), and atK is the neighbour across edge K. The methods translate between
 * global point indices, positions 0–2, edge numbers and neighbours. They also walk around a vertex
 * from triangle to triangle and copy edge marks from one triangle to another. Because this is a
 * struct, changing a copy does not update the element it came from; mutating calls must reach the
 * stored element itself.
 */
using System;

namespace Geospatial.Vectors
{
    [System.Diagnostics.DebuggerDisplay("{p0},{p1},{p2}")]
    public struct TriangleDefinition
    {
        /// <summary>
        /// Global point indices. They are readonly, so a triangle's vertices cannot change after
        /// construction; only its neighbours and flags can.
        /// </summary>
        public readonly int p0;
        public readonly int p1;
        public readonly int p2;
        /// <summary>
        /// Index of the neighbour triangle across edge 0 (p0–p1), edge 1 (p1–p2) or edge 2 (p2–p0),
        /// or -1 when none is recorded.
        /// </summary>
        public int at0;
        public int at1;
        public int at2;
        
        // flags
        private TriangleFlags _flags;
        /// <summary>
        /// Read-only view of the whole flags word. SetFlags replaces it, while the edge setters and
        /// IsDeleted change single bits.
        /// </summary>
        public TriangleFlags Flags
        {
            get => _flags;
        }

        /// <summary>
        /// Create triangle with point index, and initial adjacency index values
        /// </summary>
        /// <param name="p0"></param>
        /// <param name="p1"></param>
        /// <param name="p2"></param>
        /// <param name="at0"></param>
        /// <param name="at1"></param>
        /// <param name="at2"></param>
        public TriangleDefinition(int p0, int p1, int p2, int at0, int at1, int at2)
        {
            this.p0 = p0;
            this.p1 = p1;
            this.p2 = p2;
            this.at0 = at0;
            this.at1 = at1;
            this.at2 = at2;
            _flags = TriangleFlags.None;
        }

        /// <summary>
        /// A triangle on the given points with no neighbours yet (every atN is -1).
        /// </summary>
        public TriangleDefinition(int p0, int p1, int p2) : this(p0, p1, p2, -1, -1, -1)
        {
        }

        /// <summary>
        /// Takes a ready flags word, for example one copied from another triangle's Flags.
        /// </summary>
        public TriangleDefinition(int p0, int p1, int p2, int at0, int at1, int at2, TriangleFlags flags)
        {
            this.p0 = p0;
            this.p1 = p1;
            this.p2 = p2;
            this.at0 = at0;
            this.at1 = at1;
            this.at2 = at2;
            _flags = flags;
        }

        /// <summary>
        /// Maps the bool onto the Deleted flag and leaves every edge mark clear.
        /// </summary>
        public TriangleDefinition(int p0, int p1, int p2, int at0, int at1, int at2, bool isDeleted)
            : this(p0, p1, p2, at0, at1, at2, isDeleted ? TriangleFlags.Deleted : TriangleFlags.None)
        {
        }

        /// <summary>
        /// Scans at0, at1 and at2 in that order and rewrites only the first slot holding fromIdx.
        /// With fromIdx -1 and several open edges, the lowest-numbered open edge is the one
        /// replaced. Throws when no slot matches.
        /// </summary>
        public void ChangeAdjacentTriangle(int fromIdx, int toIdx)
        {
            if (at0 == fromIdx)
                at0 = toIdx;
            else if (at1 == fromIdx)
                at1 = toIdx;
            else if (at2 == fromIdx)
                at2 = toIdx;
            else throw new ArgumentException("Triangle " + fromIdx + " does not exist as an adjacent triangle.");
        }

        /// <summary>
        /// Returns the neighbour for edge number 0–2; any other value throws.
        /// </summary>
        public int AdjacentTriangleIdx(int at012)
        {
            if (at012 == 0)
                return at0;
            else if (at012 == 1)
                return at1;
            else if (at012 == 2)
                return at2;
            else throw new ArgumentException("at012");
        }

        /// <summary>
        /// Returns the vertex at position 0–2; any other value throws.
        /// </summary>
        public int AdjacentPointIdx(int pt012)
        {
            if (pt012 == 0)
                return p0;
            else if (pt012 == 1)
                return p1;
            else if (pt012 == 2)
                return p2;
            else throw new ArgumentException("pt012");
        }

        /// <summary>
        /// Retrieve the idx of the triangle adjacent across the edge bounded by two given points
        /// </summary>
        /// <param name="ptAIdx"></param>
        /// <param name="ptBIdx"></param>
        /// <returns></returns>
        public int AdjacentTriangleIdx(int ptAIdx, int ptBIdx)
        {
            // Point order does not matter. A pair that is neither edge 0 nor edge 1 returns at2
            // without a check, so callers must pass the two vertices of an actual edge.
            if ((p0 == ptAIdx && p1 == ptBIdx) || (p1 == ptAIdx && p0 == ptBIdx))
                return at0;
            else if ((p1 == ptAIdx && p2 == ptBIdx) || (p2 == ptAIdx && p1 == ptBIdx))
                return at1;
            else
                return at2;
        }

        /// <summary>
        /// Set the idx of the triangle adjacent across the edge bounded by two given points
        /// </summary>
        /// <param name="ptAIdx"></param>
        /// <param name="ptBIdx"></param>
        /// <param name="adjTriIdx"></param>
        public void SetAdjacentTriangle(int ptAIdx, int ptBIdx, int adjTriIdx)
        {
            // Uses the same edge matching as AdjacentTriangleIdx(ptA, ptB), including the fallback
            // to edge 2.
            if ((p0 == ptAIdx && p1 == ptBIdx) || (p1 == ptAIdx && p0 == ptBIdx))
                at0 = adjTriIdx;
            else if ((p1 == ptAIdx && p2 == ptBIdx) || (p2 == ptAIdx && p1 == ptBIdx))
                at1 = adjTriIdx;
            else
                at2 = adjTriIdx;
        }

        #region Flags

        public bool IsDeleted
        {
            get => (_flags & TriangleFlags.Deleted) > 0;
            // Sets or clears only the Deleted bit; edge marks are kept.
            set => _flags = value ? _flags | TriangleFlags.Deleted : _flags & ~TriangleFlags.Deleted;
        }

        public void MarkDeleted()
        {
            _flags |= TriangleFlags.Deleted;
        }

        public void SetFlags(TriangleFlags flags)
        {
            // Overwrites every bit, edge marks and Deleted alike.
            _flags = flags;
        }

        /// <summary>
        /// Only adds flags, never clears them. A -1 in toMyEk skips edge k; any other value copies
        /// the breakline and perimeter marks of fromTd's edge toMyEk onto edge k here. A deleted source always
        /// marks this triangle deleted.
        /// </summary>
        public void ImportFlags(TriangleDefinition fromTd, int toMyE0, int toMyE1, int toMyE2)
        {
            if (fromTd.IsDeleted)
                MarkDeleted();
            if (toMyE0 != -1)
            {
                // A mark that is false on the source leaves this triangle's mark as it was.
                if (fromTd.IsEdgeBreakline(toMyE0))
                    SetEdgeIsBreakline(0, true);
                if (fromTd.IsEdgePerimeter(toMyE0))
                    SetEdgeIsPerimeter(0, true);
            }
            if (toMyE1 != -1)
            {
                if (fromTd.IsEdgeBreakline(toMyE1))
                    SetEdgeIsBreakline(1, true);
                if (fromTd.IsEdgePerimeter(toMyE1))
                    SetEdgeIsPerimeter(1, true);
            }
            if (toMyE2 != -1)
            {
                if (fromTd.IsEdgeBreakline(toMyE2))
                    SetEdgeIsBreakline(2, true);
                if (fromTd.IsEdgePerimeter(toMyE2))
                    SetEdgeIsPerimeter(2, true);
            }
        }

        public void ImportFlags(TriangleDefinition fromTd)
        {
            // determine edges
            int toMyE0 = fromTd.TryGetEdge012(p0, p1);
            int toMyE1 = fromTd.TryGetEdge012(p1, p2);
            int toMyE2 = fromTd.TryGetEdge012(p2, p0);
            // TryGetEdge012 gives -1 for an edge fromTd does not share, so the other overload
            // skips that edge. Example: this (5,7,9) importing from (7,5,12) matches edge 5–7 to
            // its edge 0, so toMyE0 = 0 and the other two are -1.
            ImportFlags(fromTd, toMyE0, toMyE1, toMyE2);
        }

        public void ImportEdge(TriangleDefinition fromTd, int pA, int pB)
        {
            // For an edge both triangles share with the same endpoints.
            ImportEdge(fromTd, pA, pB, pA, pB);
        }

        public void ImportEdge(TriangleDefinition fromTd, int fromPA, int fromPB, int toPA, int toPB)
        {
            // get edge idx
            int oldEdgeIdx = fromTd.GetEdge012(fromPA, fromPB);
            // GetEdge012 does not check that the points form an edge; any other pair maps to edge
            // 2.
            int newEdgeIdx = GetEdge012(toPA, toPB);

            // copy flags
            SetEdgeIsBreakline(newEdgeIdx, fromTd.IsEdgeBreakline(oldEdgeIdx));
            // Both marks are copied as they are, false included, so unlike ImportFlags this can
            // clear marks the target edge already had.
            SetEdgeIsPerimeter(newEdgeIdx, fromTd.IsEdgePerimeter(oldEdgeIdx));
        }

        /// <summary>
        /// Edge numbers other than 0 and 1 act as edge 2. The other flag bits are unchanged.
        /// </summary>
        public void SetEdgeIsPerimeter(int e012, bool value)
        {
            if (value)
            {
                if (e012 == 0)
                    _flags |= TriangleFlags.E0Perim;
                else if (e012 == 1)
                    _flags |= TriangleFlags.E1Perim;
                else _flags |= TriangleFlags.E2Perim;
            }
            else // remove the flags
            {
                if (e012 == 0)
                    _flags &= ~TriangleFlags.E0Perim;
                else if (e012 == 1)
                    _flags &= ~TriangleFlags.E1Perim;
                else _flags &= ~TriangleFlags.E2Perim;
            }
        }

        /// <summary>
        /// Same bit handling as SetEdgeIsPerimeter, applied to the breakline bits.
        /// </summary>
        public void SetEdgeIsBreakline(int e012, bool value)
        {
            if (value)
            {
                if (e012 == 0)
                    _flags |= TriangleFlags.E0Break;
                else if (e012 == 1)
                    _flags |= TriangleFlags.E1Break;
                else _flags |= TriangleFlags.E2Break;
            }
            else // remove the flags
            {
                if (e012 == 0)
                    _flags &= ~TriangleFlags.E0Break;
                else if (e012 == 1)
                    _flags &= ~TriangleFlags.E1Break;
                else _flags &= ~TriangleFlags.E2Break;
            }
        }

        /// <summary>
        /// Is triangle edge a breakline
        /// </summary>
        /// <param name="e012">Triangle edge idx</param>
        /// <returns>Is breakline</returns>
        public bool IsEdgeBreakline(int e012)
        {
            // Values other than 0 or 1 read edge 2.
            if (e012 == 0)
                return IsEdge0Breakline;
            else if (e012 == 1)
                return IsEdge1Breakline;
            else return IsEdge2Breakline;
        }

        /// <summary>
        /// Is triangle edge a perimeter
        /// </summary>
        /// <param name="e012">Triangle edge idx</param>
        /// <returns>Is perimeter</returns>
        public bool IsEdgePerimeter(int e012)
        {
            if (e012 == 0)
                return IsEdge0Perimeter;
            else if (e012 == 1)
                return IsEdge1Perimeter;
            else return IsEdge2Perimeter;
        }

        /// <summary>
        /// Get triangle edge, that point index references as not an end points.
        /// </summary>
        /// <param name="ptIdx"></param>
        /// <returns></returns>
        public int OppositeE012FromPoint(int ptIdx)
        {
            // The edge missing p0 is edge 1, the one missing p1 is edge 2, and the one missing p2
            // is edge 0. Throws for a point that is not a vertex.
            if (ptIdx == p0)
                return 1;
            else if (ptIdx == p1)
                return 2;
            else if (ptIdx == p2)
                return 0;
            else throw new Exception("Bad Point index parameter");
        }

        /// <summary>
        /// The neighbour across the edge that does not touch the given vertex (a global point
        /// index), e.g. p0 gives at1.
        /// </summary>
        public int AdjacentTriangleOppositePoint_GlobalIndex(int ptIdx)
        {
            return AdjacentTriangleIdx(OppositeE012FromPoint(ptIdx));
        }

        /// <summary>
        /// The position (0, 1 or 2) of a global point index within this triangle, or -1 when the
        /// point is not one of its vertices.
        /// </summary>
        public int Point012ByGlobalIdx(int ptIdx)
        {
            if (ptIdx == p0) return 0;
            if (ptIdx == p1) return 1;
            if (ptIdx == p2) return 2;
            return -1;
        }

        public bool IsEdge0Breakline
        {
            // Each edge mark is one bit of _flags; a non-zero masked value means the mark is set.
            get => (_flags & TriangleFlags.E0Break) > 0;
        }

        public bool IsEdge1Breakline
        {
            get => (_flags & TriangleFlags.E1Break) > 0;
        }

        public bool IsEdge2Breakline
        {
            get => (_flags & TriangleFlags.E2Break) > 0;
        }

        public bool IsEdge0Perimeter
        {
            get => (_flags & TriangleFlags.E0Perim) > 0;
        }

        public bool IsEdge1Perimeter
        {
            get => (_flags & TriangleFlags.E1Perim) > 0;
        }

        public bool IsEdge2Perimeter
        {
            get => (_flags & TriangleFlags.E2Perim) > 0;
        }

        public bool IsAnyEdgePerimeter
        {
            get => (_flags & (TriangleFlags.E0Perim | TriangleFlags.E1Perim | TriangleFlags.E2Perim)) > 0;
        }

        public bool IsAnyEdgeBreakline
        {
            get => (_flags & (TriangleFlags.E0Break | TriangleFlags.E1Break | TriangleFlags.E2Break)) > 0;
        }

        public bool IsAnyEdgePerimOrBreakline
        {
            // True if any of the six edge bits is set; the Deleted bit is not in the mask.
            get => (_flags & (TriangleFlags.E0Break | TriangleFlags.E1Break | TriangleFlags.E2Break | TriangleFlags.E0Perim | TriangleFlags.E1Perim | TriangleFlags.E2Perim)) > 0;
        }

        #endregion Flags

        #region triangulation

        /// <summary>
        /// Returns the vertex before ptIdx in p0 → p1 → p2 → p0 order, so p0 gives p2; the
        /// counter-clockwise version returns the vertex after. Both throw for a point that is not a
        /// vertex.
        /// </summary>
        public int GetClockwisePointWithinTriangle(int ptIdx)
        {
            if (ptIdx == p0)
                return p2;
            else if (ptIdx == p1)
                return p0;
            else if (ptIdx == p2)
                return p1;
            throw new ArgumentException("Point " + ptIdx + " does not belong to the triangle.");
        }

        public int GetCounterClockwisePointWithinTriangle(int ptIdx)
        {
            if (ptIdx == p0)
                return p1;
            else if (ptIdx == p1)
                return p2;
            else if (ptIdx == p2)
                return p0;
            throw new ArgumentException("Point " + ptIdx + " does not belong to the triangle.");
        }

        public int GetCounterClockwiseTriangleRotatingWithin(int aroundPointIdx, out bool isEdgeBLorPerim)
        {
            // Returns the neighbour across the edge that starts at the given vertex (p0 gives at0,
            // across edge p0–p1). It also reports whether that edge has a breakline or perimeter
            // mark. A point that is not a vertex gives -1 and false.
            if (p0 == aroundPointIdx)
            {
                isEdgeBLorPerim = IsEdge0Breakline || IsEdge0Perimeter;
                return at0;
            }
            else if (p1 == aroundPointIdx)
            {
                isEdgeBLorPerim = IsEdge1Breakline || IsEdge1Perimeter;
                return at1;
            }
            else if (p2 == aroundPointIdx)
            {
                isEdgeBLorPerim = IsEdge2Breakline || IsEdge2Perimeter;
                return at2;
            }
            else
            {
                isEdgeBLorPerim = false;
                return -1;
            }
        }

        public int GetClockwiseTriangleRotatingWithin(int aroundPointIdx, out bool isEdgeBLorPerim)
        {
            // Mirror of the method above: returns the neighbour across the edge that ends at the
            // vertex (p0 gives at2, across edge p2–p0).
            if (p0 == aroundPointIdx)
            {
                isEdgeBLorPerim = IsEdge2Breakline || IsEdge2Perimeter;
                return at2;
            }
            else if (p1 == aroundPointIdx)
            {
                isEdgeBLorPerim = IsEdge0Breakline || IsEdge0Perimeter;
                return at0;
            }
            else if (p2 == aroundPointIdx)
            {
                isEdgeBLorPerim = IsEdge1Breakline || IsEdge1Perimeter;
                return at1;
            }
            else
            {
                isEdgeBLorPerim = false;
                return -1;
            }
        }

        /// <summary>
        /// The around-point names are the reverse of the within-triangle names. This delegates to
        /// GetClockwiseTriangleRotatingWithin, so from vertex p0 it steps across edge 2 to at2.
        /// </summary>
        public int GetCounterClockwiseTriangleAroundPoint(int ptIdx, out bool isEdgeBLorPerim)
        {
            return GetClockwiseTriangleRotatingWithin(ptIdx, out isEdgeBLorPerim); // invert RC and CC
        }

        public int GetClockwiseTriangleAroundPoint(int ptIdx, out bool isEdgeBLorPerim)
        {
            return GetCounterClockwiseTriangleRotatingWithin(ptIdx, out isEdgeBLorPerim); // invert RC and CC
        }

        #endregion triangulation

        /// <summary>
        /// The next corner (or edge) counter-clockwise within the triangle: 0 → 1 → 2 → 0.
        /// </summary>
        public int GetCounterClockwiseE012(int e012)
        {
            return (e012 + 1) % 3;
        }

        public int GetClockwiseTriangleAroundPoint(int ptIdx)
        {
            // Discards the edge-mark result; from vertex p0 this returns at0.
            return GetClockwiseTriangleAroundPoint(ptIdx, out _);
        }

        /// <summary>
        /// One step the other way from GetCounterClockwiseE012, equal to (e + 2) mod 3, but it
        /// throws for values outside 0–2.
        /// </summary>
        public static int RotateClockwiseE012(int e012)
        {
            if (e012 == 0)
                return 2;
            else if (e012 == 1)
                return 0;
            else if (e012 == 2)
                return 1;
            throw new ArgumentOutOfRangeException();
        }

        public int GetEdge012(int ptA, int ptB)
        {
            if ((ptA == p0 && ptB == p1) || (ptA == p1 && ptB == p0))
                return 0;
            else if ((ptA == p1 && ptB == p2) || (ptA == p2 && ptB == p1))
                return 1;
            else return 2; // should be(ptA == p2 && ptB == p0) || (ptA == p0 && ptB == p2)
        }

        /// <summary>
        /// Like GetEdge012, but it also checks the third edge and returns -1 when the pair is not
        /// an edge of this triangle.
        /// </summary>
        public int TryGetEdge012(int ptA, int ptB)
        {
            if ((ptA == p0 && ptB == p1) || (ptA == p1 && ptB == p0))
                return 0;
            else if ((ptA == p1 && ptB == p2) || (ptA == p2 && ptB == p1))
                return 1;
            else if ((ptA == p2 && ptB == p0) || (ptA == p0 && ptB == p2))
                return 2;
            else return -1;
        }

        public int GetEdge012(int adjTriIdx)
        {
            // Returns the edge shared with the given neighbour. An index that is not a neighbour
            // falls to edge 2. With -1, the first open edge in the order 0, 1, 2 is returned.
            if (at0 == adjTriIdx)
                return 0;
            else if (at1 == adjTriIdx)
                return 1;
            else
                return 2;
        }

        /// <summary>
        /// Start point of edge e012. EdgePointA(2) = p2 and EdgePointB(2) = p0, and values other
        /// than 0 or 1 act as 2.
        /// </summary>
        public int EdgePointA(int e012)
        {
            if (e012 == 0)
                return p0;
            else if (e012 == 1)
                return p1;
            else return p2;
        }

        public int EdgePointB(int e012)
        {
            if (e012 == 0)
                return p1;
            else if (e012 == 1)
                return p2;
            else return p0;
        }

        public void EdgePoints(int e012, out int ptA, out int ptB)
        {
            ptA = EdgePointA(e012);
            ptB = EdgePointB(e012);
        }

        public int Point(int p012)
        {
            if (p012 == 0)
                return p0;
            else if (p012 == 1)
                return p1;
            else return p2;
        }

        /// <summary>
        /// Reads both marks of one edge; values other than 0 or 1 read edge 2.
        /// </summary>
        public void EdgeType(int e012, out bool isPerimeter, out bool isBreakline)
        {
            if (e012 == 0)
            {
                isPerimeter = IsEdge0Perimeter;
                isBreakline = IsEdge0Breakline;
            }
            else if (e012 == 1)
            {
                isPerimeter = IsEdge1Perimeter;
                isBreakline = IsEdge1Breakline;
            }
            else
            {
                isPerimeter = IsEdge2Perimeter;
                isBreakline = IsEdge2Breakline;
            }
        }

        public int ThirdPoint(int pA, int pB)
        {
            // Returns the first vertex equal to neither argument; for example, (5,7,9) with 7 and
            // 9 gives 5. If pA and pB are not two distinct vertices, the result is simply the
            // first vertex that differs from both, or p2.
            if (p0 != pA && p0 != pB)
                return p0;
            else if (p1 != pA && p1 != pB)
                return p1;
            else return p2;
        }

        public void MinMidMaxV(double v0, double v1, double v2, out int min, out int mid, out int max)
        {
            // v0, v1 and v2 are values at p0, p1 and p2, and the outputs are those vertex indices
            // ordered by value. Ties go to the first branch that holds. Example: (3,1,2) gives min
            // p1, mid p2, max p0. Every branch compares all three values, so any NaN makes all of
            // them fail and the last branch (p2, p1, p0) is taken.
            if (v0 <= v1 && v1 <= v2)
            {
                min = p0;
                mid = p1;
                max = p2;
            }
            else if (v0 <= v2 && v2 <= v1)
            {
                min = p0;
                mid = p2;
                max = p1;
            }
            else if (v1 <= v0 && v0 <= v2)
            {
                min = p1;
                mid = p0;
                max = p2;
            }
            else if (v1 <= v2 && v2 <= v0)
            {
                min = p1;
                mid = p2;
                max = p0;
            }
            else if (v2 <= v0 && v0 <= v1)
            {
                min = p2;
                mid = p0;
                max = p1;
            }
            else
            {
                min = p2;
                mid = p1;
                max = p0;
            }
        }

        public bool IsSuperTriangle(int superPtCount)
        {
            // True when any vertex index is below superPtCount, meaning the triangle uses one of
            // the first superPtCount points of the list.
            return p0 < superPtCount || p1 < superPtCount || p2 < superPtCount;
        }
    }
}
