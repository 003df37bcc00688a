using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.Unicode;

using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// Snapshot of a removed region control point with its index and region data, used to put both
    /// back on undo.
    /// </summary>
    public struct SavedControlPoint
    {
        public int FID;
        public Point OriginalPoint;
        public MeshRegionMetadata MetaData;

        public SavedControlPoint(int fid, Point originalPoint, MeshRegionMetadata metadata)
        {
            this.MetaData = metadata;
            this.FID = fid;
            this.OriginalPoint = originalPoint;
        }
    }
    /// <summary>
    /// Deletes region control points together with the arcs and nodes that would be left as broken
    /// geometry without them.
    /// </summary>
    public class DeleteControlPointsOperation : TopologyEditOperation
    {
        IList<int> _ctrlPtIndices;
        HashSet<int> _arcIndicesToDelete = new HashSet<int>();
        HashSet<int> _nodesToDelete = new HashSet<int>();
        HashSet<int> _regionsThatStartedWithMultipleCtrlPts = new HashSet<int>();


        const int _emptyIndex = -1;


        public DeleteControlPointsOperation(TopologyEditLayer editLayer, IList<int> ctrlPtIndices)
            : base(editLayer)
        {
            // Sorted highest index first so removing one control point does not shift the indices
            // of those still to be removed.
            _ctrlPtIndices = new List<int>(ctrlPtIndices.OrderByDescending(i => i));
            // The arcs to delete are worked out here, before anything is removed, while the
            // topology still has the regions they bound.
            IdentifyArcsToDelete();
        }

        public override string Description => "Delete Control Point";

        protected override bool ApplyInternal()
        {
            ClearAllSelection();
            _deletedControlPoints.Clear();

            // Arcs are removed before nodes and control points; node deletion and control point
            // cleanup are off here because nodes are handled on the next line.
            DeleteArcsOperation.DeleteArcs(_arcIndicesToDelete, _layer, in _deletedArcs, in _deletedNodes, null, false, false);
            // Merging is off, so a node is removed only once every arc on it is gone.
            DeleteNodesOperation.TryDeleteNodes(_nodesToDelete, _layer, in _deletedNodes, in _deletedArcs, false);

            foreach (var ctrlPtFid in _ctrlPtIndices)
            {
                // Each removal skips its own notification; the layer is told once for the whole
                // list below.
                DeleteControlPoint(ctrlPtFid, false);
            }

            _layer.OnControlPointsRemoved(_ctrlPtIndices);

            return true;
        }

        private void DeleteControlPoint(int ctrlPtFid, bool alertControlPointDeleted = true)
        {
            DeleteControlPoint(this._layer, ctrlPtFid, in this._deletedControlPoints, alertControlPointDeleted);
        }

        /// <summary>
        /// The point and its region data are read before removal because neither can be read
        /// afterwards.
        /// </summary>
        public static void DeleteControlPoint(TopologyEditLayer layer, int ctrlPtFid,  in Stack<SavedControlPoint> deletedControlPoints, bool alertControlPointDeleted = true)
        {
            var ctrlPt = layer.Topology.RegionControlPoints[ctrlPtFid];
            var metadata = layer.Topology.GetControlPointData(ctrlPtFid);

            layer.Topology.RemoveRegionControlPoint(ctrlPtFid);
            deletedControlPoints.Push(new SavedControlPoint(ctrlPtFid, ctrlPt, metadata));

            if(alertControlPointDeleted)
            {
                layer.OnControlPointsRemoved(new CompactList<int>(ctrlPtFid));
            }
        }

        /// <summary>
        /// This method identifies which arcs need to be removed. That is, all inner rings and the outer ring of
        /// the region that is about to lose its control point. The complicating thing is that the removal of
        /// that region's outer ring means the deletion of inner rings, which means the other regions that inherited
        /// those nerly deleted rings also must now go away. 
        /// 
        /// For example, imagine the following case:
        /// A B C D
        /// 1
        /// O
        ///       2       3
        /// 4                 5
        ///        
        ///             6
        ///  E F G H
        ///  
        ///  I J K L
        ///  
        /// If control point 2 were deleted, A would become an island, inheriting arc 1 from O in the process.
        /// Since D should remain a crossing region, arc 2 (at the D/O) boundary should not be deleted.
        /// However, arc 3 (by the D/C boundary) would not survive, and therefore D's region would end up ill formed.
        /// Instead, deleting the control point and arcs 3 and 6 preserves the topological integrity.
        /// Instead, O
        /// A B C D
        /// 1
        /// O
        /// 4
        ///      
        ///        
        ///  E F G H
        ///  
        ///  I J K L
        ///  
        /// Regions O and A are gone, and all relevant arcs are deleted. 
        /// </summary>
        void IdentifyArcsToDelete()
        {
            var regionIndexesThatWillNoLongerExist = new HashSet<int>();

            // Freeze and thaw are paired around the search; any exit between them would leave the
            // topology frozen.
            this._topo.FreezeOne();

            for(var i = 0; i < _ctrlPtIndices.Count; i++)
            {
                var ctrlPtIndex = _ctrlPtIndices[i];

                bool containsCtrlPt = _topo.TryGetControlPointContainingRegion(ctrlPtIndex, out var regionIndex);

                if(containsCtrlPt)
                {
                    var region = _topo.CompletedRegions[regionIndex];
                    // A region that had more than one control point is remembered on first sight,
                    // so it keeps its arcs even after some of its points are chosen.
                    bool skip = _regionsThatStartedWithMultipleCtrlPts.Contains(regionIndex);
                    if (!skip && region.ControlPointIndices.Count > 1)
                    {
                        skip = true;
                        _regionsThatStartedWithMultipleCtrlPts.Add(regionIndex);
                    }

                    if(!skip)
                    {
                        var success = TryIdentifyRegionArcsToDelete(regionIndex, regionIndexesThatWillNoLongerExist);
                        if(success)
                        {
                            // Begin from the top again to pick up any new issues that need to be delt with, that
                            // are created by removing what we have already identified.
                            i = -1;
                        }
                    }
                }
            }

            this._topo.ThawOne();

        }

        /// <summary>
        /// Only reports whether the region's arcs were marked; a false result leaves the sets
        /// unchanged.
        /// </summary>
        private bool TryIdentifyRegionArcsToDelete(int regionIndex, HashSet<int> regionIndexesThatWillNoLongerExist)
        {
            var success = IdentifyRegionArcsToDelete(regionIndex, -1, regionIndexesThatWillNoLongerExist, _arcIndicesToDelete, _nodesToDelete);

            if (success)
            {
                return true;
            }

            var region = _topo.CompletedRegions[regionIndex];

            return false;
        }

        /// <summary>
        /// Marks every arc of the region's outer ring that borders the empty side, a region already
        /// doomed, or an inner ring of a neighbour; returns true if any arc was marked.
        /// </summary>
        private bool IdentifyRegionArcsToDelete(int regionIndex, int emptyIndex, HashSet<int> regionIndexesThatWillNoLongerExist,
            in HashSet<int> arcIndicesToDelete, in HashSet<int> nodesToDelete)
        {
            var region = _topo.CompletedRegions[regionIndex];
            bool removeInnerRings = false;

            foreach (var arcInfo in region.OuterRing.Arcs)
            {
                int arcFID = arcInfo.ArcID;
                // Arcs marked on an earlier pass are skipped, so restarting the outer loop cannot
                // mark an arc twice.
                if (arcIndicesToDelete.Contains(arcFID))
                {
                    continue;
                }
                var arc = _topo.Arcs[arcFID];
                // Callers pass -1, so this matches arcs with no region on one side.
                bool arcConnectsToInsufficientRegions = arc.RegionA == emptyIndex || arc.RegionB == emptyIndex;
                if (arcConnectsToInsufficientRegions)
                {
                    arcIndicesToDelete.Add(arcFID);
                    nodesToDelete.Add(arc.StartNode);
                    nodesToDelete.Add(arc.EndNode);
                    regionIndexesThatWillNoLongerExist.Add(regionIndex);
                    removeInnerRings = true;
                }
                // If this arc is shared by a region that will no longer exist, we need to remove it as well
                else if ((arc.RegionA != regionIndex && regionIndexesThatWillNoLongerExist.Contains(arc.RegionA))
                    || (arc.RegionB != regionIndex && regionIndexesThatWillNoLongerExist.Contains(arc.RegionB)))
                {
                    arcIndicesToDelete.Add(arcFID);
                    nodesToDelete.Add(arc.StartNode);
                    nodesToDelete.Add(arc.EndNode);
                    regionIndexesThatWillNoLongerExist.Add(regionIndex);
                    removeInnerRings = true;
                }
                else
                {
                    // Test if this region is the sole region that stays behind the outer ring that we're deleting.
                    // If so, we really should delete the inner ring as well, since the outer ring will end up being
                    // an inner ring for that region, and therefore really just a line.
                    var lossXRegion = _layer.Topology.CompletedRegions[arc.RegionA];
                    bool partOfInnerRing = false;
                    if (arc.RegionA != -1)
                    {
                        foreach (var innerRing in _topo.CompletedRegions[arc.RegionA].InnerRings)
                        {
                            if (partOfInnerRing)
                            {
                                break;
                            }

                            if (innerRing.ContainsArc(arcInfo.ArcID))
                            {
                                partOfInnerRing = true;
                            }
                        }
                    }
                    if (arc.RegionB != -1)
                    {
                        foreach (var innerRing in _topo.CompletedRegions[arc.RegionB].InnerRings)
                        {
                            if (partOfInnerRing)
                            {
                                break;
                            }

                            if (innerRing.ContainsArc(arcInfo.ArcID))
                            {
                                partOfInnerRing = true;
                            }
                        }
                    }
                    // Deleting the outer ring would leave this arc inside the neighbour as a bare
                    // line, so it is removed too.
                    if (partOfInnerRing)
                    {
                        // This outer ring will be part of one more more inner rings in another region,
                        // and needs to be removed as well.
                        arcIndicesToDelete.Add(arcFID);
                        nodesToDelete.Add(arc.StartNode);
                        nodesToDelete.Add(arc.EndNode);
                        regionIndexesThatWillNoLongerExist.Add(regionIndex);
                        removeInnerRings = true;
                    }
                }

            }
            // Any marked arc also marks the region as gone, so later regions that share arcs with
            // it are pulled in on the next pass.
            return removeInnerRings;
        }

        public void UndoDeleteControlPoints()
        {
            UndoDeleteControlPoints(this._layer, this._deletedControlPoints);
        }

        /// <summary>
        /// A null stack is allowed and treated as empty.
        /// </summary>
        public static void UndoDeleteControlPoints(TopologyEditLayer layer, Stack<SavedControlPoint> deletedCtrlPts)
        {
            while (deletedCtrlPts?.Count > 0)
            {
                var data = deletedCtrlPts.Pop();

                UndoDeleteControlPoint(layer, data);
            }
        }

        /// <summary>
        /// The point is inserted before its data is set, so the data lands on the restored index.
        /// </summary>
        public static void UndoDeleteControlPoint(TopologyEditLayer layer, SavedControlPoint data, bool alertControlPointAdded = true)
        {
            layer.Topology.InsertRegionControlPoint(data.FID, data.OriginalPoint);
            layer.Topology.SetControlPointData(data.FID, data.MetaData);
            if (alertControlPointAdded)
            {
                layer.OnControlPointInserted(data.FID);
            }
        }

        /// <summary>
        /// Undo runs in reverse of apply: nodes first so arcs can find their end nodes, then arcs,
        /// then control points.
        /// </summary>
        protected override bool UndoInternal()
        {
            DeleteNodesOperation.UndoDeleteNodes(_deletedNodes, _layer);
            DeleteArcsOperation.UndoDeleteArcs(_deletedArcs, _deletedControlPoints, _layer);
            this.UndoDeleteControlPoints();
            UndoSelectionState();
            return true;
        }
    }
}
