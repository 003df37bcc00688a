/*
 * Adds geometry, editing, validation and sizing operations to the mesh. It keeps parallel per-face
 * polylines (raw, node string, and a smooth view that is the raw list) and per-cell region
 * metadata on top of the base half-edge topology. Cell polygons are built by walking a cell's
 * half-edges and pulling each face's points through a selector. Complex polygons add island rings
 * found by area-sorted containment tests, and building them also reassigns cells on island
 * borders. Split and coalesce keep the face lists, cell face lists and discretization records in
 * step. GetGlobalSizeFunction turns arc sections and region metadata into a triangulated size
 * function, and CheckMesh filters the base checks for cases this mesh permits.
 */
using System.Diagnostics.CodeAnalysis;
using System.Text.Json;
using Geospatial.Vectors.Topology;
using Geospatial.DataStructures;
using Utility.Extensions;
namespace Geospatial.Vectors.MeshTopology;

using ArcType = ConceptualMesh.ArcType;

public partial class ConceptualMesh
{
    /// <summary>
    /// Set arc discretization from simple geometry, overwrite
    /// </summary>
    /// <param name="fIdx"></param>
    public void SetArcRawFromSimple(int fIdx)
    {
        // Replaces the raw line with the face's simple geometry, discarding any authored shape;
        // the node string is left as it was.
        FaceRawLine[fIdx] = FaceSimpleGeometry(fIdx);
    }

    /// <summary>
    /// Discretize raw with a set number of points, uniform
    /// </summary>
    /// <param name="fIdx"></param>
    /// <param name="count"></param>
    public void SetArcNodesFromSmooth(int fIdx, int count)
    {
        // A bias of 1.0 keeps every step equal, and because update defaults to false the pattern
        // is not stored as the face's discretization.
        SetArcNodesFromSmooth(fIdx, new DiscretizeLine(count, 1.0));
    }

    /// <summary>
    /// Distretize raw with a discretization pattern
    /// </summary>
    /// <param name="fIdx"></param>
    /// <param name="discretizeLine"></param>
    /// <param name="update"></param>
    public void SetArcNodesFromSmooth(int fIdx, DiscretizeLine discretizeLine, bool update = false)
    {
        // The current node string is passed by ref so Apply can fill or replace it, and it is
        // written back because Apply may have assigned a different object to the local.
        Polyline tempLine = FaceNodeString[fIdx];
        discretizeLine.Apply(FaceSmoothLine[fIdx], ref tempLine);
        FaceNodeString[fIdx] = tempLine;

        // Only with update does the pattern become the stored discretization, which split,
        // coalesce and OrientedArcWithScale later read.
        if (update) FaceDiscretization[fIdx] = discretizeLine;
    }

    /// <summary>
    /// Row i gives X from column 0 and Y from column 1; any further columns are ignored. The first
    /// and last rows become the end nodes.
    /// </summary>
    public int AddFaceFromCoords(double[,] coords)
    {
        var pl = new List<Point>();
        for (var i = 0; i < coords.GetLength(0); i++) pl.Add(new Point(coords[i, 0], coords[i, 1]));

        var rawEdge = new Polyline(pl);
        return AddFaceFromCoords(rawEdge);
    }

    public int AddFaceFromCoords(Polyline pline)
    {
        // End nodes come from the polyline's first and last points. AddFace fills every face list
        // with simple geometry, and only the raw line is then overwritten, so the node string
        // stays the simple clone AddFace made.
        var n0 = AddNode(pline.First());
        var n1 = AddNode(pline.Last());
        var fIdx = AddFace(n0, n1);
        FaceRawLine[fIdx] = pline;

        return fIdx;
    }

    /// <summary>
    /// Determine polygon shape of a region.
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public Polygon CellNodePolygon(int cIdx)
    {
        // Each selector maps a face index to one of the parallel polyline lists, so the same ring
        // walk yields node, raw or smooth geometry.
        return CellGenericPolygon(cIdx, arcs => FaceNodeString[arcs]);
    }

    /// <summary>
    /// Determine polygon from unsmoothed obstacle locations
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public Polygon CellRawPolygon(int cIdx)
    {
        return CellGenericPolygon(cIdx, arcs => FaceRawLine[arcs]);
    }

    /// <summary>
    /// Region, islands, and breaklines as a single polygon. Skips breaklines without neighbor
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public Polygon CellSmoothPolygon(int cIdx)
    {
        // FaceSmoothLine returns the FaceRawLine list itself, so this gives the same shape as
        // CellRawPolygon.
        return CellGenericPolygon(cIdx, arcs => FaceSmoothLine[arcs]);
    }

    /// <summary>
    /// Determine shape as complex polygon
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public ComplexPolygon CellNodeComplexPolygon(int cIdx)
    {
        // The set of island faces is discarded here; the overloads below return it to callers that
        // need to know which faces formed island rings.
        return CellGenericComplexPolygon(cIdx, arcs => FaceNodeString[arcs], out _);
    }

    /// <summary>
    /// Returns the outer ring first and then one ring per island, built from node strings. Building
    /// them also reassigns island border half-edges to cIdx through UpdateIslandFaceCells.
    /// </summary>
    public List<Polygon> CellNodeComplexRings(int cIdx, out HashSet<int> islandArcs)
    {
        return CellGenericComplexRings(cIdx, arcs => FaceNodeString[arcs], out islandArcs);
    }

    public ComplexPolygon CellNodeComplexPolygon(int cIdx, out HashSet<int> islandArcs)
    {
        return CellGenericComplexPolygon(cIdx, arcs => FaceNodeString[arcs], out islandArcs);
    }

    public ComplexPolygon CellRawComplexPolygon(int cIdx)
    {
        return CellGenericComplexPolygon(cIdx, arcs => FaceRawLine[arcs], out _);
    }

    public ComplexPolygon CellSmoothComplexPolygon(int cIdx)
    {
        return CellGenericComplexPolygon(cIdx, arcs => FaceSmoothLine[arcs], out _);
    }

    /// <summary>
    /// Distance is measured only from the segment's two endpoints, not its interior, to the node
    /// strings of the region's boundary faces and breaklines. With no faces at all, the result
    /// stays double.MaxValue.
    /// </summary>
    public double ClearanceToNodeGeometry(Segment seg, int regionIdx)
    {
        var minDist = double.MaxValue;
        foreach (var he in CellFaces[regionIdx])
        {
            FaceNodeString[he.fIdx].NearestPointOnPolyline(seg.A, out var dist);
            minDist = Math.Min(minDist, dist);

            FaceNodeString[he.fIdx].NearestPointOnPolyline(seg.B, out dist);
            minDist = Math.Min(minDist, dist);
        }

        // Breaklines are not in CellFaces, so they are found separately by a pass over every face.
        foreach (var fIdx in CellBreaklines(regionIdx))
        {
            FaceNodeString[fIdx].NearestPointOnPolyline(seg.A, out var dist);
            minDist = Math.Min(minDist, dist);

            FaceNodeString[fIdx].NearestPointOnPolyline(seg.B, out dist);
            minDist = Math.Min(minDist, dist);
        }

        return minDist;
    }

    /// <summary>
    /// Return list of regions whose polygons appear within a cell. These regions will contain a half edge which
    /// references a neighbor that has no edges and or nodes. These halfedges are all approached at least once.
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public List<int> CellIslandCells(int cIdx)
    {
        // Collects every other live cell whose smooth polygon lies inside this cell's smooth
        // polygon, then keeps only the outermost of them. Each call builds a smooth polygon for
        // every cell.
        var islandCells = new List<int>();
        var candCells = new List<int>();
        var candPolygons = new List<Polygon>();

        var surroundPoly = CellSmoothPolygon(cIdx);
        for (var i = 0; i < CellCount; i++)
        {
            if (i == cIdx || CellDeleted[i]) continue;

            var currPoly = CellSmoothPolygon(i);
            if (surroundPoly.Contains(currPoly))
            {
                candCells.Add(i);
                candPolygons.Add(currPoly);
            }
        }

        // Array.Sort with two arrays sorts the area keys ascending and permutes candOrder
        // alongside them, so candOrder[j] names the candidate with the j-th smallest area.
        var candPolygonArea = candPolygons.Select(p => p.Area).ToArray();
        var candOrder = Enumerable.Range(0, candPolygonArea.Length).ToArray();
        Array.Sort(candPolygonArea, candOrder);
        var checkCells = new List<int>(); //Visited cells to check against

        //Iterate cells starting at largest. Remove cells if contained within existing cell.
        for (var j = candOrder.Length - 1; j >= 0; j--)
        {
            // Walking from the largest area down, a candidate is kept only if no already kept,
            // larger polygon contains it. Example: if B lies inside this cell and C lies inside B,
            // B is kept and C is dropped.
            var kIdx = candOrder[j];
            var currPoly = candPolygons[kIdx];

            var contained = false;
            foreach (var checkCell in checkCells)
                if (candPolygons[checkCell].Contains(currPoly))
                {
                    contained = true;
                    break;
                }

            if (!contained)
            {
                checkCells.Add(kIdx);
                islandCells.Add(candCells[kIdx]);
            }
        }

        return islandCells;
    }

    public void UpdateIslandBreaklineFaceCells()
    {
        // This first gives each island's outer border its parent cell. Faces still unassigned on
        // both sides afterwards are free lines that bound no cell.
        foreach (var cIdx in CellIterator()) UpdateIslandFaceCells(cIdx);

        foreach (var fIdx in FaceIterator())
            if (FaceCells[fIdx].A < 0 && FaceCells[fIdx].B < 0)
            {
                //Search for contained cell and smooth loop
                int parCell = -1;
                // Among cells whose smooth polygon contains either end of the line, the smallest
                // by area wins. Larger areas are skipped and equal or smaller ones overwrite, so
                // the innermost enclosing cell becomes the parent.
                var parArea = Double.MaxValue;
                var checkLine = FaceSmoothLine[fIdx];
                foreach (var cIdx in CellIterator())
                {
                    var poly = CellSmoothPolygon(cIdx);
                    if (poly.Area > parArea) continue;

                    if (poly.Contains(checkLine.First()) || poly.Contains(checkLine.Last()))
                    {
                        parCell = cIdx;
                        parArea = poly.Area;
                    }
                }

                if (parCell >= 0)
                {
                    // Setting both sides to one cell turns the free line into a breakline of that
                    // cell, which is what CellBreaklines detects. Lines with no enclosing cell
                    // stay unassigned.
                    SetFaceCell(fIdx, 0, parCell, true);
                    SetFaceCell(fIdx, 1, parCell, true);
                }
            }
    }

    /// <summary>
    /// Update halfedges
    /// </summary>
    /// <param name="parentIdx"></param>
    public void UpdateIslandFaceCells(int parentIdx)
    {
        // When an island border half-edge has no cell on its far side, its flip is assigned to the
        // parent, so the parent's side of the island outline refers to the parent.
        var islandCells = CellIslandCells(parentIdx);
        foreach (var iCell in islandCells)
        {
            foreach (var ii in CellFaces[iCell])
            {
                var otherCell = HalfEdgeToOppositeCell(ii);
                if (otherCell < 0) SetFaceCell(HalfEdgeFlip(ii), parentIdx, true);
            }
        }
    }

    public bool HalfEdgeIsInterior(HalfEdge he)
    {
        // Interior means the half-edge has a cell but is not listed in that cell's boundary faces,
        // as with island borders or breaklines assigned through SetFaceCell. Unassigned half-edges
        // are never interior.
        var cell = HalfEdgeToCell(he);
        if (cell < 0) return false;

        if (CellFaces[cell].Contains(he)) return false;

        return true;
    }

    public ComplexPolygon CellGenericComplexPolygon(int cIdx, Func<int, Polyline> getArcPoints, out HashSet<int> faceVisited)
    {
        // The ring list, outer ring first and then holes, is handed to TryCreateComplexPolygon,
        // and that method's out polygon is returned.
        var rings = CellGenericComplexRings(cIdx, getArcPoints, out faceVisited);

        var complexCell = ComplexPolygon.TryCreateComplexPolygon(rings, out var cell);

        return cell;
    }

    public List<Polygon> CellGenericComplexRings(int cIdx, Func<int, Polyline> getArcPoints, out HashSet<int> faceVisited)
    {
        //Get cell geometry
        Polygon getCellPolygon(int c)
        {
            // A local helper, so the outer ring is built with the same selector as the island
            // rings.
            return CellGenericPolygon(c, getArcPoints);
        }

        var allRings = new List<Polygon> { getCellPolygon(cIdx) };
        // A ring with fewer than three vertices cannot form a polygon, so this throws with the
        // region index instead of returning a degenerate ring.
        if (allRings[0].PointCount < 3)
            throw new DynamicMeshException($"Boundary of region {cIdx} has <3 vertices. Check arc discretization");

        // Island borders must refer to cIdx before tracing, because the walk below recognises
        // parent-side half-edges by their cell. This call changes face cell assignments.
        UpdateIslandFaceCells(cIdx);

        // Records each face added to a ring. Once an island's half-edge lands on a recorded face,
        // scanning that island stops, so each hole is traced once.
        faceVisited = new HashSet<int>();
        //For each island, see if it's a complex cell
        var islandCells = CellIslandCells(cIdx);
        foreach (var iCell in islandCells)
        {
            //Find the boundary of this cell. Check for shared edges with incoming cell
            foreach (var hE in CellFaces[iCell])
            {
                if (faceVisited.Contains(hE.fIdx)) break;

                // The first island half-edge whose far side is cIdx starts the trace, which begins
                // from its flip on the parent side.
                if (HalfEdgeToOppositeCell(hE) == cIdx)
                {
                    //Found first half edge between island and central cell.
                    //Retrace the first border, then create next from every other found 
                    var ring = new List<Point>();

                    //Start from the other side of the incoming half edge, which is assumed to be on the outside perimeter
                    var xHe = HalfEdgeFlip(hE);
                    var currentHE = xHe;
                    // The FaceCount+1 bound caps the number of steps, so a broken topology cannot
                    // loop forever.
                    for (var mm = 1 + FaceCount; mm > 0; mm--)
                    {
                        //If half edge opposite cell is the same as the half edge cell, it's a breakline.
                        //This can be traversed without adding points, because it must be traversed twice
                        if (HalfEdgeToCell(currentHE) == HalfEdgeToOppositeCell(currentHE))
                        {
                            currentHE = HalfEdgeNextByNode(HalfEdgeFlip(currentHE));
                            // The start check is repeated after a breakline hop, so a ring that
                            // closes on a breakline still terminates.
                            if (currentHE == xHe) break;
                            continue;
                        }

                        faceVisited.Add(currentHE.fIdx);

                        // Points are taken in half-edge direction, skipping the first point, which
                        // equals the previous arc's last. Example: a 4-point arc with orient 1
                        // gives startP 3 and inc -1, so points 2, 1 and 0 are appended.
                        var edgePoints = getArcPoints(currentHE.fIdx);
                        var startP = 0;
                        var inc = 1;
                        if (currentHE.orient == 1)
                        {
                            startP = edgePoints.Count - 1;
                            inc = -1;
                        }

                        for (var i = 1; i < edgePoints.Count; i++) ring.Add(edgePoints[startP + inc * i]);

                        //Circulate around counterclockwise for refaces
                        var outFaces = NodeToSortedHalfEdges(HalfEdgeNodeForward(currentHE), HalfEdgeFlip(currentHE));
                        // outFaces is sorted around the forward node starting from the arriving
                        // face. The first later entry whose cell is cIdx becomes the next
                        // half-edge, keeping the walk on the parent side of the island outline. If
                        // no entry matches, currentHE is left at the last entry.
                        for (var mmm = 1; mmm < outFaces.Count; mmm++)
                        {
                            currentHE = outFaces[mmm];
                            var goalCell = HalfEdgeToCell(currentHE);
                            if (goalCell == cIdx) break;
                        }

                        if (currentHE == xHe) break;
                    }

                    // The ring is reversed so its vertex order runs opposite to the traversal
                    // before it is added as a hole.
                    ring.Reverse();
                    var poly = new Polygon(ring);
                    if (poly.PointCount < 3)
                        throw new DynamicMeshException($"Boundary of island including region {iCell} has <3 vertices. Check arc discretization");
                    allRings.Add(poly);
                }
            }
        }

        return allRings;
    }

    public List<int> CellBreaklines(int cIdx)
    {
        // A breakline is a face with the same cell on both sides. Every live face is scanned, so
        // the cost grows with the face count.
        var lines = new List<int>();
        foreach (var fIdx in FaceIterator())
            if (FaceCells[fIdx].A == cIdx && FaceCells[fIdx].B == cIdx)
                lines.Add(fIdx);

        return lines;
    }

    /// <summary>
    /// From a file
    /// </summary>
    /// <param name="filename"></param>
    /// <returns></returns>
    public static ConceptualMesh ReadJson(string filename)
    {
        // The stream is disposed when the method returns. The top-level JSON object is read into
        // named elements for UpdateFromJson.
        using var jsonString = File.OpenRead(filename);
        var simpleRepr = JsonSerializer.Deserialize<Dictionary<string, JsonElement>>(jsonString, JsonOptions());
        return FromSimpleRepr(simpleRepr);
    }

    public static ConceptualMesh FromSimpleRepr(Dictionary<string, JsonElement> simpleRepr)
    {
        // Starting from an empty mesh means every list is filled only from the record.
        var dm = new ConceptualMesh();
        dm.UpdateFromJson(simpleRepr);
        return dm;
    }

    /// <summary>
    /// Compute area of polygon
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public double CellNodeArea(int cIdx)
    {
        // The sign follows the polygon's Area. CheckMesh flags any area that is not positive, but
        // it uses the smooth variant.
        var poly = CellNodePolygon(cIdx);
        return poly.Area;
    }

    /// <summary>
    /// Compute area of polygon
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public double CellSmoothArea(int cIdx)
    {
        var poly = CellSmoothPolygon(cIdx);
        return poly.Area;
    }

    public void CheckMeshDuplicateNodes(List<DynamicMeshError> errors, double tolerance = 0)
    {
        // Each node on a non-centerline face is searched once in the spatial index within
        // tolerance, which defaults to 0. Every other node found that touches a non-centerline
        // edge adds one DUPLICATE_POINT error for the searched node. Both nodes of a coincident
        // pair are searched in turn, so a pair can report two errors.
        var spatialIndex = PointIndex();

        var toCheck = new HashSet<int>();
        foreach (var fIdx in FaceIterator())
        {
            if (FaceType[fIdx] == ArcType.CENTERLINE) continue;
            foreach (var i in FaceNodes[fIdx])
                if (!toCheck.Contains(i))
                {
                    toCheck.Add(i);
                    var spatialSearch = FindNodes(NodePoints[i], ref spatialIndex, tolerance);
                    foreach (var spatialOutput in spatialSearch)
                    {
                        if (spatialOutput == i) continue;
                        foreach (var spatialEdge in NodeToEdges(spatialOutput))
                        {
                            if (FaceType[spatialEdge] == ArcType.CENTERLINE) continue;
                            errors.Add(new DynamicMeshError(DynamicMeshErrorType.DUPLICATE_POINT, i));
                            // One error per neighbouring node is enough, so edge checking for that
                            // node stops at its first qualifying edge.
                            break;
                        }
                    }
                }
        }
    }

    public override bool CheckMesh(out List<DynamicMeshError> errors)
    {
        // Base errors are not returned directly; they pass through the filter below into cmErrors.
        var passes = base.CheckMesh(out errors);

        var cmErrors = new List<DynamicMeshError>();

        // An arc is valid only if its ends equal its face's node points exactly and no two
        // consecutive points are identical; no tolerance is applied.
        void CheckArc(int fIdx, Polyline pline)
        {
            var isOk = true;
            isOk = isOk && pline.First() == NodePoints[FaceNodes[fIdx].A];
            isOk = isOk && pline.Last() == NodePoints[FaceNodes[fIdx].B];
            isOk = isOk && !pline.HasConsecutiveIdenticalPoints();

            if (!isOk) cmErrors.Add(new DynamicMeshError { element = fIdx, errorType = DynamicMeshErrorType.FACE_GEOMETRY_INVALID });
        }

        foreach (var fIdx in FaceIterator())
        {
            // Null lines are skipped, so a face without a raw line or node string is not flagged
            // here.
            if (FaceRawLine[fIdx] != null) CheckArc(fIdx, FaceRawLine[fIdx]);

            if (FaceNodeString[fIdx] != null) CheckArc(fIdx, FaceNodeString[fIdx]);
        }

        //Filter errors 
        foreach (var error in errors!)
        {
            //Allow negative rings
            if (error.errorType == DynamicMeshErrorType.CELL_NONPOSITIVE_AREA)
                continue;

            //Allow duplicate nodes in closed rings
            if (error.errorType == DynamicMeshErrorType.FACE_INVALID_NODE)
            {
                // A face whose two nodes are the same node is a closed loop, so its invalid-node
                // error is dropped.
                var nodes = FaceNodes[error.element];
                if (nodes.A == nodes.B)
                    continue;
            }

            //'Interior' faces (same cell, or adjacent contained by another) have same cell pair
            if (error.errorType == DynamicMeshErrorType.FACE_CELL_MISMATCH)
            {
                // A face with the same non-negative cell on both sides is allowed. Otherwise the
                // error is dropped only when the cell on the far side is an island of the cell on
                // the error's side.
                int fIdx = error.element;
                if (FaceCells[fIdx][0] == FaceCells[fIdx][1])
                {
                    if (FaceCells[fIdx][0] >= 0)
                        continue;
                }

                var parent = FaceCells[fIdx][error.orient];
                var childs = CellIslandCells(parent);
                if (childs.Contains(FaceCells[fIdx][1 - error.orient]))
                    continue;
            }

            // Every base error not excused above is kept.
            cmErrors.Add(error);
        }

        //Manual
        for (var i = 0; i < CellCount; i++)
        {
            // This replaces the base area check dropped by the filter: each live cell whose
            // smooth-polygon area is zero or negative is flagged.
            if (CellDeleted[i])
                continue;
            var area = CellSmoothArea(i);
            if (area <= 0)
                cmErrors.Add(new DynamicMeshError { element = i, errorType = DynamicMeshErrorType.CELL_NONPOSITIVE_AREA });
        }

        // Duplicate-node errors are appended to the final list using the default zero tolerance.
        CheckMeshDuplicateNodes(cmErrors);

        errors = cmErrors;

        // The result passes only if no error survives filtering and the added checks.
        return errors.Count == 0;
    }

    public List<Polyline> ContiguousPolylines()
    {
        // Chains faces joined at degree-2 nodes into single polylines of smooth geometry, and each
        // live face ends up in exactly one result.
        var polylines = new List<Polyline>();
        var voited = new HashSet<int>();
        for (var fIdx = 0; fIdx < FaceCount; fIdx++)
        {
            if (FaceDeleted[fIdx] || voited.Contains(fIdx)) continue;

            var segments = new List<Polyline>();

            // Orient 0 walks forward from the start face and orient 1 walks backward. A piece is
            // cloned and reversed when its half-edge orientation differs from the pass's, so
            // pieces from both passes run in the start face's direction.
            for (byte orient = 0; orient < 2; orient++)
            {
                var startEdge = new HalfEdge(fIdx, orient);

                var currEdge = startEdge;

                do
                {
                    if (!voited.Contains(currEdge.fIdx))
                    {
                        var obsPl = FaceSmoothLine[currEdge.fIdx];
                        if (currEdge.orient != orient)
                        {
                            obsPl = obsPl.Clone();
                            obsPl.Reverse();
                        }

                        segments.Add(obsPl); //New orientation wrt. surface
                        voited.Add(currEdge.fIdx);
                    }

                    var currBackNode = HalfEdgeNodeForward(currEdge);
                    // A node that does not have exactly two faces ends the chain, as does
                    // returning to the start edge or reaching a face already used.
                    if (NodeDegree(currBackNode) != 2) break;

                    currEdge = HalfEdgeNext(currEdge);
                } while (currEdge != startEdge && !voited.Contains(currEdge.fIdx));

                //Reorient backward direction
                segments.Reverse();
            }

            // Reversing after each pass turns [f0, f1, f2] into [f2, f1, f0]. The backward pass
            // then appends [b1, b2], and the second reversal gives [b2, b1, f0, f1, f2], so the
            // concatenation runs end to end.
            polylines.Add(Polyline.Concatenate(segments));
        }

        return polylines;
    }

    public void CoalesceFaces()
    {
        // Merges faces at every live degree-2 node, so runs of arcs between junctions become
        // single faces. CheckMesh is run afterwards.
        for (var i = 0; i < NodeCount; i++)
        {
            if (NodeDeleted[i]) continue;

            if (NodeDegree(i) == 2)
            {
                CoalesceFaces(i);
            }
        }

        var check = CheckMesh(out _);
    }

    public void CoalesceFaces(int nIdx)
    {
        // heA is the first face turned to arrive at the node, and heB is the second, leaving it.
        // The new face runs from heA's far node to heB's far node and takes heA's cells on its two
        // sides.
        var pairOut = NodeToHalfEdges(nIdx);
        var heA = HalfEdgeFlip(pairOut[0]);
        var heB = pairOut[1];
        var fNew = AddFace(HalfEdgeNodeBack(heA), HalfEdgeNodeForward(heB), HalfEdgeToCell(heA), HalfEdgeToOppositeCell(heA));

        //Update geometry and scale, Allow that raw is null
        void CoalesceLines(List<Polyline> polylines)
        {
            // Example: A stored as [p, q, n] with orient 0 and B stored as [r, s, n] with orient 1
            // give [p, q] after dropping the shared point, then B reversed, so the merged line is
            // [p, q, n, s, r]. AddFace has already appended slots, so fNew is a valid index.
            var ptsA = new List<Point>(polylines[heA.fIdx].Points);
            if (heA.orient == 1) ptsA.Reverse();

            ptsA.RemoveAt(ptsA.Count - 1);
            var ptsB = polylines[heB.fIdx].Points;
            if (heB.orient == 0)
                ptsA.AddRange(ptsB);
            else
                ptsA.AddRangeReverse(ptsB);
            polylines[fNew] = new Polyline(ptsA);
        }

        CoalesceLines(FaceRawLine);
        CoalesceLines(FaceNodeString);

        //Check cell orientation, update face. If previous cells half edges match there's an error lurking; duplicate nodes shouldn't be forming loops
        for (var orient = 0; orient < 2; orient++)
        {
            // Visits heB's cell, then, after the toggle at the end of the pass, the cell on its
            // other side. Each existing cell drops heB from its face list, and its entry for heA
            // is replaced by the new face. That entry gets orient 0 when heA's own cell is that
            // cell and orient 1 when it is heA's opposite cell.
            var cell = HalfEdgeToCell(heB);
            if (cell >= 0)
            {
                var cellFaces = CellFaces[cell];
                var rr = cellFaces.Remove(heB);
                var srr = false;
                for (var i = 0; i < cellFaces.Count; i++)
                {
                    if (cellFaces[i].fIdx == heA.fIdx)
                    {
                        byte cellOrient;
                        if (HalfEdgeToCell(heA) == cell)
                            cellOrient = 0;
                        else if (HalfEdgeToOppositeCell(heA) == cell)
                            cellOrient = 1;
                        else
                            throw new Exception("Mesh topology is broken");
                        var newHE = new HalfEdge(fNew, cellOrient);
                        cellFaces[i] = newHE;
                        srr = true;
                        break;
                    }
                }
            }

            //Reorient for next
            heB.orient = (byte)(1 - heB.orient);
        }

        //Discretization controls
        FaceType[fNew] = FaceType[heA.fIdx];
        // heB was toggled twice above, so it has its original orientation again for the
        // discretization merge.
        FaceDiscretization[fNew] = CoalesceFaceDiscretization(heA, heB);

        //Delete old faces
        DeleteFace(heA.fIdx, false);
        // Both old faces are deleted with checkCells false, after their cell references were moved
        // to fNew.
        DeleteFace(heB.fIdx, false);
    }

    /// <summary>
    /// Combine two lines, preserve existing discertization
    /// </summary>
    /// <param name="heA"></param>
    /// <param name="heB"></param>
    public DiscretizeLine? CoalesceFaceDiscretization(HalfEdge heA, HalfEdge heB)
    {
        // A merge is attempted only when both faces have a discretization; otherwise the merged
        // face gets none.
        var discA = FaceDiscretization[heA.fIdx];

        var discB = FaceDiscretization[heB.fIdx];
        if (discA == null || discB == null)
            return null; //Ambiguous / inconsistent relationship


        //Properties
        var lenA = FaceSmoothLine[heA.fIdx].Length;
        var lenB = FaceSmoothLine[heB.fIdx].Length;

        if (discA == null)
        {
            if (discB.sizeFunction != null) return new DiscretizeLine(discB.sizeFunction);

            var setB = heB.orient == 0 ? discB.bias : 1 / discB.bias; //Uses bias of contiguous half-edge
            return new DiscretizeLine((int)(discB.count * (lenA + lenB) / lenB), setB);
        }

        if (discB == null)
        {
            if (discA.sizeFunction != null) return new DiscretizeLine(discA.sizeFunction);

            var setA = heA.orient == 0 ? discA.bias : 1 / discA.bias; //Uses bias of contiguous half-edge
            return new DiscretizeLine((int)(discA.count * (lenA + lenB) / lenA), discA.bias);
        }

        //A>0 B>0
        if (discA.count > 0 && discB.count > 0)
        {
            // When both counts are set, the counts add and the biases average, with any bias read
            // against its face direction inverted first. Example: counts 5 and 7, with bias 2 on
            // an orient-0 heA and 4 on an orient-1 heB, give count 12 and bias 0.5*(2+0.25)=1.125.
            var meanBias = 0.5 * ((heB.orient == 0 ? discB.bias : 1 / discB.bias) + (heA.orient == 0 ? discA.bias : 1 / discA.bias));
            return new DiscretizeLine(discA.count + discB.count, meanBias);
        }

        //A>0 B==0
        if (discA.sizeFunction != null) return new DiscretizeLine(discA.sizeFunction);

        //A==0 B>0
        return new DiscretizeLine(discB.sizeFunction);
    }

    /// <summary>
    /// Get smooth polyline extent
    /// </summary>
    /// <returns></returns>
    public Extent GetExtent()
    {
        // Starts from NullExtent and unions each live face's smooth-line extent, so a mesh without
        // faces returns NullExtent.
        var extent = Extent.NullExtent;
        foreach (var fIdx in FaceIterator())
            extent = extent.Union(FaceSmoothLine[fIdx].Extent);
        return extent;
    }

    /// <summary>
    /// Create size function from variable regions and corresponding patch types
    /// </summary>
    /// <returns></returns>
    public TinSizeFunction GetGlobalSizeFunction()
    {
        // The triangulation's enforced bounding rectangle comes from the smooth-line extent with
        // this ratio applied about its center.
        var extentRatioAroundCenter = 5.0;

        Polyline[] allSections;

        //Get mesh extent
        TriangulationParameters? p = null;
        p = new TriangulationParameters();

        var extent = GetExtent();
        p.EnforcedMBR = extent.RatioAroundCenter(extentRatioAroundCenter);
        var factory = new DynamicTINFactory<NativePredicates>(p);

        // Keyed by each section's first segment, holding the cells on its two sides, or -1 for
        // none or Empty. LabelTrianglesFromConstraints uses it to label triangles.
        var breaklineLabels = new Dictionary<Segment, Tuple<int, int>>();
        List<Tuple<Point, int, string>> faceWarnings;
        HashSet<int> visited = new HashSet<int>();

        {
            // Holds per-node Z and M resolved across every arc meeting at the node; NaN in txz
            // marks a node not yet set.
            var txz = new double[NodeCount];
            var vxz = new double[NodeCount];
            allSections = new Polyline[FaceCount];
            for (var i = 0; i < NodeCount; i++)
                txz[i] = double.NaN;

            // Keeps the value with the highest M, and on equal M the smaller Z wins. Example: (Z
            // 5, M 0) followed by (Z 3, M 1) gives 3 and 1. A later (Z 2, M 1) ties on M and
            // replaces it with 2.
            void updateZZ(double secZ, double secM, int nIdx)
            {
                if (double.IsNaN(txz[nIdx]) || vxz[nIdx] < secM ||
                    vxz[nIdx] == secM && txz[nIdx] > secZ)
                {
                    txz[nIdx] = secZ;
                    vxz[nIdx] = secM;
                }
            }

            //Conditions on breaklines are maintained at corners. Goal is to smoothly interpolate linear features passing between

            //Collect all exterior sections with values
            foreach (var fIdx in FaceIterator())
            {
                var section = GetSection(fIdx);
                allSections[fIdx] = section;

                updateZZ(section.Z[0], section.M[0], FaceNodes[fIdx].A);
                updateZZ(section.Z.Last(), section.M.Last(), FaceNodes[fIdx].B);

                // A side with no cell or an Empty patch is labelled -1, so triangles there carry
                // no region.
                var cellA = FaceCells[fIdx].A;
                var cellB = FaceCells[fIdx].B;
                if (cellA >= 0 && CellRegionMetadata[cellA].PatchType == PatchType.Empty) cellA = -1;
                if (cellB >= 0 && CellRegionMetadata[cellB].PatchType == PatchType.Empty) cellB = -1;

                breaklineLabels[section.Segments[0]] = new Tuple<int, int>(cellA, cellB);
            }

            // A half-edge counts as empty when it has no cell or its cell's patch type is Empty.
            bool isEmptyHalfEdge(HalfEdge he)
            {
                var heCell = HalfEdgeToCell(he);
                if (heCell < 0)
                    return true;
                if (CellRegionMetadata[heCell].PatchType is PatchType.Empty)
                    return true;
                return false;
            }

            // Overwrites both ends of the cached section with the nodes' resolved Z and M, so arcs
            // meeting at a node agree there. The cached section itself changes; for orient 1 a
            // reversed clone is returned.
            Polyline getFaceSection(HalfEdge he)
            {
                var section = allSections[he.fIdx];
                if (section is not null)
                {
                    section.Z[0] = txz[FaceNodes[he.fIdx].A];
                    section.M[0] = vxz[FaceNodes[he.fIdx].A];

                    section.Z[section.Count - 1] = txz[FaceNodes[he.fIdx].B];
                    section.M[section.Count - 1] = vxz[FaceNodes[he.fIdx].B];

                    if (he.orient == 1)
                    {
                        section = section.Clone();
                        section.Reverse();
                    }
                }

                return section;
            }

            //Get paths. Include both halfedges of empty breaklines
            foreach (var fIdx in FaceIterator())
            {
                if (visited.Contains(fIdx))
                    continue;
                // If side 0 is non-empty the walk looks at side 1, and if both sides are empty the
                // face is skipped. So a face non-empty on both sides becomes one breakline. Any
                // other face starts a perimeter walk from an empty half-edge whose flip is
                // non-empty.
                var halfEdge = new HalfEdge(fIdx, 0);

                //Check continuity and next edge until non-empty
                if (!isEmptyHalfEdge(halfEdge)) halfEdge.orient = 1;
                else if (isEmptyHalfEdge(HalfEdgeFlip(halfEdge)))
                {
                    //Skip empty breaklines including both half edges, only consider if included by a larger group
                    visited.Add(fIdx);
                    continue;
                }

                //Don't check residential vs exterior
                if (!isEmptyHalfEdge(halfEdge))
                {
                    visited.Add(fIdx);
                    var plinePart = getFaceSection(halfEdge);
                    if (plinePart is not null)
                        factory.AddBreakline(plinePart);
                }
                else
                {
                    // Walks the empty side of a region border, appending each section without its
                    // last point, since the next section repeats it. Faces empty on both sides are
                    // stepped over through their flip. The walk is capped at twice the face count
                    // and throws if it reaches a face already used.
                    var perimeter = new Polygon();
                    var start = halfEdge;
                    for (var _ = 0; _ < 2 * FaceCount; _++)
                    {
                        var flip = HalfEdgeFlip(halfEdge); //Empty uses opposite
                        if (isEmptyHalfEdge(flip))
                        {
                            visited.Add(halfEdge.fIdx);
                            halfEdge = HalfEdgeNext(flip);
                            if (halfEdge == start)
                                break;
                            continue;
                        }

                        var plinePart = getFaceSection(halfEdge);
                        plinePart.RemoveAt(plinePart.Points.Count - 1);
                        perimeter.AddRange(plinePart);

                        if (visited.Contains(halfEdge.fIdx))
                        {
                            var z = CheckMesh(out var checkErrors);
                            throw new Exception($"Visited face {fIdx} twice, around {perimeter.Last().X},{perimeter.Last().Y}");
                        }

                        visited.Add(halfEdge.fIdx);
                        halfEdge = HalfEdgeNext(halfEdge);

                        if (halfEdge == start)
                            break;
                    }

                    factory.AddPerimeter(perimeter);
                }
            }
        }

        // ComputeTIN runs before labelling, because the labels refer to the computed triangles.
        factory.ComputeTIN();

        var triangleLabels = factory.LabelTrianglesFromConstraints(breaklineLabels, out faceWarnings);
        // A null label array means labelling failed. The first warning supplies the message and
        // region if there is one; otherwise a generic message is thrown.
        if (triangleLabels is null)
        {
            if (faceWarnings is not null)
                throw new MeshGenerationException(faceWarnings[0].Item3, TopologyPrincipleElementType.Region, faceWarnings[0].Item2);

            throw new MeshGenerationException($"Triangulation for global size function failed. Check narrow quad patch with coarse resolution");
        }

        // The clone is taken before AddInteriorFill changes factory.Tin, so triangleLabels indexes
        // the copy's triangles.
        var labelTin = factory.Tin.Clone(); //Copy for fast label lookup

        // The first eight TIN points are marked FREE, and every other point's M value is cast to a
        // NodeState.
        var fullStates = new TinSizeFunction.NodeState[factory.Tin.PointCount];
        for (var j = 0; j < factory.Tin.PointCount; j++)
        {
            if (j < 8) fullStates[j] = TinSizeFunction.NodeState.FREE;
            else fullStates[j] = (TinSizeFunction.NodeState)factory.Tin.M[j];
        }

        //Collect size params for regions
        var regionSizeParams = new List<SizeParams>();
        for (var i = 0; i < CellCount; i++)
        {
            // Deleted cells keep target 1e10 and stretch -1, and Empty patches get stretch 0.
            // Triangle pavers take the constant size only when their size function is Constant.
            // Other patch types use the geometric mean of their two constant sizes; for example, 4
            // and 9 give 6.
            var sizeParams = new SizeParams(1e10, -1.0);
            if (!CellDeleted[i])
            {
                var metadata = CellRegionMetadata[i];
                if (metadata.PatchType == PatchType.Empty)
                    sizeParams.stretchRate = 0.0;
                else if (metadata.PatchType == PatchType.TrianglePaver)
                {
                    if (metadata.SizeFunction == SizeFunction.Constant)
                        sizeParams.target = metadata.ConstantSize;

                    sizeParams.stretchRate = metadata.StretchRate;
                }
                else
                {
                    sizeParams.target = Math.Sqrt(metadata.ConstantSize * metadata.SecondaryConstantSize); //Mean of quad sizes
                    sizeParams.stretchRate = metadata.StretchRate;
                }
            }

            regionSizeParams.Add(sizeParams);
        }

        // labelTriangle carries the last triangle found from one lookup to the next, as the
        // starting point for FindTriangleContainingPoint.
        var labelTriangle = 0; //New lookup chain

        //Generic fallback without edge states. Perform after defining related topology
        SizeParams getGlobalSize(Point point)
        {
            // Points in unlabelled triangles get target 1e10 and a NaN stretch rate.
            labelTin.FindTriangleContainingPoint(point, ref labelTriangle);
            var label = triangleLabels[labelTriangle];
            if (label >= 0) return regionSizeParams[label];
            return new SizeParams(1e10, double.NaN);
        }

        //Interior tins connected to each polygon under information state
        factory.AddInteriorFill(getGlobalSize);
        // AddInteriorFill draws on getGlobalSize to fill the interior. The filled TIN, together
        // with the node states, becomes the size function.
        var parentTin = factory.Tin;

        //Tin of regions, than can be retrieved with POint in Tin method to get size parameters
        var sizeFunction = new TinSizeFunction(parentTin, getGlobalSize, fullStates);
        return sizeFunction;
    }

    //Sizing influences best set by model discretization, but resolution should still consult sections, edge states
    private Polyline GetSection(int fIdx)
    {
        //Default interpolation outside of elasticbreak or boundary segements
        var patchTypeA = FaceCells[fIdx].A >= 0 ? CellRegionMetadata[FaceCells[fIdx].A].PatchType : PatchType.Empty;
        // A side without a cell counts as Empty.
        var patchTypeB = FaceCells[fIdx].B >= 0 ? CellRegionMetadata[FaceCells[fIdx].B].PatchType : PatchType.Empty;

        // Records whether each side reaches its cell only as an interior half-edge, such as an
        // island border or a breakline.
        var controlA = HalfEdgeIsInterior(new HalfEdge(fIdx, 0));
        var controlB = HalfEdgeIsInterior(new HalfEdge(fIdx, 1));

        // brk4Bathy means a paver on side 0 against a quad on side 1. isTransPermit means some
        // paver side is an ordinary boundary of its cell.
        var brk4Bathy = patchTypeA == PatchType.TrianglePaver && patchTypeB == PatchType.Quad;
        var isTransPermit = (patchTypeA == PatchType.TrianglePaver && !controlA) || (patchTypeB == PatchType.TrianglePaver && !controlB);

        var arcHalf = new HalfEdge(fIdx, 0); //Upsample defaults
        // An arc with no node string yet (a paver's arcs are discretized by this size function)
        // takes its scale from its own discretization.
        var fromNodes = isTransPermit && FaceNodeString[fIdx] != null;
        // globalSizeFnUsesNodes is true, so when fromNodes holds, both scale and geometry come
        // from the node string. Otherwise they come from the smooth line and its discretization.
        var c = OrientedArcWithScale(arcHalf, fromNodes, globalSizeFnUsesNodes && fromNodes);
        c.TrackM();

        if (brk4Bathy)
            for (var i = 0; i < c.PointCount; i++)
            {
                // With Z at its maximum and M 0, these points lose in updateZZ to any arc with
                // higher M or smaller Z at a shared node.
                c.Z[i] = double.MaxValue;
                c.M[i] = 0;
            }
        //Set m = 1 for every arc that is discretized, does not share a quad patch cell.. Lateral terms that set target size and stretch do not honor density of discretization
        else
        {
            //If density is constrained
            var arcDisc = FaceDiscretization[fIdx];
            // M is 1 unless the arc's discretization constrains stretching. In that case it is 1
            // only when isTransPermit holds and the pair is not a paver beside an Empty region;
            // otherwise it is 0.
            double m_value = 0.0;
            if (arcDisc is null || !arcDisc.constrainStretching)
            {
                m_value = 1.0;
            }
            else if (isTransPermit)
            {
                //Relax vertex if either region is closing breakline.
                if (patchTypeA == PatchType.TrianglePaver && patchTypeB == PatchType.Empty ||
                patchTypeB == PatchType.TrianglePaver && patchTypeA == PatchType.Empty)
                {
                    m_value = 0.0;
                }
                else
                    m_value = 1.0;
            }

            for (var i = 0; i < c.PointCount; i++) c.M[i] = m_value;
        }

        return c;
    }

    /// <summary>
    /// Static hash for equivalent region
    /// </summary>
    /// <param name="cIdx"></param>
    /// <returns></returns>
    public int HashRegion(int cIdx)
    {
        // Combines the hash codes of every raw-line point of the cell's boundary faces in list
        // order. The value therefore depends on face order and the start face, and islands and
        // breaklines are not included.
        var h = 0;
        foreach (var f in CellFaces[cIdx])
        {
            var pl = FaceRawLine[f.fIdx];
            for (var i = 0; i < pl.Count; i++)
                h = HashCode.Combine(h, pl[i].GetHashCode());
        }

        return h;
    }


    /// <summary>
    /// A per-region store of quad transforms; every read and write happens under a lock on the
    /// dictionary itself.
    /// </summary>
    private Dictionary<int, QuadTransformLaplacian> quadTransforms = new();
    /// <summary>
    /// Read by GetSection to decide whether node-string geometry is used together with node-string
    /// scale.
    /// </summary>
    private bool globalSizeFnUsesNodes = true;

    public QuadTransformLaplacian GetQuadTransform(int regionIdx, List<PatchSide>? sides = null, ConceptualMeshCache? cache = null)
    {
        QuadTransformLaplacian? quad;

        bool hold;
        lock (quadTransforms)
        {
            // A stored transform is reused when no sides are given or the first side's first
            // smooth point matches. Otherwise the external cache is tried, and then a new
            // transform is built and offered to that cache.
            hold = quadTransforms.TryGetValue(regionIdx, out quad);
        }

        if (hold)
            if (sides is null)
                return quad;
            else if (sides[0].Smooth.First() == quad.Sides[0].Smooth.First())
                return quad;

        if (cache is not null)
            quad = cache.TryGetQuadTransform(this, regionIdx);

        if (quad is null)
        {
            //Complex deformations only in elastic breaks
            quad = new QuadTransformLaplacian(this, regionIdx, sides, PatchSide.SkewMethod.ExtendSkewedFaces);
            if (cache is not null)
                cache.SetQuadTransform(this, regionIdx, quad);
        }

        // The dictionary is written only when the region had no entry at lookup.
        if (!hold)
            lock (quadTransforms)
            {
                quadTransforms[regionIdx] = quad;
            }

        return quad;
    }

    public override double HalfEdgeBearing(HalfEdge he)
    {
        // The bearing of the first segment in half-edge direction: points 0 to 1 for orient 0, and
        // last to second-last for orient 1. The arc needs at least two points.
        var edges = FaceSmoothLine[he.fIdx];
        Point startPt, nextPt;
        if (he.orient == 0)
        {
            startPt = edges[0];
            nextPt = edges[1];
        }
        else
        {
            startPt = edges[^1];
            nextPt = edges[^2];
        }

        return (nextPt - startPt).MathBearing;
    }

    public override HalfEdge HalfEdgeNextByCell(HalfEdge he)
    {
        try
        {
            // If the base lookup throws and the far cell is an island of this cell, the next
            // half-edge around the node is used. Any other failure is rethrown with its original
            // stack.
            return base.HalfEdgeNextByCell(he);
        }
        catch (DynamicMeshException)
        {
            var cIdx = HalfEdgeToCell(he);

            //Use next by node if in island
            if (CellIslandCells(cIdx).Contains(HalfEdgeToOppositeCell(he)))
                return HalfEdgeNextByNode(he);
            throw;
        }
    }

    public Polyline OrientedArcWithScale(HalfEdge he, bool scaleFromNodes, bool geometryFromNodes, bool upsample = true)
    {
        //Density vs stretching of section geometry

        //Fixed and slide vertex write to section of arc
        Polyline orientEdge;
        // geometryFromNodes makes the node string the shape. scaleFromNodes alone keeps the smooth
        // shape but reads the spacing from the node string.
        Polyline? scaleEdge = null;
        if (geometryFromNodes)
            orientEdge = FaceNodeString[he.fIdx];
        else
            orientEdge = FaceSmoothLine[he.fIdx];

        if (scaleFromNodes && !geometryFromNodes)
            scaleEdge = FaceNodeString[he.fIdx];

        // Working on a clone keeps the Z writes and the reversal below off the stored face line.
        orientEdge = orientEdge.Clone();

        //Compute progression rate based on face discretization geometric bias
        DiscretizeLine? fDisc = null;
        double[]? fCumLen = null;
        var pProgress = 1.0;
        var pDensity = -1.0;
        if (!scaleFromNodes)
        {
            fDisc = FaceDiscretization[he.fIdx];
            fCumLen = orientEdge.CumulativeSegmentLengths();
            var wallLen = orientEdge.Length;

            if (fDisc is not null)
            {
                var bias = fDisc.bias;
                if (fDisc.count > 2 && bias != 1)
                {
                    // For count-1 segments growing geometrically so that the last is bias times
                    // the first, the ratio p is bias^(1/(count-2)) and the first length is
                    // L(1-p)/(1-p·bias). Example: count 3 and bias 4 give p = 4 and a first length
                    // of L/5, so the segments are L/5 and 4L/5.
                    pProgress = Math.Pow(bias, 1.0 / (fDisc.count - 2.0)); //Per increment growth
                    pDensity = wallLen * (1 - pProgress) / (1 - pProgress * bias); //Length of first segment
                }
                else
                {
                    pProgress = 1;
                    // With a uniform bias or too few points, every segment is L/(count-1), and a
                    // count below 2 is treated as one segment.
                    pDensity = wallLen / Math.Max(1, fDisc.count - 1); //Length of first segment
                }
            }
        }

        orientEdge.TrackZ();

        //Subsections by goal distance, increment along segment
        var sgIdx = 0;
        var crossThreshold = 0.0;
        var targetStep = 0.0f;
        for (var i = 0; i < orientEdge.Count; i++)
        {
            // Each vertex's Z becomes a requested size. From nodes, the ends use their adjacent
            // segment length and interior vertices use half the distance between their neighbours;
            // points at 0, 2 and 6 along a line give 2, 3 and 4. A discretization's size function
            // is queried directly. Without a discretization, Z stays NaN.
            var z = double.NaN;

            //Compute request size at every vertex
            if (geometryFromNodes & scaleFromNodes)
            {
                //Estimate middle distance for both segments
                if (i == 0)
                    z = (float)orientEdge[0].DistanceTo(orientEdge[1]);
                else if (i + 1 == orientEdge.Count)
                    z = (float)orientEdge[i - 1].DistanceTo(orientEdge[i]);
                else
                    z = 0.5f * (float)orientEdge[i - 1].DistanceTo(orientEdge[i + 1]);
            }
            else if (!scaleFromNodes)
            {
                if (fDisc is not null)
                {
                    if (fDisc.sizeFunction is not null)
                    {
                        z = (float)fDisc.sizeFunction.Query(orientEdge[i]);
                    }
                    else
                    {
                        // wallPoint is the cumulative length at index i-1, or 0 at the start,
                        // minus half the first length. The size then grows linearly with slope
                        // p-1, so with p = 1 every size equals the first length.
                        var wallPoint = (i > 0 ? fCumLen![i - 1] : 0) - 0.5 * pDensity;
                        z = (float)(pDensity + (pProgress - 1) * wallPoint);
                    }
                }
            }
            else
            {
                // When progress passes the threshold, the next node-string vertex is projected
                // onto the line, and its distance along the line becomes the new threshold. The
                // size is the length of the node-string segment ending at that vertex.
                double currentProgress;
                if (i == 0)
                    currentProgress = 0;
                else
                    currentProgress = fCumLen![i - 1];

                if (i == 0 || currentProgress > crossThreshold)
                {
                    if (sgIdx + 1 < scaleEdge!.Count)
                    {
                        ++sgIdx;
                        var nearest = orientEdge.NearestPointOnPolyline(scaleEdge[sgIdx]);
                        crossThreshold = orientEdge.DistanceAlongFast(nearest, ref fCumLen!);
                        targetStep = (float)scaleEdge[sgIdx - 1].DistanceTo(scaleEdge[sgIdx]);
                    }
                }

                z = targetStep;
            }


            orientEdge.Z[i] = z;
        }

        // Unless the shape came from nodes, each segment is upsampled with
        // DiscretizeLine.UpsampleSegment using the sizes at both of its ends, into a new line with
        // Z per point.
        if (!geometryFromNodes & upsample)
        {
            var dsOrientEdge = new Polyline();
            dsOrientEdge.TrackZ();

            dsOrientEdge.Add(orientEdge[0], orientEdge.Z[0]);
            for (var i = 0; i < orientEdge.Count; i++)
                if (i > 0)
                {
                    var tZ = orientEdge.Z[i];
                    DiscretizeLine.UpsampleSegment(orientEdge[i - 1], orientEdge[i], orientEdge.Z[i - 1], orientEdge.Z[i], dsOrientEdge);
                }

            orientEdge = dsOrientEdge;
        }

        // Sizes are computed in face direction, and the result is reversed for orient 1 so it
        // reads along the half-edge.
        if (he.orient == 1) orientEdge.Reverse();

        return orientEdge;
    }


    /// <summary>
    /// Split arc at point, returns the new node created
    /// </summary>
    /// <param name="point"></param>
    /// <param name="tolerance"></param>
    /// <returns></returns>
    public int SplitArc(Point point, double tolerance)
    {
        // Picks the face whose raw line comes closest to the point, counting only distances below
        // tolerance. Returns -1 when no face qualifies or when the nearest spot is an end of that
        // line.
        var minDist = double.MaxValue;
        var minFaceIdx = -1;
        var minSpot = PointOnPolyline.NullPointOnPolyline;
        foreach (var f in FaceIterator())
        {
            var spot = FaceRawLine[f].NearestPointOnPolyline(point, out var dst);
            if (dst < minDist && dst < tolerance)
            {
                minDist = dst;
                minFaceIdx = f;
                minSpot = spot;
            }
        }

        if (minFaceIdx < 0) return -1;

        var oldFaceIdx = minFaceIdx;
        var faceLeftCell = FaceCells[oldFaceIdx][0];
        var faceRightCell = FaceCells[oldFaceIdx][1];

        var splitLine1 = FaceRawLine[oldFaceIdx];
        if (minSpot.Point == splitLine1.First() || minSpot.Point == splitLine1.Last()) return -1;

        // The old face keeps its start node and now ends at the new node. A new face runs from
        // there to the old end, and both node strings are reset to simple geometry.
        var midIdx = AddNode(minSpot.Point);
        var endIdx = FaceNodes[oldFaceIdx][1];

        //Update geometry for modified face. 
        SetFaceNode(oldFaceIdx, 1, midIdx, true);
        FaceRawLine[oldFaceIdx] = splitLine1.SubsectionBefore(minSpot);
        FaceNodeString[oldFaceIdx] = FaceSimpleGeometry(oldFaceIdx);

        //Create new face from mid to end
        var fIdx = AddFace(midIdx, endIdx);
        FaceRawLine[fIdx] = splitLine1.SubsectionAfter(minSpot);
        FaceNodeString[fIdx] = FaceSimpleGeometry(fIdx);

        //Update discretization
        if (FaceDiscretization[oldFaceIdx] != null)
        {
            var disc = FaceDiscretization[oldFaceIdx];
            if (disc.sizeFunction != null)
            {
                // With a size function, the new face gets a discretization from the same size
                // function, and the old face's record is unchanged.
                FaceDiscretization[fIdx] = new DiscretizeLine(disc.sizeFunction);
            }
            else
            {
                //Split number of discrete segments by ratio of arc length
                var lengthA = FaceRawLine[oldFaceIdx].Length;
                var lengthB = FaceRawLine[fIdx].Length;

                // Segments are shared in proportion to length, and the +1 counts the split node as
                // an end of both parts. Example: count 11 with lengths 3 and 7 gives countA
                // 1+(int)(10·3/10)=4 and countB 8, that is 3+7=10 segments as before. Each part
                // keeps at least 2 points.
                var countA = 1 + (int)((disc.count - 1) * lengthA / (lengthA + lengthB));
                var countB = disc.count + 1 - countA;

                FaceDiscretization[oldFaceIdx] = new DiscretizeLine(Math.Max(countA, 2), disc.bias);
                FaceDiscretization[fIdx] = new DiscretizeLine(Math.Max(countB, 2), disc.bias);
            }
        }

        //Left cell update
        if (faceLeftCell >= 0)
        {
            // In the left cell, the new orient-0 half-edge is inserted right after the old one. In
            // the right cell, the orient-1 half-edge is inserted before the old one, since that
            // cell meets the face in reverse.
            var cellHalfEdges = new List<HalfEdge>();
            //Find first instance, add to list, append new half edge.
            foreach (var oldHE in CellFaces[faceLeftCell])
            {
                if (oldHE.fIdx != oldFaceIdx)
                {
                    cellHalfEdges.Add(oldHE);
                    continue;
                }

                cellHalfEdges.Add(oldHE);
                //Add to new edge
                cellHalfEdges.Add(new HalfEdge(fIdx, 0));
            }

            CellFaces[faceLeftCell] = cellHalfEdges;
            SetFaceCell(fIdx, 0, faceLeftCell, true);
        }

        //Right cell update
        if (faceRightCell >= 0)
        {
            //Update right cell reference
            var cellHalfEdges = new List<HalfEdge>();
            //Find first instance, add to list, append new half edge.
            foreach (var oldHE in CellFaces[faceRightCell])
                if (oldHE.fIdx != oldFaceIdx)
                {
                    cellHalfEdges.Add(oldHE);
                }
                else
                {
                    //Add to new edge
                    cellHalfEdges.Add(new HalfEdge(fIdx, 1));
                    cellHalfEdges.Add(oldHE);
                }

            CellFaces[faceRightCell] = cellHalfEdges;
            SetFaceCell(fIdx, 1, faceRightCell, true);
        }

        return midIdx;
    }


    public VirtualConstraints.ConstraintMode ArcRigidity(int fIdx)
    {
        // FIXED applies only to an arc between two distinct cells, neither of them Empty.
        // Outer-edge arcs, breaklines and arcs touching Empty regions get SLIDE_ADD_REMOVE.
        var cells = FaceCells[fIdx];
        if (cells.A < 0 || cells.B < 0)
            return VirtualConstraints.ConstraintMode.SLIDE_ADD_REMOVE;
        //Disconnect interior hydrologic features
        else if (cells.A == cells.B)
            return VirtualConstraints.ConstraintMode.SLIDE_ADD_REMOVE;
        //Completely remove empty space for hydrology. No virtual floating boundaries
        else if (CellRegionMetadata[cells.A].PatchType == PatchType.Empty || CellRegionMetadata[cells.B].PatchType == PatchType.Empty)
            return VirtualConstraints.ConstraintMode.SLIDE_ADD_REMOVE;

        return VirtualConstraints.ConstraintMode.FIXED;
    }

    public IEnumerable<int> CenterlineNodes()
    {
        // Lazily yields each node of the centerline faces once per enumeration; the visited set
        // starts empty each time the sequence is enumerated.
        var visited = new HashSet<int>();
        foreach (var iEdge in FaceIterator())
            if (FaceType[iEdge] == ArcType.CENTERLINE)
                foreach (var nIdx in FaceNodes[iEdge])
                {
                    if (visited.Contains(nIdx)) continue;
                    yield return nIdx;
                    visited.Add(nIdx);
                }
    }
}
