/*
 * Adds one or more region control points as a single undoable edit. Each new point may name the
 * completed region that contains it. When it does, metadata can be copied from the one control
 * point of a neighbouring region. Apply records the new FIDs in the order they were added and
 * notifies the layer once. Undo removes them in reverse and requires those FIDs to be ascending in
 * add order.
 */
using Geospatial.GeometricShapes;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Utility.DataStructures;
using Utility.Memory;

namespace Geospatial.Rendering.Editing
{
    /// <summary>
    /// Pairs a point with the index of its containing completed region, where -1 means none.
    /// </summary>
    public struct NewControlPointDef
    {
        internal Vectors.Point Point { get; init; }
        internal int ContainedRegionIndex { get; init; }

        public NewControlPointDef(Vectors.Point point, int containedRegionIndex)
        {
            Point = point;
            ContainedRegionIndex = containedRegionIndex;
        }
    }

    public class NewControlPointOperation : TopologyEditOperation
    {
        private List<int> _controlPointFIDs = new List<int>();
        private IList<NewControlPointDef> _newPoints;

        public override string Description => "Add Control Point";

        public NewControlPointOperation(TopologyEditLayer layer, Vectors.Point pt, int containedRegionIndex = -1) : base(layer, null)
        {
            _newPoints = new CompactList<NewControlPointDef>(new NewControlPointDef(pt, containedRegionIndex));
        }

        /// <summary>
        /// The list is stored as given, so the caller's later edits to it show up at apply time.
        /// </summary>
        public NewControlPointOperation(TopologyEditLayer layer, IList<NewControlPointDef> newPts) : base(layer, null)
        {
            _newPoints = newPts;
        }

        protected override bool ApplyInternal()
        {
            // Clearing first keeps a re-apply after undo from collecting FIDs from the earlier
            // run.
            _controlPointFIDs.Clear();
            _controlPointFIDs.EnsureCapacity(_newPoints.Count);
            for (int i = 0; i < _newPoints.Count; i++)
            {
                var newPt = _newPoints[i];
                _topo.AddRegionControlPoint(newPt.Point, out int controlPointFID);

                // When no neighbour qualifies, the new point keeps whatever metadata
                // AddRegionControlPoint gave it.
                if (TryGetAdjacentRegionControlPointData(out var row, newPt.ContainedRegionIndex))
                    row.CopyTo(_topo.ControlPointMetadata[controlPointFID], copyNulls: true);

                _controlPointFIDs.Add(controlPointFID);
            }
            _layer.OnControlPointsAdded(_controlPointFIDs);

            return true;
        }

        private bool TryGetAdjacentRegionControlPointData(out TableRow row, int containedRegionIndex)
        {
            row = null;
            if (containedRegionIndex == -1)
                return false;

            var region = _layer.Topology.CompletedRegions[containedRegionIndex];
            // Picks the highest arc ID on the region's outer ring; for arcs 3, 7 and 5 that is 7.
            // Starting at int.MinValue means an empty ring leaves the value negative, so the
            // method returns false.
            var existingRef = int.MinValue;
            foreach (var awd in region.OuterRing.Arcs)
            {
                if (awd.ArcID > existingRef)
                    existingRef = awd.ArcID;
            }
            if (existingRef < 0)
                return false;

            var existing = _layer.Topology.Arcs[existingRef];
            // The neighbour is the region on the other side of that arc. The bounds check rejects
            // -1 and any index past the completed-region list.
            var neighbourIndex = existing.RegionA == containedRegionIndex ? existing.RegionB : existing.RegionA;
            if (neighbourIndex < 0 || neighbourIndex >= _layer.Topology.CompletedRegions.Count)
                return false;

            var otherRegion = _layer.Topology.CompletedRegions[neighbourIndex];
            // Metadata is taken only when the neighbour has exactly one control point, which
            // ControlPointIndex then names.
            if (otherRegion.ControlPointIndices.Count != 1)
                return false;

            var controlPointFID = otherRegion.ControlPointIndex;
            row = _layer.Topology.ControlPointMetadata[controlPointFID];
            return true;
        }

        protected override bool UndoInternal()
        {
            // Walking backwards, each FID must not exceed the previous one. For [4, 5, 6] the
            // removal order is 6, 5, 4. For [6, 4] the walk sees 4 and then 6, and throws.
            int previousFID = int.MaxValue;
            for (int i = _controlPointFIDs.Count - 1; i >= 0; i--)
            {
                var controlPointFID = _controlPointFIDs[i];
                if (controlPointFID > previousFID)
                    throw new InvalidOperationException();
                previousFID = controlPointFID;
                _topo.RemoveRegionControlPoint(controlPointFID);
            }
            _layer.OnControlPointsRemoved(_controlPointFIDs);

            // The selection is restored only after every point is removed.
            UndoSelectionState();

            return true;
        }
    }
}
