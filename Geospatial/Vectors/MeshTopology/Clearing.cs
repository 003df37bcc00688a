using System;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.IO;
using System.Linq;
using System.Net.Mime;
using System.Numerics;
using System.Text.Json;
using System.Text.Json.Serialization;
using Geospatial.Numerics;
using Utility.Extensions;
using Position = System.ValueTuple<Geospatial.Vectors.Segment, Geospatial.Vectors.Segment, Geospatial.Vectors.Segment>;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Holds constrained polylines as a mesh together with their Delaunay TIN. It simplifies the
/// polylines by removing degree-2 constrained nodes, and reverts any removal whose checks fail.
/// </summary>
public class Clearing
{
    public HashSet<int> arcNodes;
    public Dictionary<Point, int> pointToNode;
    public ConceptualMesh cmesh;
    public double minNormalizedPerimeterRatio;
    public ISizeFunction? sizeFunction;
    /// <summary>
    /// Keyed by the TIN index pair with the smaller index first, so both edge directions share an
    /// entry.
    /// </summary>
    private Dictionary<(int, int), bool> conflictCache;

    public Clearing(double minPerimeterRatio = 0.05)
    {
        arcNodes = new HashSet<int>();
        pointToNode = new Dictionary<Point, int>();
        minNormalizedPerimeterRatio = minPerimeterRatio;
        conflictCache = new Dictionary<(int, int), bool>();
    }

    ///
    ///  SlidingMesh and fields
    public SlidingMesh mesh;

    /// <summary>
    ///  Delaunay triangulator, with ghost points.
    /// </summary>
    public DynamicTINFactory<NativePredicates> DTin;

    /// <summary>
    /// This transformation from the dynamic-mesh indices to the Dynamic TIN indices is
    /// needed because Clearing needs to preprocess the mesh that's passed to it, and it often
    /// puts points where they don't originally do into the Delaunay triangulation.
    /// </summary>
    public List<int> meshNodeToTIN; // Mesh vertex index to tin index of each polygon corner



    /// <summary>
    /// Returns the node at the given point, adding it with the given constraint if it does not exist yet.
    /// </summary>
    private int FindOrAddNode(Point pnt, ConstraintState constraint)
    {
        // Nodes are shared by exact point equality. A point reached again from another polyline
        // keeps the constraint it was first added with.
        if (!pointToNode.TryGetValue(pnt, out var node))
        {
            node = mesh.AddNode(pnt);
            pointToNode[pnt] = node;
            mesh.NodeConstraints[node] = constraint;

            // If the constraint is on an exterior ring, start off the point on a constrained node exactly
            // on the polyline. This might have to become more complex, in the case of stitching a hole,
            // for example.
            if (constraint >= 0)
                mesh.UpdatePointOnPolyline(node);
        }
        return node;
    }

    /// <summary>
    /// This is a centralized method for more complicated work in ordering the polyline, identifying
    /// which nodes are or are not constrained, and providing definitions of the constraint faces for
    /// precise handling as elements are generated.
    /// </summary>
    /// <param name="polyline"></param>
    /// <param name="closed"></param>
    /// <param name="constraint"></param>
    public void AddPolyline(Polyline polyline, bool closed, ConstraintState constraint)
    {
        var prv = FindOrAddNode(polyline[0],constraint);
        var first = prv;
        for (int i = 1; i < polyline.Count; i++)
        {
            var nxt = FindOrAddNode(polyline[i],constraint);
            // The closing face is added only when closed is set. Open polylines leave their ends
            // unjoined.
            var fIdx = mesh.AddFace(prv,nxt,-99,-99);
            mesh.FaceConstraints[fIdx] = constraint;
            prv=nxt;
        }
        if (closed)
        {
            var fIdx = mesh.AddFace(prv, first, -99, -99);
            mesh.FaceConstraints[fIdx] = constraint;
        }
    }

    /// <summary>
    /// Triangulates the mesh into DTin and builds the map from mesh nodes to TIN points,
    /// skipping the 8 ghost points.
    /// </summary>
    public void InitializeTin()
    {
        // The identity map means Tin.Z holds the mesh node index of each TIN point.
        DTin = mesh.TriangulateMesh<NativePredicates>(nIdx => nIdx); // The annoying Clearing data structure stores stuff weirdly.
        meshNodeToTIN = new List<int>(mesh.NodeCount);
        for (int i = 0; i < mesh.NodeCount; i++)
            meshNodeToTIN.Add(-1);
        var tin = DTin.Tin;
        // TIN points 0 to 7 are ghost points. Mesh nodes that have no TIN point keep -1.
        for (int i = 8; i < tin.Count; i++)
        {
            var mIdx = (int)tin.Z[i]; // mesh node idx
            meshNodeToTIN[mIdx] = i;
        }
    }

    /// <summary>
    /// In this function, we delete constrained vertices of degree 2 in order to simplify
    /// the polyline a little. The optional size function avoids killing small features
    /// on the constraint polygon.
    /// </summary>
    public void Simplify()
    {
        // Rebuilt on every call so that meshNodeToTIN matches the current mesh.
        InitializeTin(); // Initialize the TIN again

        TinEditLog log = new();



        // Find deg 2 nodes to remove, and store them in a convenient sorted structure
        arcNodes = new HashSet<int>();
        foreach (var nIdx in mesh.NodeIterator())
        {
            if (mesh.NodeConstraints[nIdx] < 0) continue;
            if (mesh.NodeDegree(nIdx) != 2) continue;
            arcNodes.Add(nIdx);
        }

        var didSmth = true;
        HashSet<int> deferred= new HashSet<int>();
        // Each pass clears deferred, so nodes rejected earlier are retried after their neighbours
        // have changed. Passes stop once a pass removes nothing.
        while (didSmth)
        {
            deferred.Clear();
            didSmth = false;

            int node;
            // Tries candidates from the smallest triangle area upward. A rejected node is
            // deferred. The loop stops at the first successful removal or when no candidates
            // remain.
            do
            {
                node = -1;
                var cost = double.MaxValue;
                foreach (var nIdx in arcNodes)
                {
                    if(deferred.Contains(nIdx)) continue;
                    var adj = mesh.NodeToHalfEdges(nIdx);
                    var prv = mesh.HalfEdgeNodeForward(adj[0]);
                    var arcNode = nIdx;
                    var nxt = mesh.HalfEdgeNodeForward(adj[1]);
                    var p = mesh.NodePoints[arcNode];
                    double newCost = Math.Abs(Triangle.ComputeArea(mesh.NodePoints[prv], mesh.NodePoints[arcNode], mesh.NodePoints[nxt]));
                    if (sizeFunction != null)
                    {
                        double size = sizeFunction.Query(p);
                        // Removals whose new edge would be longer than 1.5 times the local size
                        // get cost MaxValue. For example, size 10 rejects a span of 16, which is
                        // above 15. Because cost starts at MaxValue and the comparison is strict,
                        // such nodes are never picked.
                        if (mesh.NodePoints[prv].DistanceTo(mesh.NodePoints[nxt]) > 3 * size / 2.0)
                        {
                            newCost = Double.MaxValue;
                        }
                    }

                    if (newCost < cost)
                    {
                        cost = newCost;
                        node = nIdx;
                    }
                }

                // No candidate is left, so node stays -1 and this pass counts as doing nothing.
                if (node < 0) break;
                deferred.Add(node);
            } while (!MaybeRemoveArcNode(node, log));

            if (node >= 0)
                didSmth = true;
        }


    }

    /// <summary>
    /// This function takes as input an arc node, one in arcNodes, and tries to replace its two
    /// faces by a single face joining its neighbours A and B. The removal is reverted if the
    /// segment from A to B violates constraints, lowers triangle quality, or conflicts with
    /// the sub-face geometry of the constrained faces.
    /// </summary>
    public bool MaybeRemoveArcNode(int arcNode, TinEditLog tinEditLog)
    {
        // These are assigned only further down. RevertMesh, which captures them, is called only
        // after that point.
        int fIdx;
        List<int> deletedFaces;

        var triDefs=DTin.Tin.TriangleDefinition;
        var triStart = 0;
        DTin.Tin.FindTriangleContainingPoint(mesh.NodePoints[arcNode], ref triStart);
        var adj = mesh.NodeToHalfEdges(arcNode);
        var prv = mesh.HalfEdgeNodeForward(adj[0]);
        var arcNode2 = arcNode;
        var nxt = mesh.HalfEdgeNodeForward(adj[1]);

        var prevTin = meshNodeToTIN[prv];
        var nxtTin = meshNodeToTIN[nxt];

        // Rejected before any edit, when the new A-B segment would cross a constraint other than
        // those at the arc node.
        if (DTin.SegmentViolatesConstraints(prevTin,nxtTin, ref triStart,meshNodeToTIN[arcNode2]))
        {
            return false;
        }

        var prevHE = adj[0];
        var color = mesh.FaceConstraints[prevHE.fIdx];
        var edgeNeighbor = DTin.Tin.FindEdge(meshNodeToTIN[arcNode2], meshNodeToTIN[prv], ref triStart, false);
        // Side flags of the A-arc edge are recorded before editing, so the new A-B edge can take
        // over which side is deleted.
        var adeleted = triDefs[edgeNeighbor.ATriangleIndex].IsDeleted;
        var bdeleted = triDefs[edgeNeighbor.BTriangleIndex].IsDeleted;

        /////
        /// Slow, but no easy alternative
        tinEditLog.Clear();
        conflictCache.Clear();

        //We unconstrain them so the DTin.DynDeletePoint works.
        DTin.UnconstrainEdge(meshNodeToTIN[arcNode2], meshNodeToTIN[prv], ref triStart,tinEditLog);
        DTin.UnconstrainEdge(meshNodeToTIN[arcNode2], meshNodeToTIN[nxt], ref triStart,tinEditLog);
        DTin.DynDeletePoint(meshNodeToTIN[arcNode2], ref triStart,tinEditLog,false);
        // Captured before meshNodeToTIN is reset to -1 below.
        int origTinPointIdx = meshNodeToTIN[arcNode2];
        // Reinsertion gives the arc node a new TIN index. The old slot is set to NaN, both arc
        // edges are constrained again, and the side flags are copied back from the A-B edge.
        void RevertTin()
        {
            var currEdge = DTin.Tin.FindEdge(meshNodeToTIN[prv], meshNodeToTIN[nxt], ref triStart, false);
            var adldeleted = triDefs[currEdge.ATriangleIndex].IsDeleted;
            var bdldeleted = triDefs[currEdge.BTriangleIndex].IsDeleted;
            DTin.UnconstrainEdge(meshNodeToTIN[prv], meshNodeToTIN[nxt], ref triStart, null);
            DTin.DynInsertPoint(mesh.NodePoints[arcNode2], ref triStart, true, out var pIdx);
            DTin.Tin.Z[pIdx] = arcNode2;
            DTin.Tin.Points[origTinPointIdx] = new Point(double.NaN, double.NaN);
            meshNodeToTIN[arcNode2] = pIdx;
            DTin.ConstrainEdge(meshNodeToTIN[arcNode2], meshNodeToTIN[prv], false, -1, ref triStart, null);
            DTin.ConstrainEdge(meshNodeToTIN[arcNode2], meshNodeToTIN[nxt], false, -1, ref triStart, null);
            RepairIsDeleted(currEdge, adldeleted, bdldeleted, meshNodeToTIN[arcNode2], meshNodeToTIN[prv],ref triStart);
            RepairIsDeleted(currEdge, adldeleted, bdldeleted, meshNodeToTIN[arcNode2], meshNodeToTIN[nxt],ref triStart);
        }

        void RevertMesh()
        {
            mesh.DeleteFace(fIdx, true);
            mesh.UndeleteNode(arcNode2);
            foreach(var idx in deletedFaces)
                mesh.UndeleteFace(idx);
        }
        /////

        meshNodeToTIN[arcNode2] = -1;
        DTin.ConstrainEdge(meshNodeToTIN[prv], meshNodeToTIN[nxt], false, -1, ref triStart,tinEditLog);
        RepairIsDeleted(edgeNeighbor, adeleted, bdeleted, meshNodeToTIN[prv], meshNodeToTIN[nxt],ref triStart);

        if (minNormalizedPerimeterRatio > 0)
        {
            // With the default ratio of 0.05, the threshold is 0.219346 × 0.05 ≈ 0.01097.
            var idealRatio = 0.219346;
            double minRatio = Double.MaxValue;
            // If no triangles were created, minRatio stays MaxValue and the check passes.
            foreach (var triIdx in tinEditLog.CreatedTriangles)
            {
                Triangle tri = new Triangle(DTin.Tin.Points[triIdx.Item1],DTin.Tin.Points[triIdx.Item2],DTin.Tin.Points[triIdx.Item3]);
                var pRatio = tri.PerimeterRatio;
                minRatio = Math.Min(minRatio,pRatio);
            }

            // The removal is rejected only if every triangle it removed had a ratio above the new
            // minimum, meaning the worst quality got worse.
            if (minRatio < idealRatio * minNormalizedPerimeterRatio)
            {
                // This can happen if deleting any one triangle would drop the minimum reciprocal
                // perimeter
                bool everythingIsWorse = true;
                foreach (var triIdx in tinEditLog.DeletedTriangles)
                {
                    Triangle tri = new Triangle(DTin.Tin.Points[triIdx.Item1], DTin.Tin.Points[triIdx.Item2],
                        DTin.Tin.Points[triIdx.Item3]);
                    var pRatio = tri.PerimeterRatio;
                    if (pRatio <= minRatio)
                    {
                        everythingIsWorse = false;
                        break;
                    }
                }

                if (everythingIsWorse)
                {
                    // Delete failed. Revert to original.
                    RevertTin();
                    return false;
                }
            }
        }


        ////
        /// We have to delete  the deg-2 node before trying to add the
        /// new face, due to half edge structure restrictions
        mesh.DeleteNodeCascade(arcNode2,out deletedFaces);

        // Faster, but still slow.
        fIdx = mesh.AddFace(prv, nxt, -99, -99);
        // The merged face takes the constraint of the face on the adj[0] side.
        mesh.FaceConstraints[fIdx] = color;


        ////
        /// Revert test and revert code, all the way up until we determine it's safe to delete this node.
        foreach (var t in tinEditLog.CreatedTriangles)
        {
            var pIdcs = new[] { t.Item1, t.Item2, t.Item3 };
            for (int j = 0; j < 3; j++)
            {
                var tA = pIdcs[j];
                var tB = pIdcs[(j + 1) % 3];

                // Ignore ghost points
                if (tA < 8 || tB < 8) continue;

                var idxA = (int)DTin.Tin.Z[tA];
                var idxB = (int)DTin.Tin.Z[tB];
                if (mesh.NodeConstraints[idxA] == ConstraintState.FREE ||
                    mesh.NodeConstraints[idxB] == ConstraintState.FREE)
                    continue;
                var fIdxNew = mesh.NodesToHalfEdge(idxA, idxB).fIdx;
                if (fIdxNew < 0) continue; // This happens when the TIN in triangle is on the exterior
                if (mesh.FaceConstraints[fIdxNew] < 0) continue;

                if (TinEdgeConflictsCached(fIdxNew, ref triStart))
                {
                    RevertMesh();
                    RevertTin();
                    return false;
                }
            }
        }

        // On success the deleted point's old TIN slot is marked NaN.
        DTin.Tin.Points[origTinPointIdx] = new Point(double.NaN, double.NaN);
        // Neighbours A and B keep degree 2, so they stay candidates.
        arcNodes.Remove(arcNode);
        return true;
    }


    /// <summary>
    /// Results are cached per TIN pair. Later checks of the same pair within one removal attempt reuse the stored answer.
    /// </summary>
    private bool TinEdgeConflictsCached(int arcFIdx,ref int triStart)
    {
        var tinA= meshNodeToTIN[mesh.FaceNodes[arcFIdx].A];
        var tinB=meshNodeToTIN[mesh.FaceNodes[arcFIdx].B];
        (int,int) asKey;
        if (tinA > tinB)
        {
            asKey = (tinB, tinA);
        }
        else
        {
            asKey = (tinA,tinB);
        }

        var result = false;
        if (conflictCache.TryGetValue(asKey, out result))
        {
            return result;
        }

        var Q = mesh.ComputeSubFaceGeometry(arcFIdx, true, 1f);
        // The face geometry is only its two end points, so the face conflicts exactly when the TIN
        // has no edge between them.
        if (Q.Count == 2)
        {
            // REQUIRES that the edges have already been constrained,
            // even if they're actually deleted.

            // This marks bad placements and over-simplifies a few
            // things. Should be okay when it's not flipped again
            // later.

            result = DTin.Tin.FindEdge(tinA, tinB, ref triStart, false).IsNull();
        }
        else
        {
            result = TinEdgeConflicts(tinA, tinB, Q, ref triStart);
        }
        conflictCache[asKey] = result;
        return result;

    }
    /// <summary>
    /// Restores the IsDeleted flags on both sides of the edge between pA and pB from those of the original edge.
    /// </summary>
    /// <param name="origEdge"></param>
    /// <param name="origADeleted"></param>
    /// <param name="origBDeleted"></param>
    /// <param name="pA"></param>
    /// <param name="pB"></param>
    protected void RepairIsDeleted(EdgeDefinition origEdge, bool origADeleted, bool origBDeleted, int pA, int pB,ref int triStart)
    {
        EdgeDefinition edge = DTin.Tin.FindEdge(pA,pB, ref triStart,false);
        bool ADeleted;
        bool BDeleted;
        // With ||, a single matching end point decides the orientation. Equal directions copy the
        // flags, reversed ones swap them, and anything else throws.
        if (origEdge.APointIndex == edge.APointIndex || origEdge.BPointIndex == edge.BPointIndex)
        {
            ADeleted = origADeleted;
            BDeleted = origBDeleted;
        }
        else if (origEdge.APointIndex == edge.BPointIndex || origEdge.BPointIndex == edge.APointIndex)
        {
            ADeleted = origBDeleted;
            BDeleted = origADeleted;
        }
        else
        {
            throw new DynamicMeshException("Edge IsDeleted corrupted");
        }

        FloodFillIsDeleted(edge.ATriangleIndex,ADeleted);
        FloodFillIsDeleted(edge.BTriangleIndex, BDeleted);
    }

    /// <summary>
    /// Flood-fills the specified IsDeleted value from tri0 across unconstrained triangle faces of the raw TIN.
    /// </summary>
    protected void FloodFillIsDeleted(int tri0, bool IsDeleted)
    {
        // Depth-first fill. It stops at constrained faces and at triangles that already hold the
        // value. maxCount caps the work at three times the triangle count.
        var Q = new List<int>(){tri0};
        var triDefs = DTin.Tin.TriangleDefinition;
        int maxCount = DTin.Tin.TriangleCount * 3;
        while (maxCount-- > 0 && Q.Count > 0)
        {
            var dtI = Q.Last();
            Q.RemoveAt(Q.Count - 1);
            var tri = triDefs[dtI];
            if (tri.IsDeleted != IsDeleted)
            {
                tri.IsDeleted = IsDeleted;
                triDefs[dtI] = tri;

                for (int e012 = 0; e012 < 3; e012++)
                {
                    int neighbor = tri.AdjacentTriangleIdx(e012);
                    if (neighbor >= 0)
                    {
                        if (triDefs[neighbor].IsDeleted != IsDeleted && !DTin.TriFaceIsConstrained(dtI, e012))
                        {
                            Q.Add(neighbor);
                        }
                    }
                }
            }
        }
    }




    /// <summary>
    /// Returns true when there is no TIN edge from pFrom to pTo, or when the polyline leaves the
    /// two triangles sharing that edge.
    /// </summary>
    public bool TinEdgeConflicts(int pFrom, int pTo, Polyline multipoint,ref int tri)
    {
        var tin = DTin.Tin;
        EdgeDefinition edg = tin.FindEdge(pFrom, pTo, ref tri, false);
        if(edg.IsNull()) return true;
        var triDefs = tin.TriangleDefinition;
        var triDefA = triDefs[edg.ATriangleIndex];
        var triDefB = triDefs[edg.BTriangleIndex];

        var points = new[]
        {
            tin.Points[triDefB.EdgePointB((edg.BEdge012+1)%3)],
            tin.Points[triDefB.EdgePointA((edg.BEdge012+1)%3)],
            tin.Points[triDefA.EdgePointB((edg.AEdge012+1)%3)],
            tin.Points[triDefA.EdgePointA((edg.AEdge012+1)%3)],
        };
        var pCovered = TrianglePairCovers(points, multipoint);
        return !pCovered;
    }


    /// <summary>
    /// Checks if a multipoint is contained completely within a pair of triangles constructed from a 4-point diagonal
    /// arrangement.
    /// </summary>
    /// <param name="points">Vertices arranged so that {1,3} are the diagonal shared by the two triangles</param>
    /// <param name="pline"></param>
    /// <returns></returns>
    public static bool TrianglePairCovers(Point[] points, Polyline pline, double tolerance = 1e-5)
    {
        var tris = new Triangle[]
        {
            new(points[1], points[3], points[2]),
            new(points[3], points[1], points[0]),
        };
        // Both triangles list the diagonal ends first, so their Weight2 belongs to the vertex off
        // the diagonal.
        Segment diagonal = new Segment(points[1], points[3]);

        int priorTri = -1, tri = -1;
        BarycentricWeights priorW = new(), w = new();
        foreach (var (pnt, i) in pline.WithIndex())
        {
            if (tris[0].Contains(pnt, out w))
            {
                tri = 0;
            }
            else if (tris[1].Contains(pnt, out w))
            {
                tri = 1;
            }
            else
            {
                return false;
            }

            // A switch between triangles from one point to the next is allowed if the step crosses
            // the diagonal, or if either point has Weight2 within tolerance.
            if (i > 0)
            {
                if (priorTri != tri)
                {
                    var testSeg = new Segment(pline[i - 1], pline[i]);
                    if (!testSeg.Intersects(diagonal, 1e-6) && priorW.Weight2 > tolerance && w.Weight2 > tolerance)
                    {
                        return false;
                    }
                }
            }

            priorTri = tri;
            priorW = w;

        }

        return true;
    }

    /// <summary>
    /// Copies the non-deleted faces from DTin into mesh as cells, then fills in missing face geometry.
    /// </summary>
    public void CopyTinFacesToMesh()
    {
        var tin = DTin.Tin;
        var triDefs = tin.TriangleDefinition;
        // Tin.Z turns TIN points back into mesh nodes. CREATE_OR_EXISTING reuses cells that
        // already exist.
        for (int tri = 0; tri < tin.TriangleCount; tri++)
        {
            if (!triDefs[tri].IsDeleted)
            {
                var triDefn = triDefs[tri];
                var pt0 = (int)tin.Z[triDefn.p0];
                var pt1 = (int)tin.Z[triDefn.p1];
                var pt2 = (int)tin.Z[triDefn.p2];
                mesh.AddCellFromNodes(new List<int>() { pt0, pt1, pt2 }, ElementMode.CREATE_OR_EXISTING);
            }
        }

        var cellIndex = mesh.CellIndex();
        foreach (var fIdx in mesh.FaceIterator())
        {
            // Only faces that have no geometry yet get it computed.
            if(mesh.FaceSmoothLine[fIdx]==null)
                mesh.FaceSmoothLine[fIdx] = mesh.ComputeValidSubFaceGeometry(fIdx, true, 0f);
        }
    }


    public void DumpToJson(List<List<object>>? extra = null)
    {
        var cmd = new List<List<object>>()
        {
            new() {"SET", "cg_raw", cmesh},
            new() {"SET", "g_raw", mesh},
        };
        if (DTin != null)
        {
            cmd.Add(new() { "SET", "dt_raw", DTin.Tin });
        }
        else
        {
            cmd.Add(new() { "PYTHON", "dt_raw=None" });
        }

        cmd.Add(new()
        {
            "PYTHON", @"
cg=json_to_mesh(cg_raw)
g=json_to_mesh(g_raw)
fig,ax=plt.subplots(num=1,clear=1)
ax.set_adjustable('datalim')
g.plot_edges(ax = ax, color = 'm') #, subedges='smoothStringXY')
g.plot_cells(ax = ax, color = 'orange', alpha = 0.4, zorder = -1, subedges='smoothStringXY')
cg.plot_edges(ax=ax, color='r',lw=1.0, subedges='rawStringXY')
if dt_raw is not None:
    dt=json_to_mesh(dt_raw)
    dt.plot_edges(ax=ax,color='0.5',alpha=0.4,lw=0.5)
"
        });
        if (extra != null)
            cmd.AddRange(extra);

        // Each call overwrites this file.
        var file = @"C:\Temp\cmd.json";
        using var stream = File.Create(file);
        JsonSerializerOptions jso = new()
        {
            WriteIndented = true,
            NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
            Converters =
            {
                new TinJsonConverter()
            }
        };
        JsonSerializer.Serialize(stream, cmd, jso);
    }
}
