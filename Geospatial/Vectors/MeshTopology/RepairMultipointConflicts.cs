using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Extensions;

namespace Geospatial.Vectors.MeshTopology;

// clear out conflicting constraints by removing faces, with the old polylines saved as conduit-arcs, create TINs of conflict resolution faces, insert them, 

public class RepairMultipointConflicts
{
    /// A less-successful algorithm than anything else to clean up multipoint conflicts
    /// in triangulation of constraints as found in ConceptualMesh class.
    /// For use when each face has no more than one multipoint.
    public SlidingMesh mesh;
    public ConceptualMesh cmesh;
    public DynamicTINFactory<NativePredicates> DTin = null;
    public List<Clearing> clearings = null;
    public double minPerimeterRatio = 0.2;

    public RepairMultipointConflicts(SlidingMesh mesh, ConceptualMesh cmesh)
    {
        this.mesh = mesh;
        this.cmesh = cmesh;
    }

    /// <summary>
    /// Returns false only when no clearing was produced. Faces may still have been simplified by
    /// the conflict search, so the mesh can change even then.
    /// </summary>
    public bool Process() // Call after loading meshes optimizing for small faces compared to their constraint polylines
    {
        var clearings = ClearAndRefineConflicts();
        if (clearings.Count == 0) 
        { // no nead for additional editing
            return false;
        }
            
        var toBeSmoothed = new List<int>();
        // One map variable is passed by ref to every merge, so it carries across all clearings.
        Dictionary<int,int> nodeMap = null;
        for (var clearIdx = 0; clearIdx < clearings.Count; ++clearIdx) {
            var clearing = clearings[clearIdx];
            clearing.Simplify();
            clearing.CopyTinFacesToMesh();
            mesh.MergeMesh(clearing.mesh,out _,out var newFaces,out _, ref nodeMap);
            foreach (var hfe in newFaces)
            {
                if (hfe.fIdx < 0)
                {
                    continue;
                }

                // Only unconstrained faces from the merged clearings are collected. They are
                // merged once, after every clearing is back in the mesh.
                if (mesh.FaceConstraints[hfe.fIdx] < 0)
                {
                    toBeSmoothed.Add(hfe.fIdx);
                }
            }
        }

        mesh.MergeTriangles(toBeSmoothed);
        return true;
    }
 
    // a utility as part of multipoint conflict repair
    public static bool EndPointIntersection(PointOnPolyline intersection, int segCount)  {
        // The tolerance covers only the first and last segment. For example, fraction 0.0000005 on
        // segment 0 counts as the start point.
        const double eps = 0.000001;
        if (intersection.SegmentIndex == 0 && intersection.Fraction <= eps) {
            return true;
        }
        if (intersection.SegmentIndex+1 == segCount && intersection.Fraction >= 1-eps) {
            return true;
        }

        // An index equal to the segment count, one past the last segment, also counts as an end.
        return (intersection.SegmentIndex == segCount);
    }
        
    public static bool PolylinesConflict(Polyline plineA, Polyline plineB)
    {
        // Two straight lines sharing endpoints cannot cross in a way that needs repair.
        if (plineA.PointCount == 2 && plineB.PointCount == 2)
        {
            // If both polyline constraints are just lines, then no conflict is possible
            return false;
        }

        for (var aIdx = 0; aIdx < plineA.SegmentCount; ++aIdx)
        {
            var Aseg = plineA.Segments[aIdx];
            for (var bIdx = 0; bIdx < plineB.SegmentCount; ++bIdx)
            {
                var Bseg = plineB.Segments[bIdx];
                if (Aseg.IntersectPointCheckNodes(Bseg, out _, out _, out var AFraction, out var BFraction))
                {
                    // The given face constraints overlap exactly or an endpoint of A crosses the interior of B or vice-versa
                    var AIsEnd = (aIdx==0 && AFraction == 0) || (aIdx == plineA.SegmentCount -1 && AFraction == 1);
                    var BIsEnd = (bIdx==0 && BFraction == 0) || (bIdx == plineB.SegmentCount -1 && BFraction == 1);
                    // A touch is allowed only when it is an endpoint of both polylines. Any other
                    // intersection is a conflict.
                    if (!AIsEnd || !BIsEnd)
                    {
                        return true;
                    }
                }
            }
        }
        return false;
    }

    /// <summary>
    /// Appends (interior face, other face) pairs to conflictsToRepair. Pairs that were resolved by
    /// simplifying are not added.
    /// </summary>
    public void SimplifyMultipointConflicts(List<Tuple<int,int>> conflictsToRepair)
    {
        // Updates conflictsToRepair with face pairs that need resolving
        // handling of conflict chaining when multiple successive faces have conflicts with the interior face face
        void ChaseForeignConflicts(int fIdx, Polyline pline, int cIdx, int fOmitIdx)
        {
            // A negative cell index means there is no cell on that side, so there is nothing to
            // chase.
            if (cIdx < 0)
            {
                return; 
            }

            for (var ccfIdx = 0; ccfIdx < mesh.CellFaces[cIdx].Count; ccfIdx++)
            {
                var ccHe = mesh.CellFaces[cIdx][ccfIdx];
                // Skips the face the chase came through, so it does not immediately step back.
                if (ccHe.fIdx == fOmitIdx)
                {
                    continue;
                }

                var ccPline = mesh.FaceSmoothLine[ccHe.fIdx];
                if (PolylinesConflict(pline, ccPline))
                {
                    conflictsToRepair.Add(new Tuple<int, int>(fIdx,ccHe.fIdx));
                    // recurse to find more conflicts
                    ChaseForeignConflicts(fIdx,pline, mesh.HalfEdgeToOppositeCell(ccHe), ccHe.fIdx);
                }
            }
        }
            
        //find intersections on all cell faces
        IEnumerable<int> cIdxPool = mesh.CellIterator();
        var _conflictsTemp = new List<int>();
        // The first pass checks every cell. Later passes recheck only the cells touching faces
        // that were simplified, and the loop ends when a pass simplifies nothing.
        while (cIdxPool.Any())
        {
            var _refreshed = new HashSet<int>();
            foreach (var cIdx in cIdxPool)
            {
                // Each unordered pair of faces in a cell is tested once.
                for (var fIdxAidx = 0; fIdxAidx < mesh.CellFaces[cIdx].Count-1; ++fIdxAidx)
                {
                    var faceA = mesh.CellFaces[cIdx][fIdxAidx];
                    var Aline = mesh.FaceSmoothLine[faceA.fIdx];
                    for (var fIdxBidx = fIdxAidx+1; fIdxBidx < mesh.CellFaces[cIdx].Count; ++fIdxBidx)
                    {
                        var faceB = mesh.CellFaces[cIdx][fIdxBidx];
                        var Bline = mesh.FaceSmoothLine[faceB.fIdx];
                        
                        if (PolylinesConflict(Aline, Bline))
                        {
                            _conflictsTemp.Clear();
                            // maybe one can be concatenated with its neighbor to resolve the conflict
                            if (MaybeResolveBySimplifying(faceA.fIdx, Aline, faceB.fIdx, Bline, _conflictsTemp))
                            {
                                foreach (var eIdx in _conflictsTemp)
                                {
                                    //add both cells of the modified faces to the list of faces to work on
                                    foreach (var refreshedCell in mesh.FaceCells[eIdx])
                                    {
                                        // Negative cell indices are not real cells and are not
                                        // rechecked.
                                        if (refreshedCell >= 0)
                                        {
                                            _refreshed.Add(refreshedCell);
                                        }
                                    }
                                }

                                // A simplified pair is settled and is not queued for repair.
                                continue;
                            }
                           
                            // One of the interfeering constrained faces must be exact. faceA for now
                            if (FaceIsExact(faceA.fIdx))
                            {
                                // Use faceA as the interior face
                                conflictsToRepair.Add(new Tuple<int, int>(faceA.fIdx, faceB.fIdx));
                            }
                            else if (FaceIsExact(faceB.fIdx))
                            {
                                // use faceB as the interior face
                                conflictsToRepair.Add(new Tuple<int, int>(faceB.fIdx, faceA.fIdx));
                            }
                            else
                            {
                                // This is reached when neither face is exact.
                                throw new Exception("Repair assumes one face is exact");
                            }
                            // handle any progressive conflicts introduced
                            ChaseForeignConflicts(faceA.fIdx, Aline, mesh.HalfEdgeToOppositeCell(faceB),faceB.fIdx);
                            ChaseForeignConflicts(faceB.fIdx, Bline, mesh.HalfEdgeToOppositeCell(faceA),faceA.fIdx);
                        }
                    }
                }
            }
            cIdxPool = _refreshed;
        }
    }

    
    /*
     *  Each mesh face that conflicts falls into one of 5 categories
     *  1) exact tracks (arc) face 
     *  2) too small straight or concave face (concave means 2 adjacent faces angled concave to each other) that should be concatenated with 
     *     a neighbor face (keep borders nearest coast exact)
     *  3) too close to a neighbor face (or part of it) on opposite sides of a border, (both faces on an exact border)
     *  4) special cases
     *  5) A face that is part of the exact border that borders the other face that is not exact.
     *  
     *   The following algorithm handles the last two cases
     *   The exposed face that dooesn't have both of it's neighbors deleted is the one that's lost
     *      because the conflict resolution uses the polyline and the vertices of the unconflicting face's neighbors.
    */
       
    public bool FaceIsExact(int fIdx)
    {
        var ctrIdx = (int)mesh.FaceConstraints[fIdx];
        // A negative constraint index marks an unconstrained face, which is never exact.
        if (ctrIdx < 0)
        {
            return false;
        }

        return cmesh.FaceDiscretization[mesh.constraints[ctrIdx].arcIdx].followExactly;
    }
    
    /// <summary>
    /// Returns true after simplifying one face when neither is exact. Returns false when exactly
    /// one is exact, leaving the pair for clearing. Throws when both are exact.
    /// </summary>
    private bool MaybeResolveBySimplifying(int fIdxA, Polyline plineA, int fIdxB, Polyline plineB,
        List<int> modifiedFaces)
    {
        var aIsExact = FaceIsExact(fIdxA);
        var bIsExact = FaceIsExact(fIdxB);
        if (aIsExact == false && bIsExact == false)
        {
            //simply neither is exact, so simplify either one or the other (or possibly even both) all the way down to 2 points
            // this ignores the possibility for triangulation modifications as part of a conflict resolution repair
            ResolveBySimplifying(fIdxA,plineA,fIdxB,plineB,modifiedFaces);
            return true;
        }

        if (aIsExact && (bIsExact == false))
        {
            //The b face is too close to a, so the b face needs to be collapsed
            return false;
        }
            
        if (bIsExact && (aIsExact == false))
        {
            //The a face is too close to b, so the a face needs to be collapsed
            return false;
        }

        throw new MeshGenerationException("Conflict between two constrained faces shouldn't be possible");
    }
    
    private void ResolveBySimplifying(int fIdxA, Polyline plineA, int fIdxB, Polyline plineB, List<int> modifiedFaces)
    {
        // Only one face is simplified per call. B is chosen only when A is already a straight
        // segment.
        if (plineA.PointCount == 2)
        {
            // simplify B because its original geometry is not exactly the tightest
            mesh.FaceSmoothLine[fIdxB] = mesh.FaceSimpleGeometry(fIdxB);
            modifiedFaces.Add(fIdxB);
            return;
        }

        // simplify A because its original geometry is not exactly the tightest
        mesh.FaceSmoothLine[fIdxA] = mesh.FaceSimpleGeometry(fIdxA);
        modifiedFaces.Add(fIdxA);
    }

    // This function will copy the list of exposed edges, process removing the faces with at least one constrained vertex using
    //expensive calculations along the way to minimize the modification and to remove them from the exposed edge list.
    // What remains, may or may not still be too small.  Often more faces are too small after this stage than are
    // too small before this stage, especially because faces with a single (1) constrained vertex are not changed.
    
    private struct ArcFace
    {
        public int fIdx;
        /// <summary>
        /// Links to another deleted face's key. Following the links ends at a root that points to
        /// itself, which names the whole clearing. Because this is a struct, changes must be
        /// written back to the dictionary.
        /// </summary>
        public int clearingIdx;
        /// <summary>
        /// Stays null for unconstrained faces.
        /// </summary>
        public Polyline polyline = null;

        public ArcFace(int fIdx, int clearingIdx)
        {
            this.fIdx = fIdx;
            this.clearingIdx = clearingIdx;
        }
    };

    // Returns the clearings.  If there are none, then no modifications were required/made.
    public List<Clearing> ClearAndRefineConflicts()
    {
        var clearings = new List<Clearing>();
        // Clearing cell ids are CLEARING_BASE minus a face index, so face 5 gives -105 and face 0
        // gives -100. The same formula maps -105 back to 5.
        var CLEARING_BASE = -100; //(-99) is the base adress for cell 0 so everything adress less than this one is one of the small clearing cells
        var facesWithConflicts = new List<int>();

        // Step 1:  Resolve Multipoint constraint conflicts
        var deletedArcFaces = new Dictionary<int, ArcFace>();
        var conflictsToRepair = new List<Tuple<int, int>>();
        SimplifyMultipointConflicts(conflictsToRepair);

        foreach (var conflict in conflictsToRepair)
        {
            facesWithConflicts.Add(conflict.Item1);
            facesWithConflicts.Add(conflict.Item2);
        }

        Func<int, int> clrIdxFromfIdx = fIdx => { return CLEARING_BASE - fIdx; };
        Func<int, int> clrIdxFromcIdx = cIdx => { return CLEARING_BASE - cIdx; };
        Func<int, int> clrNumVal = clearIdx =>
        {
            // Follows links to the root in at most FaceCount steps and throws if none is reached.
            // An index absent from deletedArcFaces throws on lookup.
            for (var i = mesh.FaceCount; i > 0; --i)
            {
                var next = deletedArcFaces[clearIdx].clearingIdx;
                if (next == clearIdx)
                {
                    return clearIdx;
                }
                clearIdx = next;
            }

            throw new DynamicMeshException("Clearing index resolution failed");
        };
        // Joins two clearings by pointing B's root at A's root.
        Action<int, int> clrCompress = (clearA, clearB) =>
        {
            clearA = clrNumVal(clearA);
            clearB = clrNumVal(clearB);
            if (clearA != clearB)
            {
                var tempX = deletedArcFaces[clearB];
                tempX.clearingIdx = clearA;
                deletedArcFaces[clearB] = tempX;
            }
        };
        
        HashSet<HalfEdge> allExposed= null;
        // options are 1) delete the face until there are no neighbor constraints with which to conflict,
        //             2) compromise the placement of the neighbor constraint to reduce the conflict,
        //             3) change this constraint so that treated like lines by its discretization  
        //             4) lower the priority of the conflicted neighbor so it gets compromised more easily
        //             5) actively place a buffer polyline between these constraints that will get smoothed on the right side.

        void DeleteTrisWithConflictedNodes(int fIdx)
        {
            // This function does not handle colinear constraints
            var rGstFace = fIdx;
            // A face bordering an existing clearing joins that clearing. If both sides are
            // clearings, the two are merged.
            if (mesh.FaceCells[fIdx].A < CLEARING_BASE)
            {
                rGstFace = clrIdxFromcIdx(mesh.FaceCells[fIdx].A);
                if (mesh.FaceCells[fIdx].B < CLEARING_BASE)
                {
                    // both sides already belong to clearings, so join them
                    clrCompress(rGstFace, clrIdxFromcIdx(mesh.FaceCells[fIdx].B));
                }
            }
            else if (mesh.FaceCells[fIdx].B < CLEARING_BASE)
            {
                rGstFace = clrIdxFromcIdx(mesh.FaceCells[fIdx].B);
            }
            
            // With no clearing neighbour, the face becomes the root of a new clearing.
            ArcFace dniFace = new (fIdx,rGstFace);
            if (mesh.FaceConstraints[fIdx] >= 0)
            {
                dniFace.polyline = mesh.ComputeSubFaceGeometry(fIdx, true);
            }

            deletedArcFaces[fIdx] = dniFace;
            
            List<int> refreshFaces = null;
            var deletedFaces = new List<HalfEdge>();
            // Only ids from -99 to -1 qualify, excluding clearing ids.
            Func<int, bool> IsClearing = cIdx => { return cIdx < 0 && cIdx > CLEARING_BASE; };
            if (IsClearing(mesh.FaceCells[fIdx].A))
            {
                if (mesh.FaceCells[fIdx].B >= 0)
                {
                    mesh.DeleteCell(mesh.FaceCells[fIdx].B,deletedFaces);
                }
            }
            else if (IsClearing(mesh.FaceCells[fIdx].B))
            {
                if (mesh.FaceCells[fIdx].A >= 0)
                {
                    mesh.DeleteCell(mesh.FaceCells[fIdx].A,deletedFaces);
                }
            }
            else
            {
                // The constraint and nodes are read before deletion because the face is gone
                // afterwards.
                var originalState = mesh.FaceConstraints[fIdx];
                var nIdxsOnFace = mesh.FaceNodes[fIdx];

                mesh.DeleteFaceCascade(fIdx, deletedFaces);
                foreach (var nIdx in nIdxsOnFace)
                {
                    var linkedEdges = mesh.NodeToEdges(nIdx);
                    // A node left with no edges is removed.
                    if (linkedEdges.Count == 0)
                    {
                        mesh.DeleteNode(nIdx);
                    }
                    else if (originalState >= 0 && mesh.NodeConstraints[nIdx] == originalState)
                    {
                        // remove original constraints that are no longer contigious and place the transitions in the work queue
                        var pullSeveralDeepOnNextPass = true;
                        foreach (var e in linkedEdges)
                        {
                            if (e != fIdx && mesh.FaceConstraints[e] == originalState)
                            {
                                pullSeveralDeepOnNextPass = false;
                                break;
                            }
                        }

                        if (pullSeveralDeepOnNextPass)
                        {
                            if (refreshFaces == null)
                            {
                                refreshFaces = new List<int>(linkedEdges);
                            }
                            else
                            {
                                refreshFaces.AddRange(linkedEdges);
                            }
                        }
                    }
                }
            }

            // allExposed must be created before the first call.
            allExposed.AddRange(deletedFaces);
            foreach (var dhe in deletedFaces)
            {
                // Exposed half-edges are tagged with the clearing id of this face's root.
                mesh.SetFaceCell(dhe,clrIdxFromfIdx(rGstFace));
            }

            if (refreshFaces != null)
            {
                foreach (var fIdxX in refreshFaces)
                {
                    DeleteTrisWithConflictedNodes(fIdxX);
                }
            }
        }
        
        // Step 2:  Delete triangles until no triangles have nodes with neighboring constraints
        allExposed = new HashSet<HalfEdge>();
        foreach (var fIdx in facesWithConflicts)
        {
            if (mesh.FaceDeleted[fIdx])
            {
                continue;
            }
            DeleteTrisWithConflictedNodes(fIdx);
        }

        // Drops deleted faces. A face with clearing ids on both sides lies inside a clearing and
        // is deleted as well; the faces that deletion exposes are checked on the next pass.
        void DropDeletedAndInnerFaces()
        {
            var innerFaces = new List<int>();
            do
            {
                innerFaces.Clear();
                allExposed.RemoveWhere(he => {
                    if (mesh.FaceDeleted[he.fIdx])
                    {
                        return true;
                    }
                    if (mesh.FaceCells[he.fIdx].A <= CLEARING_BASE && mesh.FaceCells[he.fIdx].B <= CLEARING_BASE)
                    {
                        innerFaces.Add(he.fIdx);
                        return true;
                    }
                    return false;
                });
                foreach (var innerIdx in innerFaces)
                {
                    if (!mesh.FaceDeleted[innerIdx])
                    {
                        DeleteTrisWithConflictedNodes(innerIdx);
                    }
                }
            } while (innerFaces.Count > 0);
        }
        DropDeletedAndInnerFaces();
        
        // True means the face should be removed. That holds when its other side is outside or
        // already a clearing, or when an interior point of its geometry lies outside the opposite
        // cell's outline.
        bool FaceIsConstraint(HalfEdge he)
        {
            if (mesh.FaceConstraints[he.fIdx] < 0) // really can't happen from these functions
            { // Not a constrained face (or a least doesn't appear to be)
                return false;
            }
            var c = mesh.ComputeSubFaceGeometry(he.fIdx,true);
            if (c.PointCount == 2)
            { // also can't really happen from these functions
                return false;
            }

            var opIdx = mesh.HalfEdgeToOppositeCell(he);
            if (opIdx <= CLEARING_BASE)
            {
                return true; //delete from the outside border all the way to the border
            }
            if (opIdx < 0)
            {
                return true; //The clearings don't have to be perfect, just mostly clear conflicts
            }
            
            var poly = mesh.CellSimplePolygon(opIdx);
            for (var i = 1; i < c.PointCount-1; ++i)
            {
                if (!poly.Contains(c[i]))
                {
                    return true;
                }
            }
            return false;
        }
        
        // step 3: delete clearing undesirables to, clearing both naked segments and
        for (var kk=0;kk<10;++kk)
        {
            var badCells = allExposed.Where(FaceIsConstraint).ToList();
            if (badCells.Count == 0) {
                break;
            }
            foreach (var he in badCells)
            {
                DeleteTrisWithConflictedNodes(he.fIdx);
            }
            DropDeletedAndInnerFaces();
        }

        List<List<HalfEdge>> sets = new List<List<HalfEdge>>();
        // Splits the remaining exposed half-edges into closed loops by following next-by-node back
        // to the start. Each loop is capped at FaceCount + 1 steps.
        while (allExposed.Count > 0)
        {
            var firstEdge = allExposed.First();
            var traceSet = new List<HalfEdge>();
            allExposed.Remove(firstEdge);
            traceSet.Add(firstEdge);
            var nextEdge = firstEdge;
            for (var i = mesh.FaceCount;i>=0;--i)
            {
                nextEdge = mesh.HalfEdgeNextByNode(nextEdge);
                if (nextEdge == traceSet[0])
                {
                    break;
                }
                allExposed.Remove(nextEdge);
                traceSet.Add(nextEdge);
            }
            sets.Add(traceSet);
        }
        
        // ? The clearings have been determined

        // Step 4:
        // For each set in sets, join the clearing cells it touches and build a clearing from its exposed faces.
    
        var setClearings = new Dictionary<int, int>();
        for (var i=0;i < sets.Count; ++i) {
            var trace = sets[i];
            
            // All clearing ids on one loop are joined, so the loop maps to a single root.
            var setOfCells = clrIdxFromcIdx(mesh.HalfEdgeToCell(trace[0]));
            for (var j=1;j < trace.Count;++j)
            {
                clrCompress(setOfCells,clrIdxFromcIdx(mesh.HalfEdgeToCell(trace[j])));
                
            }

            setOfCells = clrNumVal(setOfCells);
            var clearing = new Clearing(minPerimeterRatio);
            clearing.cmesh = cmesh;
            clearing.mesh = new SlidingMesh();
            clearing.mesh.constraints = mesh.constraints;
            foreach (var fIdx in trace)
            {
                // Faces that are deleted arc faces are added in step 5 with their saved polyline
                // instead.
                if (deletedArcFaces.ContainsKey(fIdx.fIdx))
                {
                    continue;
                }
                // Loop edges become FIXED constraints, so the clearing's TIN matches the
                // surrounding mesh.
                clearing.AddPolyline(mesh.FaceSimpleGeometry(fIdx.fIdx),false,ConstraintState.FIXED);
             }
             clearings.Add(clearing);
             // Maps each clearing root to its position in clearings.
             setClearings[setOfCells] = i;
        }

 
        //
        // Step 5: fair deleted arcs back into the mesh after clearing has been simplified
        //
        foreach (var (key, arcFace) in deletedArcFaces)
        {
            var fIdx = key;
            var dniIdx = arcFace;
            // DNIF are the faces that were to be kept, but were encompassing of a conflict, the mesh will
            // need to be adjusted back to the original
            if ( ! mesh.FaceDeleted[fIdx])
            {
                var nIdxs = mesh.FaceNodes[fIdx];
                mesh.DeleteFace(fIdx, true);
                mesh.DeleteNakedNodes(nIdxs);
            }

            // A constrained face gives its saved geometry back to the clearing of its root, with
            // its original constraint.
            if (mesh.FaceConstraints[fIdx] >= 0)
            {
                var intKey = clrNumVal(fIdx);
                var clearing = clearings[setClearings[intKey]];
                clearing.AddPolyline(dniIdx.polyline, false, mesh.FaceConstraints[fIdx]);
            }
        }
        
        return clearings;
    }
}
