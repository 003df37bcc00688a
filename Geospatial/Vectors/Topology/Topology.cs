/*
 * Holds a planar network of nodes, arcs between nodes (with optional internal vertices) and region
 * control points, each with a parallel metadata table, and builds regions from it. Editing methods
 * keep index references consistent as elements are added, inserted or removed, and they bump
 * per-kind version counters. Spatial indexes, polygons and polylines are cached against those
 * counters and rebuilt lazily when a counter changes. Complete lints the network and triangulates
 * the arcs as constrained edges. It then walks the triangulation to trace rings, sorts the rings
 * into outer rings and holes, and attaches control points to the resulting regions. Other members
 * hash, hit-test, clone, stream and emit the topology, and move control points into matching
 * regions after a rebuild.
 */
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using CommunityToolkit.HighPerformance;
using Geospatial.DataStructures;
using Geospatial.Helpers;
using Geospatial.ORM;
using Geospatial.Rasters;
using Geospatial.Systems;
using Geospatial.Vectors.Intersections;
using Geospatial.Vectors.MeshTopology;
using Microsoft.Extensions.Logging;
using Utility;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Hashing;
using Utility.Logging;
using Utility.Memory;
using Utility.ORM;
using Utility.Progress;
using Utility.Systems;
using CommunityToolkit.HighPerformance.Helpers;
using Geospatial.Vectors.PolygonProcessing;


namespace Geospatial.Vectors.Topology;

/// <summary>
/// Elements refer to each other by list position. Arcs store node indices, nodes store arc
/// connections, and regions store arc and control point indices. Metadata row i belongs to element
/// i. Any edit that shifts a list must therefore shift every reference into it.
/// </summary>
public class Topology :
    IFeatureRow,
    IExtent,
    ISpatialVersion,
    IDataHash,
    IStreamableObject {
    static readonly ILogger _logger = LogHelper.GetLogger("Topology");
    /// <summary>
    /// Starts true so that the first Complete on an instance runs TryFixInvalidStates once before
    /// building; later calls skip that cleanup.
    /// </summary>
    private bool _isFirstComplete = true;

    private readonly List<Node> _nodes;
    private readonly List<Arc> _arcs;
    private readonly List<Point> _regionControlPoints;
    /// <summary>
    /// Unlike the other lists, which are changed by the editing methods, _regions is cleared and
    /// refilled by each Complete.
    /// </summary>
    private readonly List<Region> _regions;

    /// <summary>
    /// Supplies the arc part of every version. No counter field exists for arcs, so arc edits show
    /// up through _arcTracker.GetVersion(_arcs). RemoveArc reports each deletion to it through
    /// OnDeleted.
    /// </summary>
    private CollectionVersionTracker _arcTracker;
    /// <summary>
    /// Bumped by Complete and twice by Clone. The region-based caches use this value alone, so they
    /// refresh only when regions are rebuilt, not on ordinary edits.
    /// </summary>
    private long _globalVersion = 0;
    /// <summary>
    /// Bumped by every node add, insert, move and removal. The node spatial indexes are keyed on
    /// it, and it also feeds GetArcCacheVersion, because moving a node moves the arcs attached to
    /// it.
    /// </summary>
    private long _nodeVersion = 1;
    /// <summary>
    /// Bumped by control point add, insert, update and removal; the control point spatial index is
    /// keyed on it.
    /// </summary>
    private long _ctrlPtVersion = 1;

    /// <summary>
    /// Combined version of all spatial content: the sum of the arc, node, control point and global
    /// versions, read while holding the read lock. While frozen, the value captured by the freezer
    /// is returned instead, so caches keyed on it stay put through a long operation.
    /// </summary>
    public long VersionXY {
        get {
            if (_freezer.IsFrozen) {
                return _freezer.FrozenVersionXY;
            }

            // A timeout of -1 waits without limit, so a false return is not expected here.
            if (!Lock.TryEnterReadLock(-1)) {
                throw new InvalidOperationException("Somehow, with infinite timeout, we couldn't acquire the read lock?...");
            }

            try {
                return _arcTracker.GetVersion(_arcs) +
                       _nodeVersion +
                       _ctrlPtVersion +
                       _globalVersion;
            }
            catch {
                throw;
            }
            finally {
                Lock.ExitReadLock();
            }
        }
    }

    private Freezer _freezer;

    /// <summary>
    /// Meant to be paired with ThawOne. The arc tracker is frozen against the current arc list, and
    /// the freezer captures this topology so VersionXY can report a fixed value.
    /// </summary>
    public void FreezeOne() {
        _arcTracker.FreezeOne(_arcs);
        _freezer.FreezeOne(this);
    }

    public void ThawOne() {
        _arcTracker.ThawOne();
        _freezer.ThawOne();
    }

    // Extents
    private readonly Versioned<Extent> _extVersion = new();

    public Extent Extent {
        // Recomputed from nodes, control points and arc internal points whenever VersionXY
        // changes.
        get => _extVersion.Get(VersionXY, this.ComputeExtent);
    }

    // nodes
    private readonly Versioned<SpatialIndex<int>> _nodeSpIdxCache = new();

    /// <summary>
    /// Maps node positions to node indices. It is keyed on _nodeVersion alone, since arc edits
    /// never move a node.
    /// </summary>
    public SpatialIndex<int> NodeSpatialIndex {
        get => _nodeSpIdxCache.Get(
            _nodeVersion,
            this.ComputeNodeSpatialIndex);
    }

    private readonly Versioned<SpatialIndex<Point>> _nodePointsSpIdxCache = new();

    /// <summary>
    /// Same contents as NodeSpatialIndex, except that the element stored for each node is the point
    /// itself rather than its index.
    /// </summary>
    public SpatialIndex<Point> NodePointsSpatialIndex {
        get => _nodePointsSpIdxCache.Get(
            _nodeVersion,
            this.ComputeNodePointsSpatialIndex);
    }

    // arcs
    private readonly Versioned<SpatialIndex<FeatureSegmentSubset>> _arcSpIdxCache = new();

    /// <summary>
    /// Holds every arc segment, rasterized into bins. Its version combines node and arc changes,
    /// because moving a node moves the segments that touch it.
    /// </summary>
    public SpatialIndex<FeatureSegmentSubset> ArcSpatialIndex {
        get => _arcSpIdxCache.Get(
            GetArcCacheVersion(),
            this.ComputeArcSpatialIndex);
    }

    /// <summary>
    /// Sum of the node version and the arc tracker's version. It keys both the arc spatial index
    /// and the arc polyline cache.
    /// </summary>
    public long GetArcCacheVersion() {
        return _nodeVersion + _arcTracker.GetVersion(_arcs);
    }

    // control points
    private readonly Versioned<SpatialIndex<int>> _ctrlPtSpIdxCache = new();

    /// <summary>
    /// Keyed on _ctrlPtVersion. It is used to find control points inside a region's extent when
    /// attaching them to regions.
    /// </summary>
    public SpatialIndex<int> ControlPointSpatialIndex {
        get => _ctrlPtSpIdxCache.Get(
            _ctrlPtVersion,
            this.ComputeControlPointSpatialIndex);
    }

    // regions
    private readonly Versioned<SpatialIndex<int>> _regionSpIdxCache = new();

    /// <summary>
    /// Indexes regions by their outer ring polygon. Because it is keyed on the global version, it
    /// reflects the regions of the last Complete or Clone even after later edits.
    /// </summary>
    public SpatialIndex<int> RegionSpatialIndex {
        get => _regionSpIdxCache.Get(
            GetRegionCacheVersion(),
            this.ComputeRegionSpatialIndex);
    }

    /// <summary>
    /// The region index and the region polygon caches all use this value, so they change only when
    /// _globalVersion does.
    /// </summary>
    public long GetRegionCacheVersion() {
        return
            _globalVersion;
    }

    private Dictionary<int, int> _controlPointContainingRegionCache {
        // Maps each control point index to the region listing it, rebuilt from CompletedRegions
        // whenever VersionXY changes.
        get => _controlPointContainingRegionCacheVersioned.Get(VersionXY, BuildControlPointContainingRegionCache);
    }

    private Versioned<Dictionary<int, int>> _controlPointContainingRegionCacheVersioned = new();

    // Incremental cache tracking fields - TWO SEPARATE TRACKERS
    private long _lastCachedPolygonVersion = -1;  // For polygon cache
    /// <summary>
    /// _lastCachedPolygonVersion records the version the region polygon arrays were built for, and
    /// -1 forces a rebuild on first use. _lastCachedPolylineVersion plays the same part for
    /// _arcPolylineCache.
    /// </summary>
    private long _lastCachedPolylineVersion = -1; // For polyline cache

    /// Get the global size function.
    public TinSizeFunction? GlobalSizeFunction {
        // Derived from the conceptual mesh and cached against _globalVersion, so it is recomputed
        // after each Complete. It is null when building the mesh fails or throws.
        get => _sizeFunctionCache.Get(_globalVersion, ComputeGlobalSizeFunction);
    }

    private readonly Versioned<TinSizeFunction> _sizeFunctionCache = new();


    /// <summary>
    /// These properties are read-only views over the live lists, so they reflect later edits rather
    /// than a snapshot.
    /// </summary>
    public IReadOnlyList<Node> Nodes => _nodes;

    public IReadOnlyList<Arc> Arcs => _arcs;

    public IReadOnlyList<Point> RegionControlPoints => _regionControlPoints;

    /// <summary>
    /// Regions built by the last Complete, or copied by Clone; the list is empty before either has
    /// run.
    /// </summary>
    public IReadOnlyList<Region> CompletedRegions => _regions;

    [DatasetName("Node Attributes")]
    public Table NodeMetadata { get; private set; }

    [DatasetName("Arc Attributes")]
    public Table ArcMetadata { get; private set; }

    [DatasetName("Control Point Attributes")]
    public Table ControlPointMetadata { get; private set; }

    public Table GlobalMetadata { get; private set; }

    /// <summary>
    /// Recursion is allowed, so a thread already holding the lock may enter it again. VersionXY
    /// takes the read side of this lock.
    /// </summary>
    public ReaderWriterLockSlim Lock { get; } = new(LockRecursionPolicy.SupportsRecursion);

    /// <summary>
    /// Each metadata table starts empty, except GlobalMetadata, which receives its single row at
    /// construction.
    /// </summary>
    public Topology() {
        _nodes = new();
        _arcs = new();
        _regionControlPoints = new();
        _regions = new();
        NodeMetadata = new() { InitValueTypesToDefault = true };
        ArcMetadata = new() { InitValueTypesToDefault = true };
        ControlPointMetadata = new() { InitValueTypesToDefault = true };
        GlobalMetadata = new() { InitValueTypesToDefault = true };
        GlobalMetadata.AddNewRow();
    }

    /// <summary>
    /// Tries to fix following invalid states for the topology:
    /// <br />  - Arcs, at indices which intersect themselves (start == end node)...
    /// <br />  - Removes floating nodes, whose nodes are not indexed by attached arcs
    /// </summary>
    public void TryFixInvalidStates() {
        // Gets 1 for each node referenced by a kept arc and stays 0 otherwise. RemoveNodes(int[])
        // later reads 0 as "remove".
        int[] nodeRemovalIndex = new int[_nodes.Count];
        int usedNodeCount = 0;

        // Arc indices are collected here and removed only after the loop, so the loop's indices
        // stay valid while it runs.
        HashSet<int> arcsToRemove = new();

        for (int i = 0; i < Arcs.Count; i++) {
            Arc arc = Arcs[i];

            // An arc missing either endpoint cannot form a polyline, so it is dropped without
            // further checks.
            if (arc.StartNode == -1 || arc.EndNode == -1) {
                arcsToRemove.Add(i);
                continue;
            }

            // Current hypothesis is that every vertex on the
            // untouched arc polyline should have a unique x,y location,
            // and the cleanest solution is to think of a polyline
            // like a polygon, where its closed-ness is implied by
            // whether the start is the same as the end.
            // Once this abstraction is made, we remove the extranneous
            // singleton arc connections from the nodes.
            Polyline pline = BuildArcPolyline_MileraMode(i);
            // Null, single-point or zero-length polylines are degenerate.
            // BuildArcPolyline_MileraMode returns a single point for a self-loop without internal
            // points, so such loops end up here as well.
            if (pline == null || pline.Points.Count <= 1 || pline.Length < double.Epsilon) {
                arcsToRemove.Add(i);
                continue;
            }
            else if (arc.StartNode == arc.EndNode && arc.InternalPointCount == 1) {
                arcsToRemove.Add(i);
                continue;
            }

            // usedNodeCount grows only when a node is marked for the first time. A self-loop
            // therefore marks its node twice but counts it once.
            if (nodeRemovalIndex[arc.StartNode] == 0) {
                usedNodeCount++;
            }

            nodeRemovalIndex[arc.StartNode] = 1;

            if (nodeRemovalIndex[arc.EndNode] == 0) {
                usedNodeCount++;
            }

            nodeRemovalIndex[arc.EndNode] = 1;

            // Check the arc to clean up its internal points as well.
            Point startNodePoint = Nodes[arc.StartNode].Point;
            // The endpoint positions are used to trim internal vertices that duplicate the arc's
            // own nodes; such vertices would give zero-length first or last segments.
            Point endNodePoint = Nodes[arc.EndNode].Point;

            // First remove all identical internal points on the start of the arc
            while (arc.InternalPointCount > 0) {
                // Each pass strips one duplicate from the front, or else one from the back, and
                // the loop stops once neither end matches. An arc whose internal points all equal
                // its nodes ends with none.
                Point checkStartPt = arc.InternalPoints[0];
                if (checkStartPt.EqualXY(startNodePoint)) {
                    arc.InternalPoints.RemoveAt(0);
                    continue;
                }

                Point checkEndPt = arc.InternalPoints[^1];
                if (checkEndPt.EqualXY(endNodePoint)) {
                    arc.InternalPoints.RemoveAt(arc.InternalPointCount - 1);
                    continue;
                }

                break;
            }

            // Now remove adjacent internal points which are identical.
            for (int ptIdx = 0; ptIdx < arc.InternalPointCount - 1; ++ptIdx) {
                // On a match the earlier point is removed and ptIdx steps back, so the same
                // position is compared again. For example, [a, a, a, b] becomes [a, b].
                Point checkPt = arc.InternalPoints[ptIdx];
                Point nextPt = arc.InternalPoints[ptIdx + 1];

                if (checkPt.EqualXY(nextPt)) {
                    arc.InternalPoints.RemoveAt(ptIdx);
                    --ptIdx;
                    continue;
                }
            }
        }

        // When every node was marked, no node removal is needed; otherwise the unmarked nodes are
        // removed first.
        bool hasNodeToRemove = usedNodeCount != Nodes.Count;
        bool arcsAlreadyClean = arcsToRemove.Count == 0;

        if (hasNodeToRemove) {
            // Nodes are removed before arcs. Arcs queued for removal may still point at removed
            // nodes, but they are discarded in the next step.
            RemoveNodes(nodeRemovalIndex);
        }

        if (arcsAlreadyClean) {
            return;
        }

        // Descending order keeps the remaining queued indices valid. With liveUpdateTopology
        // false, node connection lists are not patched here; CompleteInternal rebuilds them from
        // scratch.
        foreach (int arcToRemove in arcsToRemove.OrderDescending()) {
            RemoveArc(arcToRemove, liveUpdateTopology: false);
        }
    }

    /// <summary>
    /// Add a node to the collection of nodes
    /// </summary>
    /// <param name="pt"></param>
    public TableRow AddNode(Point pt) {
        return AddNode(pt, out _);
    }

    public TableRow AddNode(double x, double y) {
        return AddNode(new Point(x, y), out _);
    }

    public TableRow AddNode(double x, double y, out int fid) {
        return this.AddNode(new Point(x, y), out fid);
    }

    public TableRow AddNode(Point pt, out int fid) {
        var nodeToAdd = new Node(pt);
        return AddNode(nodeToAdd, out fid);
    }

    /// <summary>
    /// Every AddNode overload ends here. fid comes from the new metadata row, so it equals the
    /// node's list index only while NodeMetadata holds exactly one row per node.
    /// </summary>
    public TableRow AddNode(Node node, out int fid) {
        _nodes.Add(node);
        _nodeVersion++;

        return NodeMetadata.AddNewRow(out fid);
    }

    /// <summary>
    /// With liveUpdateTopology, arcs pointing at the removed node get -1 and arcs pointing past it
    /// shift down by one. For example, removing node 2 turns an arc (2, 5) into (-1, 4). Without
    /// it, arc endpoints are left untouched, for callers that fix them in bulk.
    /// </summary>
    public void RemoveNode(int nodeId, bool liveUpdateTopology = true) {
        _nodes.RemoveAt(nodeId);
        NodeMetadata.RemoveRow(nodeId);
        if (liveUpdateTopology) {
            for (int i = 0; i < _arcs.Count; ++i) {
                Arc arc = _arcs[i];

                if (arc.StartNode == nodeId) {
                    arc.StartNode = -1;
                }
                else if (arc.StartNode > nodeId) {
                    --arc.StartNode;
                }

                if (arc.EndNode == nodeId) {
                    arc.EndNode = -1;
                }
                else if (arc.EndNode > nodeId) {
                    --arc.EndNode;
                }
            }
        }

        _nodeVersion++;
    }

    /// <summary>
    /// Builds a keep mask of 1s with a 0 at each listed index, so duplicate indices in the input
    /// are harmless.
    /// </summary>
    public void RemoveNodes(IEnumerable<int> nodesToRemove) {
        var removalIndices = new int[Nodes.Count];
        removalIndices.Fill(1);

        foreach (int nodeToRemove in nodesToRemove) {
            removalIndices[nodeToRemove] = 0;
        }

        RemoveNodes(removalIndices);
    }

    /// <summary>
    /// nodeData holds 0 for each node to drop. Nodes are removed from the highest index down so
    /// lower indices stay valid. nodeData is then overwritten with a running count of removed nodes
    /// at or before each index, and each arc endpoint shifts down by that count. For the mask [1,
    /// 0, 1, 0, 1] the counts are [0, 1, 1, 2, 2], so an endpoint at node 4 becomes 2.
    /// </summary>
    private void RemoveNodes(int[] nodeData) {
        for (int nodeIdx = Nodes.Count - 1; nodeIdx >= 0; --nodeIdx) {
            if (nodeData[nodeIdx] == 0) {
                RemoveNode(nodeIdx, liveUpdateTopology: false);
            }
        }

        // Shift quantity
        int shiftQty = 0;
        for (int i = 0; i < nodeData.Length; ++i) {
            int dat = nodeData[i];
            if (dat == 0) {
                shiftQty++;
            }

            nodeData[i] = shiftQty;
        }

        for (int i = 0; i < Arcs.Count; ++i) {
            Arc arc = Arcs[i];

            // Endpoints of -1 have no entry in nodeData and are left as they are.
            if (arc.StartNode != -1) {
                arc.StartNode -= nodeData[arc.StartNode];
            }

            if (arc.EndNode != -1) {
                arc.EndNode -= nodeData[arc.EndNode];
            }
        }
    }


    /// <summary>
    /// Every arc endpoint at or above index moves up by one. Endpoints of -1 are below any valid
    /// index and stay put. The metadata row is inserted at the same index so rows stay aligned with
    /// nodes.
    /// </summary>
    public TableRow InsertNode(int index, Point pt) {
        var nodeToAdd = new Node(pt);
        _nodes.Insert(index, nodeToAdd);
        _nodeVersion++;

        for (int i = 0; i < _arcs.Count; ++i) {
            Arc arc = _arcs[i];
            if (arc.StartNode >= index) {
                ++arc.StartNode;
            }

            if (arc.EndNode >= index) {
                ++arc.EndNode;
            }
        }

        return NodeMetadata.InsertRow(index);
    }

    /// <summary>
    /// Only the point changes; the connections stay. Bumping _nodeVersion also changes
    /// GetArcCacheVersion, so cached arc polylines and the arc spatial index are rebuilt on their
    /// next use.
    /// </summary>
    public void MoveNode(
        int nodeId,
        Point newLocation) {
        Nodes[nodeId].Point = newLocation;
        _nodeVersion++;
    }

    /// <summary>
    /// Appends connections for both ends of an arc, in no particular order. It skips -1 or
    /// out-of-range endpoints and any connection already present. A self-loop gets both a start and
    /// an end connection on the same node. CompleteInternal later rebuilds these lists in bearing
    /// order.
    /// </summary>
    private void AddUnsortedNodeArcConnection(int arcFid) {
        Arc arc = Arcs[arcFid];

        if (arc.StartNode < Nodes.Count &&
            arc.StartNode != -1 &&
            !Nodes[arc.StartNode].Arcs.Contains(new NodeArcConnection(arcFid, true))) {
            Nodes[arc.StartNode].Arcs.Add(new NodeArcConnection(arcFid, true));
        }

        if (arc.EndNode < Nodes.Count &&
            arc.EndNode != -1 &&
            !Nodes[arc.EndNode].Arcs.Contains(new NodeArcConnection(arcFid, false))) {
            Nodes[arc.EndNode].Arcs.Add(new NodeArcConnection(arcFid, false));
        }
    }

    /// <summary>
    /// Removes connections by value, using the arc's current endpoints. Callers that change an
    /// endpoint must therefore call this before making the change.
    /// </summary>
    private void RemoveUnsortedNodeArcConnection(int arcFid) {
        Arc arc = Arcs[arcFid];

        if (arc.StartNode < Nodes.Count &&
            arc.StartNode != -1) {
            Nodes[arc.StartNode].Arcs.Remove(new NodeArcConnection(arcFid, true));
        }

        if (arc.EndNode < Nodes.Count &&
            arc.EndNode != -1) {
            Nodes[arc.EndNode].Arcs.Remove(new NodeArcConnection(arcFid, false));
        }
    }

    public TableRow AddArc(int startNode, int endNode, List<Point>? internalVertexes) {
        return AddArc(startNode, endNode, internalVertexes, out _);
    }

    public TableRow AddArc(int startNode, int endNode) {
        return AddArc(startNode, endNode, null, out _);
    }

    public TableRow AddArc(int startNode, int endNode, List<Point>? internalVertexes, out int fid) {
        var arcToAdd = new Arc(startNode, endNode, internalVertexes);
        return AddArc(arcToAdd, out fid);
    }

    public TableRow AddArc(Arc arc) {
        return AddArc(arc, out _);
    }

    /// <summary>
    /// The index handed to AddUnsortedNodeArcConnection is the metadata fid. It matches the arc's
    /// list position only while ArcMetadata holds one row per arc.
    /// </summary>
    public TableRow AddArc(Arc arc, out int fid) {
        _arcs.Add(arc);
        var tr = ArcMetadata.AddNewRow(out fid);
        AddUnsortedNodeArcConnection(fid);

        return tr;
    }

    /// <summary>
    /// Each ReconnectArc call drops and re-adds the arc's connections, so node lists stay
    /// consistent. Passing null for the vertices clears the internal points.
    /// </summary>
    public void UpdateArc(int arcFid, int newStartNode, int newEndNode, List<Point>? newInternalVertices) {
        ReconnectArc(arcFid, newStartNode, true);
        ReconnectArc(arcFid, newEndNode, false);
        Arcs[arcFid].InternalPoints = (newInternalVertices == null) ? null : new(newInternalVertices);
    }

    public void AddPolylineAsArc(Polyline pline, double endpointTol) {
        if (pline == null || pline.PointCount < 2) {
            throw new ArgumentException(nameof(pline));
        }

        Point startPt = pline.First();
        Point endPt = pline.Last();

        Arc newArc = new Arc();

        if (HitTestNode(
            queryPt: startPt,
            hitTestRadius: endpointTol,
            elementIndex: out int nodeFid)) {
            newArc.StartNode = nodeFid;
        }
        else {
            this.AddNode(startPt);
            newArc.StartNode = Nodes.Count - 1;
        }
    }

    /// <summary>
    /// Every node connection at or above idx is renumbered up by one before the new arc's own
    /// connections are added. The metadata row is inserted at the same position.
    /// </summary>
    public TableRow InsertArc(int idx, Arc arc) {
        _arcs.Insert(idx, arc);

        for (int i = 0; i < Nodes.Count; ++i) {
            var node = Nodes[i];
            for (int j = 0; j < node.Arcs.Count; ++j) {
                var arcRef = node.Arcs[j];
                if (arcRef.ArcID >= idx) {
                    node.Arcs[j] = new NodeArcConnection(arcRef.ArcID + 1, arcRef.IsStart);
                }
            }
        }

        AddUnsortedNodeArcConnection(idx);

        return ArcMetadata.InsertRow(idx);
    }

    /// <summary>
    /// With liveUpdateTopology, connections to the removed arc are dropped and connections to later
    /// arcs shift down by one; for example, removing arc 3 turns a connection to arc 5 into arc 4.
    /// Each changed connection is written back into its list.
    /// </summary>
    public void RemoveArc(int arcFID, bool liveUpdateTopology = true) {
        Arc removedArc = _arcs[arcFID];

        if (liveUpdateTopology) {
            RemoveUnsortedNodeArcConnection(arcFID);
        }

        _arcs.RemoveAt(arcFID);
        ArcMetadata.RemoveRow(arcFID);

        if (liveUpdateTopology) {
            foreach (Node node in _nodes) {
                if (node.Arcs == null) { continue; }

                for (int i = 0; i < node.Arcs.Count; ++i) {
                    var arcRef = node.Arcs[i];

                    if (arcRef.ArcID == arcFID) {
                        node.Arcs.Remove(arcRef);
                        --i;
                    }
                    else if (arcRef.ArcID > arcFID) {
                        --arcRef.ArcID;
                        node.Arcs[i] = arcRef;
                    }
                }
            }
        }

        // The tracker is told of the deletion even when liveUpdateTopology is false, so the arc
        // version still changes.
        _arcTracker.OnDeleted(removedArc);
    }

    /// <summary>
    /// Extends keepArc across the node: the node's point becomes an internal vertex, followed by
    /// delArc's internal points ordered away from the node. keepArc's end at the node is then
    /// reconnected to delArc's far node. For example, if keepArc ends at N and delArc runs N → d1 →
    /// d2 → M, keepArc gains N, d1, d2 and its end moves to M.
    /// </summary>
    public void MergeArcs(int nodeFid, int keepArcFid, int deleteArcFid, bool keepArcNodeConnectionIsStart, bool removeArcNodeConnectionIsStart) {
        Node node = Nodes[nodeFid];
        Arc keepArc = Arcs[keepArcFid];
        Arc delArc = Arcs[deleteArcFid];

        if (keepArcFid == deleteArcFid) {
            return;
        }

        if (keepArcNodeConnectionIsStart) {
            keepArc.InsertPoint(0, node.Point);
            if (delArc.InternalPointCount != 0) {
                if (removeArcNodeConnectionIsStart) {
                    // Both arcs start at the node, so delArc's points are reversed to make the
                    // prepended run read from the far node toward the node.
                    var revDelP = delArc.InternalPoints.Clone();
                    revDelP.Reverse();
                    keepArc.InsertPoints(revDelP, 0);
                }
                else {
                    // delArc ends at the node, so its points already run from the far node toward
                    // it and can be prepended as they are.
                    keepArc.InsertPoints(delArc.InternalPoints, 0);
                }
            }
        }
        else {
            keepArc.AddPoint(node.Point);
            if (delArc.InternalPointCount != 0) {
                if (!removeArcNodeConnectionIsStart) {
                    // Both arcs end at the node, so delArc's points are reversed to make the
                    // appended run lead away from the node.
                    var revDelP = delArc.InternalPoints.Clone();
                    revDelP.Reverse();
                    keepArc.AddPoints(revDelP);
                }
                else {
                    keepArc.AddPoints(delArc.InternalPoints);
                }
            }
        }

        // The far node of delArc: its end node when it was connected at its start, and its start
        // node otherwise.
        int replacementNodeFid = removeArcNodeConnectionIsStart
            ? delArc.EndNode
            : delArc.StartNode;

        ReconnectArc(keepArcFid, replacementNodeFid, keepArcNodeConnectionIsStart);
    }

    /// <summary>
    /// The node must have exactly two connections to different arcs. The first connection's arc is
    /// the one kept.
    /// </summary>
    public void MergeArcs(int nodeFid) {
        Node node = Nodes[nodeFid];

        if (node.Arcs.Count != 2 || node.Arcs[0].ArcID == node.Arcs[1].ArcID) {
            throw new InvalidOperationException("Can only merge a node when 2 unique arcs connect to it.");
        }

        NodeArcConnection firstArc = node.Arcs[0];
        NodeArcConnection secondArc = node.Arcs[1];

        int keepArcFid = firstArc.ArcID;
        int deleteArcFid = secondArc.ArcID;

        MergeArcs(nodeFid, keepArcFid, deleteArcFid, firstArc.IsStart, secondArc.IsStart);
    }

    /// <summary>
    /// The table is used exactly as given. Other members read row i as the metadata of arc i.
    /// </summary>
    public void SetArcMetadataTable(Table tbl) {
        ArcMetadata = tbl;
    }

    public void SetNodeMetadataTable(Table tbl) {
        NodeMetadata = tbl;
    }

    public void SetControlPointMetadataTable(Table tbl) {
        ControlPointMetadata = tbl;
    }

    public void UpdateControlPointPoint(int fid, Point newPoint) {
        // An unchanged point returns early without bumping _ctrlPtVersion. Region membership is
        // never changed here.
        if (_regionControlPoints[fid] == newPoint) {
            return;
        }

        _regionControlPoints[fid] = newPoint;
        _ctrlPtVersion++;
    }

    /// <summary>
    /// Connections are removed using the old endpoints, then the chosen end is changed and the
    /// connections are re-added from the new endpoints. The order matters because removal matches
    /// on the arc's current endpoints.
    /// </summary>
    public void ReconnectArc(int arcId, int newNodeId, bool isStart) {
        Arc arcToReconnect = _arcs[arcId];
        RemoveUnsortedNodeArcConnection(arcId);

        if (isStart) {
            arcToReconnect.StartNode = newNodeId;
        }
        else {
            arcToReconnect.EndNode = newNodeId;
        }

        AddUnsortedNodeArcConnection(arcId);
    }

    public TableRow AddRegionControlPoint(Point pt) {
        return AddRegionControlPoint(pt, out _);
    }

    /// <summary>
    /// After adding the row, the point is attached to the first candidate region whose outer ring
    /// contains it; holes are not tested. Candidates come from RegionSpatialIndex, so they reflect
    /// the last Complete, and with no regions nothing is attached.
    /// </summary>
    public TableRow AddRegionControlPoint(Point pt, out int fid) {
        _regionControlPoints.Add(pt);
        _ctrlPtVersion++;

        var tr = ControlPointMetadata.AddNewRow(out fid);

        List<int> regionIndices = RegionSpatialIndex.GetElements(pt);
        for (int i = 0; i < regionIndices.Count; ++i) {
            int regionIdx = regionIndices[i];
            Polygon regionPolygon = GetRegionOuterRingPolygon(regionIdx);

            if (regionPolygon.Contains(pt)) {
                CompletedRegions[regionIdx].ControlPointIndices.Add(fid);
                break;
            }
        }

        return tr;
    }

    /// <summary>
    /// Region references at or above idx shift up by one. The new point itself is not attached to
    /// any region.
    /// </summary>
    public TableRow InsertRegionControlPoint(int idx, Point pt) {
        _regionControlPoints.Insert(idx, pt);
        _ctrlPtVersion++;

        foreach (Region region in CompletedRegions) {
            for (int i = 0; i < region.ControlPointIndices.Count; ++i) {
                if (region.ControlPointIndices[i] >= idx) {
                    ++region.ControlPointIndices[i];
                }
            }
        }

        return ControlPointMetadata.InsertRow(idx);
    }

    /// <summary>
    /// References to the removed point are dropped from every region, and higher references shift
    /// down by one, mirroring the metadata row removal.
    /// </summary>
    public void RemoveRegionControlPoint(int controlPointFID) {
        _regionControlPoints.RemoveAt(controlPointFID);
        ControlPointMetadata.RemoveRow(controlPointFID);

        foreach (Region region in CompletedRegions) {
            for (int i = 0; i < region.ControlPointIndices.Count; ++i) {
                if (region.ControlPointIndices[i] == controlPointFID) {
                    region.ControlPointIndices.RemoveAt(i);
                    --i;
                }
                else if (region.ControlPointIndices[i] > controlPointFID) {
                    --region.ControlPointIndices[i];
                }
            }
        }

        _ctrlPtVersion++;
    }

    /// <summary>
    /// Once all nodes and arcs are created, compute the interconnections, and then build the regions.
    /// </summary>
    public OperationResult Complete(TopologyBuilderParams? buildParams = null, TopologyBuildDiagnostics? diagnostics = null, bool forceRecomplete = false) {
        // The first Complete on an instance first cleans out degenerate arcs and unused nodes.
        if (_isFirstComplete) {
            TryFixInvalidStates();

            _isFirstComplete = false;
        }

        // Bumping the global version first makes the region-keyed caches stale (region index,
        // region polygons and size function). The frozen scope then holds version-keyed state
        // steady while the build runs, until the method returns.
        _globalVersion++;
        using var _ = this.FreezeSafely();

        OperationResult retn = CompleteInternal(buildParams, diagnostics);

        return retn;
    }

    /// <summary>
    /// Holds up to two old regions that share an arc, filled in the order A then B.
    /// </summary>
    private struct RegionReverseLookupData {
        public Region? RegionA;
        public Region? RegionB;

        public RegionReverseLookupData() {
            RegionA = null;
            RegionB = null;
        }
    }

    /// <summary>
    /// Gets the segment leaving the given node along the arc.
    /// </summary>
    private static Segment GetNodeConnectionSegment(List<Node> nodes, Arc candidate, int nodeIndex, bool isStart) {
        // Returns the first segment out of the node along the arc: to the first internal point
        // when the arc leaves from its start, to the last internal point when it arrives at its
        // end, or to the other node when there are no internal points. Its bearing is what orders
        // connections around the node.
        Node node = nodes[nodeIndex];

        if (isStart) {
            if (candidate.InternalPoints.IsNullOrEmpty()) {
                return new Segment(node.Point, nodes[candidate.EndNode].Point);
            }

            return new Segment(node.Point, candidate.InternalPoints[0]);
        }

        if (candidate.InternalPoints.IsNullOrEmpty()) {
            return new Segment(node.Point, nodes[candidate.StartNode].Point);
        }

        PointCollection pc = candidate.InternalPoints;
        return new Segment(node.Point, pc[^1]);
    }

    /// <summary>
    /// Runs the build in stages and records problems as messages. Stage 1 lints endpoints, arc
    /// crossings, coincident nodes and node connections. Stage 2 triangulates with arcs as
    /// constraints, and stops if any message exists so far. Stage 3 walks the triangulation into
    /// regions and stamps region indices on arcs. Stage 4 attaches floating arcs when that is
    /// allowed.
    /// </summary>
    private OperationResult CompleteInternal(TopologyBuilderParams? buildParams = null, TopologyBuildDiagnostics? diagnostics = null) {
        #region Initial variables

        // Prepare profiling
        Stopwatch sw = Stopwatch.StartNew();

        if (buildParams == null) {
            buildParams = TopologyBuilderParams.Default();
        }

        // Prepare the output result
        OperationResult retn = new();

        // prepare stuff for re-building
        _regions.Clear();

        #endregion Initial variables


        #region 1.A. Most basic lint checks


        // 2. Verify that all arcs are connected on both ends.

        bool fatalError = false;
        // An arc missing an endpoint is fatal and stops the build after this loop, so later stages
        // can index Nodes with every endpoint. Region links on every arc are reset here.
        for (int i = 0; i < _arcs.Count; ++i) {
            if (_arcs[i].StartNode == -1 ||
                _arcs[i].EndNode == -1) {
                retn.AddMessage(MessageCodes.IncompleteArc.Create(i));
                retn.Result = false;
                fatalError = true;
            }

            _arcs[i].UnsetRegions();
            if (ArcHasInternalPointIdenticalToStartOrEndNode(i)) {
                retn.AddMessage(MessageCodes.ArcIdenticalEndpointAndNodeIdentical.Create(i));
            }
        }

        if (fatalError) {
            return retn;
        }

        #endregion 1.A. Most basic lint checks


        #region 1.B. Compute topology intersections

        // Because the build has already stopped for any arc missing an endpoint, every arc gets a
        // polyline here. locArcs index i is therefore arc index i, and the constraint indices
        // reported later by the triangulation are used as arc indices on that basis.
        List<Polyline> locArcs = new(capacity: Arcs.Count);
        for (int i = 0; i < Arcs.Count; ++i) {
            if (_arcs[i].StartNode != -1 &&
                _arcs[i].EndNode != -1) {
                locArcs.Add(GetArcPolyline(i));
            }
        }

        // Passed as the crossing tolerance. Each reported crossing adds an ArcsIntersect message,
        // which later stops the build.
        const double arcIntersectTol = 0.999;
        var arcIntersections = PolylineCollection.GetAllIntersections(
            lines: locArcs,
            ArcSpatialIndex,
            selfIntersections: false,
            intersectTolerance: arcIntersectTol,
            indexIntersections: true,
            sortIntersections: false);

        if (arcIntersections != null &&
            arcIntersections.Count > 0) {
            for (int i = 0; i < arcIntersections.Count; ++i) {
                var intersection = arcIntersections[i];

                int lineAFid = intersection.APolylineIndex;
                int lineBFid = intersection.BPolylineIndex;
                PointOnPolyline lineAPt = intersection.Intersection.AIntersection;
                PointOnPolyline lineBPt = intersection.Intersection.BIntersection;

                retn.AddMessage(MessageCodes.ArcsIntersect.Create(lineAFid, lineBFid));
            }
        }

        // The tolerance starts as the square root of the node extent's area, then is multiplied by
        // float.Epsilon (about 1.4e-45). A 100 by 100 extent, for example, gives 100 times
        // float.Epsilon, so only nodes at practically identical coordinates are reported as
        // coincident.
        double circumferenceHalf = Math.Sqrt(NodeSpatialIndex.Extent.Area);
        // Be a little bit smaller, just because this tolerance has been definitely used in the last half-decade
        // and is a sensible chosen default
        circumferenceHalf *= float.Epsilon;

        var nodeIntersections = PointCollection.GetAllIntersections(
            _nodes,
            node => node.Point,
            circumferenceHalf,
            NodeSpatialIndex
        );

        if (nodeIntersections != null &&
            nodeIntersections.Count > 0) {
            for (int i = 0; i < nodeIntersections.Count; ++i) {
                PointIntersection ptIntersect = nodeIntersections[i];

                int A = ptIntersect.APointIndex;
                int B = ptIntersect.BPointIndex;

                retn.AddMessage(MessageCodes.CoincidentNodes.Create(A, B));
            }
        }

        #endregion 1.B. Compute topology intersections


        #region 1.C. Network Fixing

        // 1. Build nodes and assign their arcs.
        // Reset node arcs.
        for (int i = 0; i < _nodes.Count; ++i) {
            Node node = _nodes[i];
            // Stale or unordered entries from editing are discarded here; a null list is replaced
            // by an empty one.
            if (node.Arcs == null) {
                node.Arcs = [];
            }
            else {
                node.Arcs.Clear();
            }
        }

        // Inserts the arc connection into the node, keeping the connections sorted counter-clockwise.
        void AddArcToNode(List<Arc> arcs, List<Node> nodes, int nodeIndex, int arcIndex, bool isStart) {
            // The first two connections go in as they come, since any two are in order around a
            // node. Later ones go between the first consecutive pair whose bearings enclose the
            // new segment counter-clockwise, or between the last and the first to close the
            // circle. If no gap fits, ArcNodeConnectionInvalid is added and the connection is left
            // out.
            Node node = nodes[nodeIndex];
            NodeArcConnection conn = new NodeArcConnection() { ArcID = arcIndex, IsStart = isStart };

            if (node.Arcs.Count <= 1) {
                node.Arcs.Add(conn);
                return;
            }

            Arc arc = arcs[arcIndex];
            Segment newSeg = GetNodeConnectionSegment(nodes, arc, nodeIndex, isStart);

            for (int i = 0; i < node.Arcs.Count - 1; ++i) {
                NodeArcConnection prevConn = node.Arcs[i];
                NodeArcConnection nextConn = node.Arcs[i + 1];
                Segment prevSeg = GetNodeConnectionSegment(nodes, arcs[prevConn.ArcID], nodeIndex, prevConn.IsStart);
                Segment nextSeg = GetNodeConnectionSegment(nodes, arcs[nextConn.ArcID], nodeIndex, nextConn.IsStart);

                if (Segment.BearingInOrder(prevSeg, newSeg, nextSeg, Orientation.CounterClockwise)) {
                    node.Arcs.Insert(i + 1, conn);
                    return;
                }
            }

            NodeArcConnection lastConn = node.Arcs[^1];
            NodeArcConnection firstConn = node.Arcs[0];
            Segment lastSeg = GetNodeConnectionSegment(nodes, arcs[lastConn.ArcID], nodeIndex, lastConn.IsStart);
            Segment firstSeg = GetNodeConnectionSegment(nodes, arcs[firstConn.ArcID], nodeIndex, firstConn.IsStart);

            if (Segment.BearingInOrder(lastSeg, newSeg, firstSeg, Orientation.CounterClockwise)) {
                node.Arcs.Add(conn);
                return;
            }

            retn.AddMessage(MessageCodes.ArcNodeConnectionInvalid.Create(nodeIndex));
        }

        // 3. Iterate through all arcs, and add them to their respective Nodes.
        DelaunayTinFactory tf = new DelaunayTinFactory(null);

        // The factory is handed to diagnostics before it is used, so callers can inspect its state
        // afterwards.
        if (diagnostics != null) {
            diagnostics.TinFactory = tf;
        }

        // Each arc is added at both of its ends, so a self-loop adds two connections to one node.
        // The chained checks report null ends, then out-of-range ends, then (unless allowed)
        // self-loops.
        for (int arcIdx = 0; arcIdx < _arcs.Count; ++arcIdx) {
            Arc arc = _arcs[arcIdx];

            int startNodeIdx = arc.StartNode;
            int endNodeIdx = arc.EndNode;

            if (startNodeIdx != -1) { AddArcToNode(_arcs, _nodes, startNodeIdx, arcIdx, isStart: true); }
            if (endNodeIdx != -1) { AddArcToNode(_arcs, _nodes, endNodeIdx, arcIdx, isStart: false); }

            if (startNodeIdx == -1 || endNodeIdx == -1) {
                retn.AddMessage(MessageCodes.NullNodeArc.Create(arcIdx));
            }
            else if (startNodeIdx < 0 || startNodeIdx >= _nodes.Count || endNodeIdx < 0 || endNodeIdx >= _nodes.Count) {
                retn.AddMessage(MessageCodes.ArcIndexingError.Create(arcIdx));
            }
            else if (!buildParams.AllowArcToStartAndEndOnSameNode &&
                startNodeIdx == endNodeIdx) {
                retn.AddMessage(MessageCodes.SelfLoopingArc.Create(arcIdx));
            }
        }

        // 1. Iterate over nodes.
        if (!buildParams.AllowFloatingNodes) {
            // After the rebuild, a node with no connections is reported as floating.
            for (int nodeIdx = 0; nodeIdx < _nodes.Count; ++nodeIdx) {
                Node node = _nodes[nodeIdx];

                // 3. Forbid nodes without arcs.
                if (node.Arcs.Count == 0) {
                    retn.AddMessage(MessageCodes.FloatingNode.Create(nodeIdx));
                }
            }
        }

        // 6. Identify non-completed arcs.
        if (!buildParams.AllowFloatingArcs) {
            // An arc with a single connection at both ends touches nothing and is floating. An arc
            // with a single connection at one end dangles and is hanging. Both cases fail the
            // build.
            for (int arcIdx = 0; arcIdx < Arcs.Count; ++arcIdx) {
                Arc arc = Arcs[arcIdx];
                if (Nodes[arc.StartNode].Arcs.Count == 1 && Nodes[arc.EndNode].Arcs.Count == 1) {
                    retn.AddMessage(MessageCodes.FloatingArc.Create(arcIdx));
                    retn.Result = false;
                }
                else if (Nodes[arc.StartNode].Arcs.Count == 1 || Nodes[arc.EndNode].Arcs.Count == 1) {
                    retn.AddMessage(MessageCodes.HangingArc.Create(arcIdx));
                    retn.Result = false;
                }
            }
        }

        #endregion 1.C. Network Fixing

        #region 2. Compute arcs from network

        // Every arc polyline becomes a breakline; with no inputs at all the build ends with
        // NoArcs.
        tf.AddBreaklines(locArcs);

        if (!tf.HasInputs()) {
            retn.AddMessage(MessageCodes.NoArcs.Create());
            sw.Stop();
            retn.Result = false;
            return retn;
        }

        // 4. Build triangulation from arcs.
        var constrainedIndices = new HashSet<(int minIdx, int maxIdx)>();
        // Called when two constraints compete for the same triangulation edge. The pair of source
        // arc indices is stored smallest first, so each overlapping pair is reported once.
        tf.OnEdgeOverConstrained = (ConstrainedEdge edgeA, ConstrainedEdge edgeB) => {
            int fidA = edgeA.EnforcedFromIndex;
            int fidB = edgeB.EnforcedFromIndex;

            if (fidA < fidB) {
                constrainedIndices.Add((fidA, fidB));
            }
            else {
                constrainedIndices.Add((fidB, fidA));
            }
        };

        Tin tin = tf.ComputeTIN();

        if (diagnostics != null) {
            diagnostics.CompletedTin = tin;
        }

        foreach ((int minIdx, int maxIdx) in constrainedIndices) {
            // Error.
            retn.AddMessage(MessageCodes.ArcsOverlapping.Create(minIdx, maxIdx));
        }

        // Any message so far stops the build before regions are made. This includes warnings such
        // as SelfLoopingArc.
        if (retn.Messages.Count > 0) {
            retn.Result = false;
            return retn;
        }

        #endregion 2. Compute arcs from network


        #region 3. Build regions

        // Regions are rebuilt here. Each ring arc then records its region on the side given by its
        // direction: RegionA when forward and RegionB when backward.
        BuildRegions_WalkTheTin(tf, tin, retn);
        // Fixup the regions, attach control points, and store the region Fid's along the arcs.
        for (int rgnIdx = 0; rgnIdx < _regions.Count; ++rgnIdx) {
            Region rgn = _regions[rgnIdx];

            var rgnOuterPoly = GetRegionOuterRingPolygon(rgnIdx);
            // A zero-area region is reported but kept.
            if (rgnOuterPoly.Area == 0) {
                retn.AddMessage(MessageCodes.RegionWithZeroArea.Create(rgnIdx));
            }


            foreach (ArcWithDirection outerArcRef in rgn.OuterRing.Arcs) {
                Arc arc = Arcs[outerArcRef.ArcID];

                if (outerArcRef.IsForward) {
                    arc.RegionA = rgnIdx;
                }
                else {
                    arc.RegionB = rgnIdx;
                }
            }

            if (rgn.InnerRings != null) {
                foreach (RegionRing innerRing in rgn.InnerRings) {
                    foreach (ArcWithDirection innerArcRef in innerRing.Arcs) {
                        Arc arc = Arcs[innerArcRef.ArcID];

                        if (innerArcRef.IsForward) {
                            arc.RegionA = rgnIdx;
                        }
                        else {
                            arc.RegionB = rgnIdx;
                        }
                    }
                }
            }
        }

        #endregion 3. Build regions



        #region 4.C. Attach hanging or floating arcs

        // Each arc still without a region on either side goes to the first region whose outer ring
        // contains both endpoints while no single hole contains both. Both sides get that region.
        // Arcs left unplaced are reported as external.
        if (buildParams.AllowFloatingArcs) {
            // Attach floating arcs to regions
            for (int i = 0; i < Arcs.Count; ++i) {
                Arc arc = Arcs[i];

                if (arc.RegionA == -1 && arc.RegionB == -1) {
                    Point arcStart = Nodes[arc.StartNode].Point;
                    Point arcEnd = Nodes[arc.EndNode].Point;

                    for (int rgnIdx = 0; rgnIdx < _regions.Count; ++rgnIdx) {
                        Region rgn = _regions[rgnIdx];

                        Polygon outerPoly = GetRegionOuterRingPolygon(rgnIdx);

                        if (outerPoly.Contains(arcStart) && outerPoly.Contains(arcEnd)) {
                            bool regionIsAValidContainer = true;
                            // If we have inner rings, check if the arc is within any of them, and if it is, it's not part of this region
                            if (rgn.InnerRingCount > 0) {
                                foreach (RegionRing innerRing in rgn.InnerRings) {
                                    Polygon innerPoly = ComputeRingPolygon(innerRing);
                                    if (innerPoly.Contains(arcStart) && innerPoly.Contains(arcEnd)) {
                                        regionIsAValidContainer = false;
                                        break; // No need to check further inner rings
                                    }
                                }
                            }

                            // If we still believe we're within the outer ring, and we're not in any inner rings, we found our region
                            if (regionIsAValidContainer) {
                                arc.RegionA = rgnIdx;
                                arc.RegionB = rgnIdx;
                                break; // Found the region, no need to check further regions
                            }
                        }
                    }
                }

                if (arc.RegionA == -1 && arc.RegionB == -1) {
                    retn.AddMessage(MessageCodes.ExternalArc.Create(i));
                }
            }
        }

        #endregion 4.C. Attach hanging or floating arcs


        #region 8. Completion

        // ... all things complete.

        sw.Stop();

        // Any message, even a warning, makes the result false.
        retn.Result = retn.Messages.Count == 0;
        _logger.LogDebug("Completed the topology in {ms}ms.", sw.ElapsedMilliseconds);

        return retn;

        #endregion 8. Completion
    }

    /// <summary>
    /// Exceptions are logged at debug level and become a null result.
    /// </summary>
    private TinSizeFunction? ComputeGlobalSizeFunction() {
        try {
            var meshResult = this.BuildConceptualMesh(out var cmesh);
            if (meshResult.Success) {
                return cmesh.GetGlobalSizeFunction();
            }
        }
        catch (Exception exc) {
            _logger.LogDebug("Exception while trying to build global size function {exc}", exc);
        }

        return null;
    }

    /// <summary>
    /// Traces the face on each side of every arc through the triangulation to get rings. Rings with
    /// positive polygon area are held back as hole candidates; the rest become regions, keyed by
    /// the triangle that seeded them. A flood fill from a border triangle marks the outside, and
    /// held-back rings it reaches are dropped. Each remaining ring becomes a hole of the region
    /// found by searching from its triangle.
    /// </summary>
    public void BuildRegions_WalkTheTin(DelaunayTinFactory tf, Tin tin, OperationResult retn) {
        // Each arc side is traced once, so the set is sized for two directions per arc.
        HashSet<ArcWithDirection> visitedArcDirections = new(Arcs.Count * 2); // Track arcs and directions our algorithm has traveled along.

        //// Outer ring meant, boundary ring for the region's polygon, vs. an inner ring, which is a hole.
        List<RegionRingPackage> generatedRegionRings = new(); // Outer rings which are generated.

        // For each arc, 
        for (int i = 0; i < Arcs.Count; ++i) {
            SolveSingleArc(tf, tin, i, visitedArcDirections, out var rootLeft, out var rootRight, retn);

            if (rootLeft != null) {
                generatedRegionRings.Add(rootLeft);
            }
            if (rootRight != null) {
                generatedRegionRings.Add(rootRight);
            }
        }

        // Now that we have all the rings, 
        var ringIdxToPolygonAreas = new List<int>();
        var triangleIdxToArcOuterRing = new Dictionary<int, int>();
        for (int i = 0; i < generatedRegionRings.Count; ++i) {
            RegionRingPackage package = generatedRegionRings[i];
            RegionRing ring = package.Ring;
            var ringPoly = ComputeRingPolygon(ring);
            // The sign of the ring polygon's area is what separates the two ring orientations.
            if (ringPoly.Area > 0) {
                // Mark region for deferred processing later.
                ringIdxToPolygonAreas.Add(i);
                continue;
            }

            // Hanging arcs found inside this face are stored with the region and get it on both
            // sides.
            Region region = new Region() { OuterRing = ring, ContainedArcs = package.HangingArcs?.ToList() };
            _regions.Add(region);

            int regionIndex = _regions.Count - 1;
            // Records the seeding triangle so that a later hole search can lead back to this
            // region.
            triangleIdxToArcOuterRing[package.TriangleIdx] = regionIndex;

            if (region.ContainedArcs != null) {
                foreach (int hangingArcIdx in region.ContainedArcs!) {
                    Arcs[hangingArcIdx].RegionA = Arcs[hangingArcIdx].RegionB = regionIndex;
                }
            }
        }

        TinFloodFillHelper tinflood = TinFloodFillHelper.CheckConstraints(tf);
        int startIdx = -1;
        // Find an unconstrained triangle, and start at that triangle.
        for (int i = 0; i < tin.TriangleCount; ++i) {
            // A triangle with a missing neighbour (-1) lies on the triangulation's border, outside
            // every region.
            var tri = tin.TriangleDefinition[i];
            if (tri.at0 == -1 || tri.at1 == -1 || tri.at2 == -1) {
                startIdx = i;
                break;
            }
        }

        // With no border triangle there is no outside to start from, so the build throws.
        if (startIdx == -1) {
            throw new Exception("Triangulation error.");
        }

        var visited = tinflood.Start([startIdx], true);

        foreach (int i in ringIdxToPolygonAreas) {
            RegionRingPackage package = generatedRegionRings[i];
            int triIndex = package.TriangleIdx;

            // A hole candidate whose triangle was reached from the border is the outer boundary of
            // the whole network, not a hole.
            if (visited.Contains(triIndex)) {
                // We got covered by the transitively closed flood fill.
                continue;
            }

            // Searches from the ring's triangle for a triangle that seeded a region; that region
            // receives the ring as an inner ring.
            bool foundInnerTri = tinflood.TryFind(
                triIndex,
                (tri) => triangleIdxToArcOuterRing.ContainsKey(tri),
                out int innerTri
            );

            if (!foundInnerTri) {
                throw new Exception("Triangulation error");
            }

            var rgnIdx = triangleIdxToArcOuterRing[innerTri];
            var rgn = _regions[rgnIdx];
            rgn.AddInnerRing(package.Ring);
        }

        // Control points are attached only after all holes are placed, because the containment
        // test excludes holes.
        for (int i = 0; i < _regions.Count; ++i) {
            AssociateRegionWithBestControlPoint(i, retn);
        }
    }

    /// <summary>
    /// Finds the faces left and right of an arc and traces each into a ring, skipping any side
    /// already covered by another arc's ring. If tracing either side fails, both outputs are null,
    /// so the arc yields no ring in this call.
    /// </summary>
    private void SolveSingleArc(DelaunayTinFactory tf, Tin tin, int arcIdx, HashSet<ArcWithDirection> visitedArcs, out RegionRingPackage? forward, out RegionRingPackage? backward, OperationResult retn) {
        ArcWithDirection forwardRef = new ArcWithDirection(arcIdx, true);
        ArcWithDirection backwardRef = new ArcWithDirection(arcIdx, false);
        bool isForwardVisited = visitedArcs.Contains(forwardRef);
        bool isBackwardVisited = visitedArcs.Contains(backwardRef);

        if (isForwardVisited && isBackwardVisited) {
            forward = null;
            backward = null;
            return;
        }

        // We want a starting ctr edge handle
        if (!tf.FindConstrainedEdge(arcIdx, invert: false, shortest: true, out var edge)) {
            throw new Exception("Triangulation error.");
        }

        // The arc's constraint edge chosen here supplies one triangle on each side. edge.Item1 and
        // edge.Item2 are its triangulation point indices.
        Point edgeStartPt = tin.Points[edge.Item1];
        Point edgeEndPt = tin.Points[edge.Item2];
        EdgeDefinition ed = tin.FindEdge(edge.Item1, edge.Item2, false);

        // Traces the ring from triangle tIdx across ed. It returns null when the arc itself turns
        // out to hang inside that face. Both directions of every hanging arc are marked visited so
        // no later arc starts a ring from them.
        Tuple<RegionRing?, HashSet<int>?>? CheckRing(int tIdx, bool isForward) {
            var arcs = FindRegionArcs(tf, tin, tIdx, ed, out var visitedHangingArcs, retn);
            if (visitedHangingArcs != null && visitedHangingArcs.Contains(arcIdx)) {
                return null;
            }

            RegionRing? ring = arcs == null
                ? null
                : BuildRing(arcs, isForward);

            if (ring != null) {
                for (int i = 0; i < ring.Arcs.Count; ++i) {
                    visitedArcs.Add(ring.Arcs[i]);
                }
            }

            if (visitedHangingArcs != null) {
                foreach (int hangingArc in visitedHangingArcs) {
                    visitedArcs.Add(new ArcWithDirection(hangingArc, true));
                    visitedArcs.Add(new ArcWithDirection(hangingArc, false));
                }
            }

            return new(ring, visitedHangingArcs);
        }

        // Orients ed so that its A point is edge.Item1, matching edgeStartPt.
        if (ed.APointIndex != edge.Item1) {
            ed = ed.Flip();
        }

        Polyline arcPline = GetArcPolyline(arcIdx);

        int aTriangle = ed.ATriangleIndex;

        // Projecting the edge ends onto the arc shows whether the edge runs with the arc or
        // against it. For example, on an arc 10 long, ends at distances 3 then 7 run with it,
        // while 7 then 3 run against it.
        PointOnPolyline edgeStartOnArc = arcPline.NearestPointOnPolyline(edgeStartPt);
        PointOnPolyline edgeEndOnArc = arcPline.NearestPointOnPolyline(edgeEndPt);
        double edgeStartDistance = arcPline.DistanceAlong(edgeStartOnArc);
        double edgeEndDistance = arcPline.DistanceAlong(edgeEndOnArc);

        int bTriangle = ed.OtherTriangle(aTriangle);

        TriangleDefinition aTriDef = tin.TriangleDefinition[aTriangle];
        int apt0 = aTriDef.Point012ByGlobalIdx(ed.APointIndex);
        // In triangle A, when B's position follows A's counter-clockwise, the triangle runs A → B
        // counter-clockwise and therefore lies to the left of A → B.
        int bpt0 = aTriDef.Point012ByGlobalIdx(ed.BPointIndex);

        // Search the triangle, which contains A -> B, which is left of the arc 
        bool isATriangleLeft = aTriDef.GetCounterClockwiseE012(apt0) == bpt0;

        // When the edge runs against the arc's direction, the sides swap.
        if (edgeEndDistance < edgeStartDistance) {
            isATriangleLeft = !isATriangleLeft;
        }

        // The left face yields the forward ring and the right face yields the backward ring.
        int leftTriIdx, rightTriIdx;
        if (isATriangleLeft) {
            leftTriIdx = aTriangle;
            rightTriIdx = bTriangle;
        }
        else {
            leftTriIdx = bTriangle;
            rightTriIdx = aTriangle;
        }

        if (!isForwardVisited) {
            var forwardRing = CheckRing(leftTriIdx, true);
            if (forwardRing == null || forwardRing.Item1 == null) {
                forward = null;
                backward = null;
                return;
            }

            // The package keeps the seeding triangle and any hanging arcs for
            // BuildRegions_WalkTheTin.
            forward = new() { Ring = forwardRing.Item1, HangingArcs = forwardRing.Item2, TriangleIdx = leftTriIdx };
        }
        else {
            forward = null;
        }

        if (!isBackwardVisited) {
            var backwardRing = CheckRing(rightTriIdx, false);
            if (backwardRing == null || backwardRing.Item1 == null) {
                forward = null;
                backward = null;
                return;
            }

            backward = new() { Ring = backwardRing.Item1, HangingArcs = backwardRing.Item2, TriangleIdx = rightTriIdx };
        }
        else {
            backward = null;
        }
    }

    /// <summary>
    /// Walks the boundary of the face holding triangle tIdx, starting at constrained edge ed and
    /// stepping from constraint to constraint with RotateCandidate until it is back at the start.
    /// Consecutive edges of one arc collapse into one entry, and IsForward sets each new entry's
    /// direction. Returns null when the walk closes on one arc in opposite directions.
    /// </summary>
    private List<ArcWithDirection>? FindRegionArcs(DelaunayTinFactory tf, Tin tin, int tIdx, EdgeDefinition ed, out HashSet<int>? visitedHangingArcs, OperationResult retn) {
        bool isConstrained = tf.IsConstrained(ed.APointIndex, ed.BPointIndex, out _, out int startingConstraintIdx);
        if (!isConstrained) {
            throw new Exception("Triangulation error - Arc not constrained.");
        }

        visitedHangingArcs = null;
        TriangleDefinition triDef = tin.TriangleDefinition[tIdx];
        int e012 = triDef.GetEdge012(ed.APointIndex, ed.BPointIndex);

        // Constrains the domain between a visited hanging arc 
        Dictionary<(int fromTriIdx, int toTriIdx), int> visited = new();

        // Records each constrained edge crossed as (triangle, neighbour across that edge) together
        // with its arc index. Dictionary.Add throws if the same step is recorded twice.
        void AddVisited(int fromtIdx, int from012, int constraintIdx) {
            var fromTri = tin.TriangleDefinition[fromtIdx];
            int toTriIdx = fromTri.AdjacentTriangleIdx(from012);
            visited.Add((fromtIdx, toTriIdx), constraintIdx);
        }

        // Seed points...
        triDef.EdgePoints(e012, out int nextPtIdx, out int prevPtIdx);

        List<ArcWithDirection> arcsToReturn = [];
        // The starting edge's points, taken in this order, decide the first arc's direction.
        Segment wantedArcSeg = new(tin.Points[nextPtIdx], tin.Points[prevPtIdx]);
        arcsToReturn.Add(new ArcWithDirection(startingConstraintIdx, IsForward(startingConstraintIdx, wantedArcSeg)));

        int startTIdx = tIdx;
        int startE012 = e012;
        AddVisited(startTIdx, startE012, startingConstraintIdx);

        // *SANITY CHECK*
        int maxIterations = tin.TriangleCount + 2;
        // More than TriangleCount + 2 steps is treated as a walk that never closes.
        int iterations = 0;

        do {
            if (iterations++ > maxIterations) {
                // INFINITE LOOP....
                throw new Exception("Triangulation error");
            }

            RotateCandidate(tf, tin, tIdx, e012,
                out int nextTIdx, out int nextE012, out int constraintIdx);

            tIdx = nextTIdx;
            e012 = nextE012;


            // Back on the starting triangle and edge, so the face is closed.
            if (tIdx == startTIdx && e012 == startE012) {
                break;
            }

            AddVisited(tIdx, e012, constraintIdx);
            // Still on the same arc as the last entry, so no new entry is added.
            if (constraintIdx == arcsToReturn[^1].ArcID) {
                continue;
            }

            wantedArcSeg = tin.GetEdgeSegment(tIdx, e012);
            arcsToReturn.Add(new ArcWithDirection(constraintIdx, IsForward(constraintIdx, wantedArcSeg)));
        } while (true);

        // A walk that starts partway along an arc sees that arc at both ends of the list. The same
        // direction means a closed ring, and the duplicate entry is dropped; opposite directions
        // fail the trace.
        if (arcsToReturn.Count > 1 && arcsToReturn[0].ArcID == arcsToReturn[^1].ArcID) {
            if (arcsToReturn[0].IsForward != arcsToReturn[^1].IsForward) {
                retn.Result = false;
                visitedHangingArcs = null;
                return null;
            }
            else {
                // Closed structure
                arcsToReturn.RemoveAt(arcsToReturn.Count - 1);
            }
        }

        // An edge crossed both ways, (a, b) and (b, a), means the walk went down one side of an
        // arc and back up the other, so that arc hangs inside the face.
        foreach ((var footprint, int visitedArcIdx) in visited) {
            (int start, int end) = footprint;
            var reverseFootprint = (end, start);
            if (visited.TryGetValue(reverseFootprint, out int visitedArcIdx2)) {
                visitedHangingArcs ??= [];
                visitedHangingArcs.Add(visitedArcIdx2);
            }
        }

        // Hanging arcs are cut from the ring, and if the first entry hangs the list is emptied.
        // Otherwise, at the first hanging arc the walk notes the node it leaves from, then drops
        // entries until one leaves from that node again, which is kept. For example, a, h1, b, h2,
        // c, with h1 and c both leaving node 7, leaves a, c.
        if (visitedHangingArcs != null) {
            var fArc = arcsToReturn[0];
            if (visitedHangingArcs.Contains(fArc.ArcID)) {
                arcsToReturn.Clear();
            }

            bool foundStartConflict = true;
            int startConflictVal = -1;
            for (int arcsIdx = 1; arcsIdx < arcsToReturn.Count; ++arcsIdx) {
                var arcRef = arcsToReturn[arcsIdx];

                if (visitedHangingArcs.Contains(arcRef.ArcID)) {
                    if (foundStartConflict) {
                        var arcConflict = Arcs[arcRef.ArcID];

                        startConflictVal = arcRef.IsForward
                            ? arcConflict.StartNode
                            : arcConflict.EndNode;

                        foundStartConflict = false;
                        arcsToReturn.RemoveAt(arcsIdx);
                        --arcsIdx;
                        continue;
                    }

                    // Remove this arc from the ones we'll return
                    arcsToReturn.RemoveAt(arcsIdx);
                    --arcsIdx;
                    continue;
                }

                if (foundStartConflict) {
                    continue;
                }

                var arc = Arcs[arcRef.ArcID];
                int arcEndNodeIdx = arcRef.IsForward
                    ? arc.StartNode
                    : arc.EndNode;

                if (startConflictVal == arcEndNodeIdx) {
                    foundStartConflict = true;
                    continue;
                }

                arcsToReturn.RemoveAt(arcsIdx);
                --arcsIdx;
            }
        }

        return arcsToReturn;
    }

    /// <summary>
    /// Tells whether seg, taken from A to B, runs in the arc's direction. Without internal points,
    /// the fractions of A and B along the straight node-to-node segment are compared. For example,
    /// on (0,0) → (10,0), A at (2,0) and B at (5,0) give 0.2 &lt; 0.5, so the result is true.
    /// </summary>
    private bool IsForward(int arcIdx, Segment seg) {
        Arc arc = Arcs[arcIdx];
        if (arc.InternalPointCount == 0) {
            var simpleArcSeg = GetSimplifiedArcSegment(arcIdx);

            var startFrac = simpleArcSeg.FractionAlong(seg.A);
            var endfrac = simpleArcSeg.FractionAlong(seg.B);

            return startFrac < endfrac;
        }

        Polyline pline = GetArcPolyline(arcIdx);
        // With internal points, the first arc segment that has both points within a squared
        // distance of 0.0001 decides. Points beyond opposite ends settle it directly; otherwise
        // their fractions along that segment are compared. If no segment holds both points, the
        // method throws.
        for (int i = 0; i < pline.SegmentCount; ++i) {
            Segment candidateSeg = pline.Segments[i];
            double TOL = 0.0001;
            // Get Distance to segment.
            var diff = candidateSeg.DistanceToPointSquared(seg.A.X, seg.A.Y, out RelativePosition aPosition);

            if (diff <= TOL) {
                // A lies on the candidate segment.
                diff = candidateSeg.DistanceToPointSquared(seg.B.X, seg.B.Y, out RelativePosition bPosition);

                if (diff <= TOL) {
                    // A and B both lie on the candidate segment.
                    if (aPosition == RelativePosition.OnOrBeforeA && bPosition == RelativePosition.OnOrAfterB) {
                        return true;
                    }
                    if (aPosition == RelativePosition.OnOrAfterB && bPosition == RelativePosition.OnOrBeforeA) {
                        return false;
                    }

                    var startFrac = candidateSeg.FractionAlong(seg.A);
                    var endfrac = candidateSeg.FractionAlong(seg.B);

                    return startFrac < endfrac;
                }
            }
        }

        throw new Exception("Segment not on ARC - Triangulation issue.");
    }

    private RegionRing BuildRing(List<ArcWithDirection> arcs, bool startForward) {
        RegionRing retn = new(0) {
            Arcs = arcs
        };

        return retn;
    }

    /// <summary>
    /// From edge e012 of triangle tIdx, moves to the next edge counter-clockwise; if that edge is
    /// constrained the result stays in this triangle. Otherwise it turns clockwise around the
    /// shared point p0 through neighbouring triangles, each time taking the edge after the shared
    /// one, until a constrained edge appears. It returns that triangle, edge and arc index.
    /// </summary>
    private static void RotateCandidate(DelaunayTinFactory tf, Tin tin, int tIdx, int e012, out int nextTIdx, out int nextE012, out int constraintIdx) {
        TriangleDefinition triDef = tin.TriangleDefinition[tIdx];
        e012 = triDef.GetCounterClockwiseE012(e012);

        triDef.EdgePoints(e012, out int p0, out int p1);
        int commonPt = p0;

        bool isConstrained = tf.IsConstrained(p0, p1,
                                            out _, out int foundConstraintIdx);
        if (isConstrained) {
            nextTIdx = tIdx;
            nextE012 = e012;
            constraintIdx = foundConstraintIdx;
            return;
        }

        int itrCount = 0;
        int maxItrCount = tin.TriangleCount + 2;
        do {
            if (itrCount++ > maxItrCount) {
                // INFINITE LOOP....
                throw new Exception("Triangulation error.");
            }

            tIdx = triDef.GetClockwiseTriangleAroundPoint(commonPt);
            triDef = tin.TriangleDefinition[tIdx];
            e012 = triDef.GetEdge012(p0, p1);
            e012 = triDef.GetCounterClockwiseE012(e012);

            triDef.EdgePoints(e012, out p0, out p1);

            isConstrained = tf.IsConstrained(p0, p1,
                                           out _, out foundConstraintIdx);
        }
        while (!isConstrained);

        nextTIdx = tIdx;
        nextE012 = e012;
        constraintIdx = foundConstraintIdx;
    }

    /// <summary>
    /// Builds regions by flood-filling the triangles between constrained edges; each connected set
    /// without a deleted triangle becomes a region. The arcs on a set's constrained edges are
    /// chained by shared nodes into rings. Each ring is turned counter-clockwise, the largest by
    /// area becomes the outer ring, and the others become holes.
    /// </summary>
    private void BuildRegions_TinFloodFill(DelaunayTinFactory tf, Tin tin, OperationResult retn, TopologyBuildDiagnostics? diagnostics) {
        // Buffer reused by the neighbour callback; its contents change on every call.
        int[] triAts = new int[3];

        FloodFillHelper tinFlood = new(
            (tIdx) => {
                var tri = tin.TriangleDefinition[tIdx];
                triAts[0] = tri.at0;
                triAts[1] = tri.at1;
                triAts[2] = tri.at2;
                return triAts;
            },
            (tFrom, tTo) => {
                // Spreading stops at the border (-1) and at any constrained edge.
                if (tTo == -1) {
                    // Stop at -1
                    return false;
                }

                var tri = tin.TriangleDefinition[tFrom];
                var tri2 = tin.TriangleDefinition[tTo];
                int e012 = tri.GetEdge012(tTo);
                tri.EdgePoints(e012, out int ep0, out int ep1);

                bool isCtr = tf.IsConstrained(ep0, ep1, out _, out int ctrIdx);

                if (isCtr) {
                    return false;
                }

                return true;
            }
        );

        List<HashSet<int>> regionTriSets = [];

        if (diagnostics != null) {
            diagnostics.RegionTriangles = regionTriSets;
        }

        // Each pass starts from the lowest unvisited triangle, and passes continue until every
        // triangle has been visited.
        BitArray hasVisited = new(tin.TriangleCount);
        while (true) {
            // Find a triangle that hasn't been visited yet.
            int t0 = 0;
            for (; t0 < tin.TriangleCount; ++t0) {
                if (!hasVisited[t0]) {
                    break;
                }
            }

            if (t0 == tin.TriangleCount) {
                // All triangles have been visited.
                break;
            }

            HashSet<int> triSet = tinFlood.Start([t0], true);

            bool hasDeletedTri = false;

            foreach (int triIdx in triSet) {
                hasVisited[triIdx] = true;
                // A set that holds a deleted triangle is left out of the regions.
                if (tin.TriangleDefinition[triIdx].IsDeleted) {
                    hasDeletedTri = true;
                }
            }

            if (!hasDeletedTri) {
                regionTriSets.Add(triSet);
            }
        }


        if (_regions.Capacity < regionTriSets.Count) {
            _regions.Capacity = regionTriSets.Count;
        }

        foreach (HashSet<int> regionTriSet in regionTriSets) {
            // Store all ARCs associated with the triangles.
            HashSet<int> circumscribingArcs = new();
            // Each constrained edge of the set's triangles adds its arc index, and the set keeps
            // each arc only once.
            foreach (int triIdx in regionTriSet) {
                var tri = tin.TriangleDefinition[triIdx];

                if (tf.IsConstrained(tri.p0, tri.p1, out bool isGeneratedCtr, out int ctrIdx)) {
                    if (isGeneratedCtr) {
                        throw new Exception();
                    }

                    circumscribingArcs.Add(ctrIdx);
                }

                if (tf.IsConstrained(tri.p1, tri.p2, out isGeneratedCtr, out ctrIdx)) {
                    if (isGeneratedCtr) {
                        throw new Exception();
                    }

                    circumscribingArcs.Add(ctrIdx);
                }

                if (tf.IsConstrained(tri.p2, tri.p0, out isGeneratedCtr, out ctrIdx)) {
                    if (isGeneratedCtr) {
                        throw new Exception();
                    }

                    circumscribingArcs.Add(ctrIdx);
                }
            }

            // Start creating a ring out of the circumscribing arcs
            List<RegionRing> arcRings = [];
            int[] arcs = circumscribingArcs.ToArray();
            // Marks which of this set's arcs already belong to a ring.
            bool[] arcThing = new bool[arcs.Length];

            while (true) {
                int availableArcIdx = -1;
                for (int i = 0; i < arcs.Length; ++i) {
                    if (!arcThing[i]) {
                        availableArcIdx = i;
                        break;
                    }
                }

                if (availableArcIdx == -1) {
                    // All arcs have been accounted for...
                    break;
                }

                // [START RING STARTING WITH AVAILABLE ARC]
                RegionRing ring = new(0);

                arcRings.Add(ring);
                int lastArcFid = arcs[availableArcIdx];
                arcThing[availableArcIdx] = true;

                Arc arc = Arcs[lastArcFid];
                int firstArcFid = lastArcFid;
                int lookingForNode = arc.EndNode;
                ring.Add(new ArcWithDirection(lastArcFid, false));

                // A self-loop that is the only arc in the set is a complete ring by itself.
                if (arc.StartNode == arc.EndNode) {
                    // Lone arc, in the middle of a region.
                    if (arcs.Length == 1) {
                        continue;
                    }
                }

                // Each round looks for an unused arc meeting lookingForNode and moves on to that
                // arc's far end. A round with no match ends the ring, and a hanging arc is
                // reported unless the ring's first and last nodes meet.
                for (int l = 1; l < arcs.Length; ++l) {
                    int lastLastArc = lastArcFid;
                    for (int i = 1; i < arcs.Length; ++i) {
                        int candidateArcFid = arcs[i];

                        if (candidateArcFid == lastArcFid || arcThing[i]) {
                            continue;
                        }

                        var candidateArc = Arcs[candidateArcFid];

                        if (candidateArc.StartNode == lookingForNode) {
                            // We are arriving at this arc.
                            lastArcFid = candidateArcFid;
                            arcThing[i] = true;

                            // We need to continue next from the end of this arc.
                            lookingForNode = candidateArc.EndNode;
                            var wad = new ArcWithDirection(lastArcFid, false);
                            ring.Add(wad);
                            break;
                        }

                        if (candidateArc.EndNode == lookingForNode) {
                            // We are arriving at this arc.
                            lastArcFid = candidateArcFid;
                            arcThing[i] = true;

                            // We need to continue next from the start of this arc.
                            lookingForNode = candidateArc.StartNode;
                            var wad = new ArcWithDirection(lastArcFid, true);
                            ring.Add(wad);
                            break;
                        }
                    }

                    if (lastLastArc == lastArcFid) {
                        // Found no candidate, to our current node...
                        if (firstArcFid == lastArcFid) {
                            // No arc continues from the first arc.
                            retn.AddMessage(MessageCodes.HangingArc.Create());
                            break;
                        }

                        ArcWithDirection beginningWad = ring.Arcs[0];
                        List<ArcWithDirection> ringArcs = ring.Arcs;
                        ArcWithDirection endingWad = ringArcs[^1];

                        Arc beginningArc = Arcs[beginningWad.ArcID];
                        Arc endingArc = Arcs[endingWad.ArcID];
                        int removingIdxFrom = beginningWad.IsForward
                            ? beginningArc.StartNode
                            : beginningArc.EndNode;
                        int removingIdxTo = endingWad.IsForward
                            ? endingArc.EndNode
                            : endingArc.StartNode;

                        if (removingIdxFrom == removingIdxTo) {
                            // The ring is closed.
                            break;
                        }

                        // This ring has a hanging arc.
                        retn.AddMessage(MessageCodes.HangingArc.Create());
                        break; // ... we don't need to try finding another ring, so exit this loop.
                    }


                    // Must have found a new candidate, so continue down the algorithm.
                }
            }

            int outerMostRingIdx = -1;
            double largestArea = double.MinValue;
            for (int i = 0; i < arcRings.Count; ++i) {
                RegionRing ring = arcRings[i];

                // Ensure that all arcs in the ring are forward 
                Polygon polygon = new();
                for (int j = 0; j < ring.Arcs.Count; ++j) {
                    ArcWithDirection wad = ring.Arcs[j];
                    Arc arc = Arcs[wad.ArcID];

                    if (wad.IsForward) {
                        if (!arc.InternalPoints.IsNullOrEmpty()) {
                            polygon.AddRange(arc.InternalPoints);
                        }
                        polygon.Add(Nodes[arc.EndNode].Point);
                    }
                    else {
                        if (!arc.InternalPoints.IsNullOrEmpty()) {
                            polygon.AddRangeReverse(arc.InternalPoints);
                        }
                        polygon.Add(Nodes[arc.StartNode].Point);
                    }
                }

                // Rings are turned counter-clockwise so that outer rings and holes share one
                // orientation; the absolute area then picks the outer ring.
                if (polygon.IsClockwise()) {
                    ring = ring.Reverse();
                    arcRings[i] = ring;
                }

                double area = Math.Abs(polygon.Area);
                if (area > largestArea) {
                    largestArea = area;
                    outerMostRingIdx = i;
                }
            }

            // Create region using these rings.
            List<RegionRing> innerRings = new();
            for (int i = 0; i < arcRings.Count; ++i) {
                if (i != outerMostRingIdx) {
                    innerRings.Add(arcRings[i]);
                }
            }

            Region region = new() {
                OuterRing = arcRings[outerMostRingIdx],
                InnerRings = innerRings,
                ControlPointIndices = default
            };

            _regions.Add(region);
            int regionIdx = _regions.Count - 1;
            AssociateRegionWithBestControlPoint(regionIdx, retn);
        }
    }

    /// <summary>
    /// Every control point inside the region, with holes excluded, is added to it. Candidates come
    /// from the control point index over the outer ring's extent and are de-duplicated. A point
    /// found while the region already reports one triggers RegionWithMultipleControlPoints and is
    /// still added.
    /// </summary>
    private void AssociateRegionWithBestControlPoint(int regionFid, OperationResult retn) {
        Region region = _regions[regionFid];
        var regionOuterPoly = GetRegionOuterRingPolygon(regionFid);
        var ctrlPtIndices = ControlPointSpatialIndex.GetElements(
            regionOuterPoly.Extent,
            false);

        HashSet<int> visitedCtrlPtIndices = new();

        for (int i = 0; i < ctrlPtIndices.Count; ++i) {
            int ctrlPtIdx = ctrlPtIndices[i];
            if (visitedCtrlPtIndices.Contains(ctrlPtIdx)) {
                continue;
            }

            Point ctrlPt = RegionControlPoints[ctrlPtIdx];

            if (RegionContainsPoint(regionFid, ctrlPt)) {
                if (region.ControlPointIndex != -1) {
                    retn.AddMessage(MessageCodes.RegionWithMultipleControlPoints.Create(regionFid));
                    // Duplicate control point...
                    // If we want to relax the constraint on only having one control point per region
                    // we could add all these instead.
                }
                region.ControlPointIndices.Add(ctrlPtIdx);
                visitedCtrlPtIndices.Add(ctrlPtIdx);
            }
        }
    }

    /// <summary>
    /// True only when the point is inside the outer ring and outside every hole.
    /// </summary>
    public bool RegionContainsPoint(int rgnIdx, Point pt) {
        var rgn = _regions[rgnIdx];
        var rgnOuterPoly = GetRegionOuterRingPolygon(rgnIdx);

        if (rgnOuterPoly.Contains(pt)) {
            foreach (var innerRing in rgn.InnerRings) {
                var innerPoly = ComputeRingPolygon(innerRing);
                if (innerPoly.Contains(pt)) {
                    return false;
                }
            }

            return true;
        }

        return false;
    }

    /// <summary>
    /// Only exact equality (distance 0) counts; near misses do not. Missing ends (-1) are skipped.
    /// </summary>
    public bool ArcHasInternalPointIdenticalToStartOrEndNode(int arcIndex) {
        var a = Arcs[arcIndex];
        if (a.InternalPointCount == 0) {
            return false;
        }

        if (a.StartNode != -1) {
            var startPt = a.InternalPoints[0];
            var startDist = startPt.DistanceTo(Nodes[a.StartNode].Point);

            if (startDist == 0) {
                return true;
            }
        }

        if (a.EndNode != -1) {
            var endPt = a.InternalPoints[^1];
            var endDist = endPt.DistanceTo(Nodes[a.EndNode].Point);

            if (endDist == 0) {
                return true;
            }
        }

        return false;
    }

    public bool TryGetControlPointContainingRegion(int controlPointIndex, out int regionIndex) {
        // Reads the map built from CompletedRegions, which is rebuilt whenever VersionXY changes.
        return _controlPointContainingRegionCache.TryGetValue(controlPointIndex, out regionIndex);
    }

    /// <summary>
    /// For a point listed by several regions, the highest region index wins, because later writes
    /// overwrite earlier ones.
    /// </summary>
    private Dictionary<int, int> BuildControlPointContainingRegionCache() {
        var cache = new Dictionary<int, int>();
        for (int i = 0; i < CompletedRegions.Count; ++i) {
            var region = CompletedRegions[i];
            for (int j = 0; j < region.ControlPointIndices.Count; ++j) {
                int controlPointIdx = region.ControlPointIndices[j];
                cache[controlPointIdx] = i;
            }
        }
        return cache;
    }

    /// <summary>
    /// Syncs control points with regions after a rebuild.
    /// 
    /// Regions of the old topology which match a completed region, and held a single control point,
    /// get that control point moved into the matching completed region.
    /// The multiple control point messages of the build result are updated accordingly.
    /// </summary>
    public void HealControlPoints(IReadOnlyList<Region> oldTopologyRegions, OperationResult buildResult, out OperationResult newRes) {
        // Works on a copy of buildResult. Each queued command moves a control point to its new
        // region's best label point and updates both regions' lists. Adding to a region that had
        // one point raises the multiple-control-points message; removing from a region that had
        // two clears it. For example, region 4 holding {7} and receiving 9 becomes {7, 9} with the
        // message.
        newRes = buildResult.Clone();

        // Build heal commands...
        var healCommand = IdentifyControlPointsToHeal(oldTopologyRegions);
        while (healCommand.Count != 0) {
            var command = healCommand.Dequeue();
            UpdateControlPointPoint(command.ControlPointIndex, command.ToPoint);

            if (command.ToRegionIndex != -1) {
                var toRegion = CompletedRegions[command.ToRegionIndex];
                if (toRegion.ControlPointIndices.Count == 1) {
                    newRes.AddMessage(MessageCodes.RegionWithMultipleControlPoints.Create(command.ToRegionIndex));
                }
                toRegion.ControlPointIndices.Add(command.ControlPointIndex);
            }

            if (command.FromRegionIndex != -1) {
                var fromRegion = CompletedRegions[command.FromRegionIndex];
                if (fromRegion.ControlPointIndices.Count == 2) {
                    newRes.RemoveMessage(MessageCodes.RegionWithMultipleControlPoints.Create(command.FromRegionIndex));
                }
                fromRegion.ControlPointIndices.Remove(command.ControlPointIndex);
            }
        }

        // No complaints = success?
        if (newRes.Messages.Count == 0) {
            // The result is only ever raised to true here, never lowered.
            newRes.Result = true;
        }
    }

    /// <summary>
    /// Queues moves for control points whose region came through a rebuild unchanged. Old regions
    /// are indexed by their outer ring arcs, at most two per arc, and each completed region looks
    /// among the old regions sharing its arcs for one with equal rings. Arc indices are compared
    /// directly, so the old regions must refer to this topology's arcs. The arc tracker stays
    /// frozen for the scan.
    /// </summary>
    public Queue<HealCommand> IdentifyControlPointsToHeal(IReadOnlyList<Region> oldTopologyRegions) {
        _arcTracker.FreezeOne(_arcs);

        // Fix control points which lost a region...
        Queue<HealCommand> healCommand = new();
        Dictionary<int, RegionReverseLookupData> arcIdxToOldRegionIndices = new(oldTopologyRegions.Count);
        foreach (var oldRegion in oldTopologyRegions) {
            var arcs = oldRegion.OuterRing.Arcs;
            int arcsCount = arcs.Count;
            for (int i = 0; i < arcsCount; ++i) {
                var arc = arcs[i];

                if (!arcIdxToOldRegionIndices.TryGetValue(arc.ArcID, out var rgnLookup)) {
                    arcIdxToOldRegionIndices[arc.ArcID] = new() { RegionA = oldRegion };
                }
                else if (rgnLookup.RegionB == null ){
                    arcIdxToOldRegionIndices[arc.ArcID] = rgnLookup with { RegionB = oldRegion };
                }
                else {
                    // Each arc may bound at most two regions, so a third is treated as invalid
                    // input.
                    throw new InvalidOperationException("Somehow an arc is connected to more than 2 regions.");
                }
            }
        }

        var adjacentRegions = new List<Region>();
        for (int i = 0; i < CompletedRegions.Count; ++i) {
            Region? completedRegion = CompletedRegions[i];

            var completeRegionArcs = completedRegion.OuterRing.Arcs;

            int regionIndicesCount = completeRegionArcs.Count;
            adjacentRegions.Clear();
            for (int arcIdx = 0; arcIdx < regionIndicesCount; ++arcIdx) {
                if (arcIdxToOldRegionIndices.TryGetValue(completeRegionArcs[arcIdx].ArcID, out RegionReverseLookupData regionLookup)) {
                    adjacentRegions.Add(regionLookup.RegionA!);
                    if (regionLookup.RegionB != null) {
                        adjacentRegions.Add(regionLookup.RegionB);
                    }
                }
            }

            if (TryFindMatchingOldRegion(completedRegion, adjacentRegions, out Region? matchedRegion)) {
                // Only old regions with exactly one control point are handled.
                if (matchedRegion!.ControlPointIndices.Count != 1) {
                    // We only handle single control point issues right now...
                    continue;
                }

                var controlPointIndex = matchedRegion.ControlPointIndex;
                // Skips indices beyond the current control point list and points already in the
                // new region.
                if (controlPointIndex >= RegionControlPoints.Count ||
                    completedRegion.ControlPointIndices.Contains(controlPointIndex)) {
                    continue;
                }

                // FromRegionIndex records the point's current region, or -1 when it is in none.
                bool hasKey = TryGetControlPointContainingRegion(controlPointIndex, out int containingRegion);

                healCommand.Enqueue(new() {
                    ControlPointIndex = controlPointIndex,
                    FromPoint = RegionControlPoints[controlPointIndex],
                    ToPoint = GetBestRegionControlPoint(i),
                    ToRegionIndex = i,
                    FromRegionIndex = hasKey ? containingRegion : -1,
                });
            }
        }

        _arcTracker.ThawOne();

        return healCommand;
    }

    /// <summary>
    /// Returns the first old region, in list order, whose inner and outer rings equal the new
    /// region's.
    /// </summary>
    static bool TryFindMatchingOldRegion(Region newRegion, List<Region> oldRegions, out Region? matchingOldRegion) {
        foreach (var oldRegion in oldRegions) {
            if (oldRegion.HasEqualInnerAndOuterRings(newRegion)) {
                matchingOldRegion = oldRegion;
                return true;
            }
        }

        matchingOldRegion = null;
        return false;
    }

    /// <summary>
    /// Selects which control points in a topology...
    /// <br />- Which exist in a region with multiple control points.
    /// <br />- Which do not exist within any region.
    /// for deletion.
    /// </summary>
    /// <returns>Indices of control points for deletion</returns>
    public IList<int> GetDefaultOrDuplicateControlPoints(bool includeFloatingControlPoints = false) {
        // Collects control points from regions that hold more than one, plus floating points when
        // requested. A region is entered through one of its points whose metadata row is default.
        // From then on, all its points after the first are returned, whatever their rows, and each
        // region is handled only once. Duplicates are removed when more than one index is
        // collected.
        IList<int> potentialControlPointsForDeletion = new CompactList<int>();
        IList<int> visitedRegionsIndices = new CompactList<int>();

        // Frozen for the loop so that the containment cache keyed on VersionXY stays the same
        // throughout.
        using var _ = this.FreezeSafely();

        for (int i = 0; i < RegionControlPoints.Count; ++i) {
            var hasRegion = TryGetControlPointContainingRegion(i, out int regionIndex);
            if (hasRegion && CompletedRegions[regionIndex].ControlPointIndices.Count <= 1) {
                continue;
            }

            if (!ControlPointMetadata[i].IsDefault) {
                continue;
            }

            if (!hasRegion) {
                if (includeFloatingControlPoints)
                    potentialControlPointsForDeletion.Add(i);
                continue;
            }

            if (visitedRegionsIndices.Contains(regionIndex)) {
                continue;
            }

            visitedRegionsIndices.Add(regionIndex);

            IList<int> duplicateControlPointsInRegion = GetDuplicateControlPointsInRegion(regionIndex);

            foreach (var otherControlPoints in duplicateControlPointsInRegion) {
                potentialControlPointsForDeletion.Add(otherControlPoints);
            }
        }

        if (potentialControlPointsForDeletion.Count > 1) {
            potentialControlPointsForDeletion = potentialControlPointsForDeletion.Distinct().ToList();
        }

        return potentialControlPointsForDeletion;
    }

    /// <summary>
    /// Keeps the first listed point and returns the rest.
    /// </summary>
    private IList<int> GetDuplicateControlPointsInRegion(int regionIndex) {
        IList<int> retn = new CompactList<int>();
        var completedRegion = CompletedRegions[regionIndex];

        if (completedRegion.ControlPointIndices.Count <= 1) {
            // No duplicates.
            return retn;
        }

        // Only return only up to the first... ("Singleton" model for regions)
        for (int i = 1; i < completedRegion.ControlPointIndices.Count; ++i) {
            retn.Add(completedRegion.ControlPointIndices[i]);
        }

        return retn;
    }

    /// <summary>
    /// Adds a control point, at the best location, to every region which has none.
    /// </summary>
    public void FillRegionsWithNoControlPoints(out IList<int> addedControlPoints) {
        // AddRegionControlPoint may already attach the new point through containment; the Contains
        // check prevents a second entry.
        addedControlPoints = new CompactList<int>();
        List<int> regionsWithNoControlPoints = GetRegionsWithNoControlPoints();

        for (int i = 0; i < regionsWithNoControlPoints.Count; ++i) {
            var regionIndex = regionsWithNoControlPoints[i];
            AddRegionControlPoint(GetBestRegionControlPoint(regionIndex), out int controlPointIndex);
            if (!CompletedRegions[regionIndex].ControlPointIndices.Contains(controlPointIndex)) {
                CompletedRegions[regionIndex].ControlPointIndices.Add(controlPointIndex);
            }
            addedControlPoints.Add(controlPointIndex);
        }
    }

    public List<int> GetRegionsWithNoControlPoints() {
        List<int> regionsToFill = new();
        for (int i = 0; i < CompletedRegions.Count; ++i) {
            Region region = CompletedRegions[i];
            if (region.ControlPointIndices.Count > 0) {
                continue;
            }

            var polygon = GetRegionOuterRingPolygon(i);
            // Outer rings with zero area or only two points are skipped with a warning and get no
            // point.
            if (polygon.Area == 0 || polygon.Points.Count == 2) {
                _logger.LogWarning("Tried to fill empty regions with control points, but found 0 area region.");
                continue;
            }

            regionsToFill.Add(i);
        }

        return regionsToFill;
    }

    #region Refactorable

    private Point NodePoint(NodeArcConnection conn) {
        return Nodes[NodeIndex(conn)].Point;
    }

    /// <summary>
    /// The node at the connected end: the start node for a start connection, the end node
    /// otherwise.
    /// </summary>
    private int NodeIndex(NodeArcConnection conn) {
        Arc arc = Arcs[conn.ArcID];

        if (conn.IsStart) {
            return arc.StartNode;
        }
        else {
            return arc.EndNode;
        }
    }

    /// <summary>
    /// Get all polylines which the completed topology should contain.
    /// 
    /// Not verified to be physically possible.
    /// </summary>
    public IReadOnlyList<Polyline> GetAllArcPolylines() {
        // Fills every missing entry of the arc polyline cache; a version change replaces the whole
        // array first.
        _arcPolylineCache ??= new Polyline[Arcs.Count];
        long cacheVersion = GetArcCacheVersion();
        if (_lastCachedPolylineVersion != cacheVersion) {
            _arcPolylineCache = new Polyline[Arcs.Count];
        }


        for (int i = 0, ii = Arcs.Count; i < ii; ++i) {
            Polyline[] cache = _arcPolylineCache!;
            ref Polyline? polyline = ref cache[i];

            if (polyline != null) {
                continue;
            }

            polyline = BuildArcPolyline_MileraMode(i);
        }

        return _arcPolylineCache;
    }

    // Polyline cache
    private Polyline[]? _arcPolylineCache = null;

    /// <summary>
    /// Build a polyline from this arc and its two connecting nodes.
    /// </summary>
    /// <returns></returns>
    public Polyline GetArcPolyline(int arcIdx) {
        // Polylines are cached per arc and dropped together when GetArcCacheVersion changes, that
        // is, when any node or arc changes. The array is sized to the arc count at the time it is
        // created.
        _arcPolylineCache ??= new Polyline[Arcs.Count];
        long cacheVersion = GetArcCacheVersion();
        if (_lastCachedPolylineVersion != cacheVersion) {
            _arcPolylineCache = new Polyline[Arcs.Count];
        }

        Polyline? polyline = _arcPolylineCache[arcIdx];

        if (polyline != null) {
            return polyline;
        }

        this._lastCachedPolylineVersion = cacheVersion;
        _arcPolylineCache[arcIdx] = polyline = BuildArcPolyline_MileraMode(arcIdx);

        return polyline;
    }

    /// <summary>
    /// Returns null when either endpoint is missing or out of range. Otherwise the points run start
    /// node, internal points, then end node.
    /// </summary>
    private Polyline? BuildArcPolyline(int arcIdx) {
        // Get arc
        Arc arc = _arcs[arcIdx];

        // Get start node
        if (arc.StartNode < 0 ||
            arc.StartNode >= _nodes.Count) {
            return null;
        }

        if (arc.EndNode < 0 ||
            arc.EndNode >= _nodes.Count) {
            return null;
        }

        Point startNodePt = _nodes[arc.StartNode].Point;
        Point endNodePt = _nodes[arc.EndNode].Point;

        if (arc.InternalPoints.IsNullOrEmpty()) {
            return Polyline.CreateWithBuffer(new List<Point> { startNodePt, endNodePt }, null, null);
        }

        List<Point> points = new(arc.InternalPointCount + 2);

        points.Add(startNodePt);
        points.AddRange(arc.InternalPoints);
        points.Add(endNodePt);

        return Polyline.CreateWithBuffer(points);
    }

    /// <summary>
    /// Tolerates a missing end: with EndNode -1 the end point is left out. A self-loop or dangling
    /// arc without internal points becomes a single-point polyline, which TryFixInvalidStates
    /// treats as degenerate. A start index outside the node list throws.
    /// </summary>
    private Polyline? BuildArcPolyline_MileraMode(int arcIdx) {
        // Get arc
        Arc arc = _arcs[arcIdx];

        // Get start node
        if (arc.StartNode < 0 ||
            arc.StartNode >= _nodes.Count) {
            if (arc.StartNode > 0) {
                return new(new CompactList<Point>(_nodes[arc.StartNode].Point));
            }
            throw new Exception($"Arc has invalid node index {arc.StartNode}, when there are {_nodes.Count} nodes.");
        }

        Point startNodePt = _nodes[arc.StartNode].Point;
        Point endNodePt = arc.EndNode == -1
            ? Point.NullPoint
            : _nodes[arc.EndNode].Point;

        if (arc.InternalPoints.IsNullOrEmpty()) {
            if (arc.StartNode == arc.EndNode || arc.EndNode == -1) {
                return new([startNodePt]);
            }

            return new([startNodePt, endNodePt]);
        }

        List<Point> points = new(arc.InternalPointCount + 2);

        points.Add(startNodePt);
        points.AddRange(arc.InternalPoints);
        if (arc.EndNode != -1) {
            points.Add(endNodePt);
        }

        return Polyline.CreateWithBuffer(points);
    }

    #endregion Refactorable


    #region Topology Queries
    /// <summary>
    /// Scans the arcs directly instead of node connection lists, so the answer holds even when
    /// those lists are stale.
    /// </summary>
    public bool IsAnyArcConnectedToNode(int nodeId) {
        for (int i = 0; i < _arcs.Count; ++i) {
            Arc arc = _arcs[i];
            if (arc.StartNode == nodeId) {
                return true;
            }
            if (arc.EndNode == nodeId) {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Gets a segment representing the straight line between the arc's source and target nodes.
    /// <br />Does not account for internal vertices.
    /// </summary>
    public Segment GetSimplifiedArcSegment(int arcIdx) {
        // Both endpoints must be valid; internal points are ignored.
        Arc arc = _arcs[arcIdx];

        Point startPt = _nodes[arc.StartNode].Point;
        Point endPt = _nodes[arc.EndNode].Point;

        return new Segment(startPt, endPt);
    }

    /// <summary>
    /// Gets the midpoint along the arc, or a null point when the arc is not connected on both ends.
    /// </summary>
    public Point GetArcMidpoint(int arcIdx) {
        // Without internal points this is the straight midpoint of the two nodes; with them, it is
        // the midpoint along the cached polyline.
        Arc arc = _arcs[arcIdx];

        if (arc.StartNode == -1 || arc.EndNode == -1) {
            return Point.NullPoint;
        }

        Point startPt = _nodes[arc.StartNode].Point;
        Point endPt = _nodes[arc.EndNode].Point;

        if (arc.InternalPointCount == 0) {
            return startPt.Midpoint(endPt);
        }

        Polyline pline = GetArcPolyline(arcIdx);
        return pline.MidPointOnPolyline().Point;
    }

    /// <summary>
    /// Given an index of an arc, and the index of a segment along it, get that segment.
    /// 0 => The segment leaving the start node
    /// arc.InternalPointCount => The segment reaching the end node
    /// </summary>
    public Segment GetSegmentOnArc(int arcIdx, int segIdx) {
        // Build defaults.
        Arc arc = _arcs[arcIdx];
        // Segments are numbered from 0 at the start node to InternalPointCount at the end node.
        // For example, internal points p0 and p1 give 0: start → p0, 1: p0 → p1, and 2: p1 → end.
        if (arc.InternalPointCount == 0) {
            return GetSegmentOnArcNoInternalPoints(arc, segIdx);
        }

        return GetSegmentOnArcWithInternalPoints(arc, segIdx);
    }

    /// <summary>
    /// A straight arc has only segment 0.
    /// </summary>
    public Segment GetSegmentOnArcNoInternalPoints(Arc a, int segIdx = 0) {
        if (segIdx > 0) {
            throw new ArgumentOutOfRangeException();
        }

        Point startPt = _nodes[a.StartNode].Point;
        Point endPt = _nodes[a.EndNode].Point;

        return new Segment(startPt, endPt);
    }

    public int GetArcSegmentCount(int arcIndex) {
        Arc arc = Arcs[arcIndex];
        // An arc always has one more segment than internal points.
        var count = arc.InternalPointCount + 1;
        return count;
    }
    public int GetArcSegmentCount(Arc a) {
        var count = a.InternalPointCount + 1;
        return count;
    }

    /// <summary>
    /// Middle indices join the two internal points on either side of the segment. The last index
    /// joins the final internal point to the end node.
    /// </summary>
    public Segment GetSegmentOnArcWithInternalPoints(Arc a, int segIdx) {
        if (segIdx == 0) {
            return new Segment(_nodes[a.StartNode].Point, a.InternalPoints[segIdx]);
        }

        if (segIdx < a.InternalPointCount) {
            return new Segment(a.InternalPoints[segIdx - 1], a.InternalPoints[segIdx]);
        }

        if (segIdx == a.InternalPointCount) {
            PointCollection pc = a.InternalPoints;
            return new Segment(pc[^1], _nodes[a.EndNode].Point);
        }

        throw new ArgumentOutOfRangeException();
    }

    /// <summary>
    /// Per-region arrays sized to the region count. A NullPoint entry in the label point array
    /// marks a point not yet computed.
    /// </summary>
    private Point[]? _regionBestControlPointCache = null;
    private Polygon[]? _regionPolygonsCache = null;
    private ComplexPolygon[]? _regionComplexPolygonsCache = null;

    /// <summary>
    /// Allocates any missing array. The label point array is filled with NullPoint only when it is
    /// first created.
    /// </summary>
    private void TryInitPolygonCache() {
        if (_regionPolygonsCache == null) {
            _regionPolygonsCache = new Polygon[CompletedRegions.Count];
        }

        if (_regionComplexPolygonsCache == null) {
            _regionComplexPolygonsCache = new ComplexPolygon[CompletedRegions.Count];
        }

        bool firstInit = _regionBestControlPointCache == null;
        _regionBestControlPointCache ??= new Point[CompletedRegions.Count];

        if (firstInit) {
            _regionBestControlPointCache.Fill(Point.NullPoint);
        }
    }

    /// <summary>
    /// Rebuild the cache when the region count doesn't match, or when a full clear is being forced.
    /// </summary>
    private void RebuildPolygonCache(long vxy) {
        // With the same region count, entries are cleared and the arrays are reused; with a
        // different count, the arrays are replaced at the new size.
        if (_regionPolygonsCache.Length == CompletedRegions.Count) {
            Array.Fill(_regionPolygonsCache, null);
            Array.Fill(_regionComplexPolygonsCache, null);
            Array.Fill(_regionBestControlPointCache, Point.NullPoint);
            return;
        }

        _regionPolygonsCache = new Polygon[CompletedRegions.Count];
        _regionComplexPolygonsCache = new ComplexPolygon[CompletedRegions.Count];
        _regionBestControlPointCache = new Point[CompletedRegions.Count];
        _regionBestControlPointCache.Fill(Point.NullPoint);
        _lastCachedPolygonVersion = vxy;
    }

    /// <summary>
    /// Built on first request and cached until the global version changes.
    /// </summary>
    public Polygon GetRegionOuterRingPolygon(int rgn) {
        TryInitPolygonCache();
        long vxy = GetRegionCacheVersion();
        if (_lastCachedPolygonVersion != vxy) {
            RebuildPolygonCache(vxy);
        }

        Polygon? poly = _regionPolygonsCache[rgn];
        if (poly != null) {
            return poly;
        }

        Region region = CompletedRegions[rgn];

        // Construct polygon from outer ring...
        RegionRing ring = region.OuterRing;
        poly = ComputeRingPolygon(ring);

        _regionPolygonsCache[rgn] = poly;
        _lastCachedPolygonVersion = vxy;

        return poly;
    }
                
    /// <summary>
    /// Outer ring polygon with each hole added as a child, cached the same way as the outer
    /// polygon.
    /// </summary>
    public ComplexPolygon GetRegionComplexPolygon(int rgn) {
        TryInitPolygonCache();
        long vxy = GetRegionCacheVersion();
        if (_lastCachedPolygonVersion != vxy) {
            RebuildPolygonCache(vxy);
        }

        ComplexPolygon? poly = _regionComplexPolygonsCache[rgn];
        if (poly != null) {
            return poly;
        }

        Region region = CompletedRegions[rgn];

        // Construct polygon from outer ring...
        RegionRing ring = region.OuterRing;
        Polygon outerPoly = ComputeRingPolygon(ring);

        PolygonContainer retn = new(outerPoly);

        for (int i = 0; i < region.InnerRingCount; ++i) {
            ring = region.InnerRings[i];
            Polygon innerPoly = ComputeRingPolygon(ring);

            retn.AddChild(innerPoly);
        }

        ComplexPolygon complexPolygon = new(retn);

        _regionComplexPolygonsCache[rgn] = complexPolygon;
        _lastCachedPolygonVersion = vxy;

        return complexPolygon;
    }

    /// <summary>
    /// Computes a label point inside the region, honouring holes when there are any, and caches it
    /// per region. 0.01 is passed as both the minimum width and the precision, with 20 as the last
    /// argument.
    /// </summary>
    public Point GetBestRegionControlPoint(int rgnIdx) {
        TryInitPolygonCache();
        long vxy = GetRegionCacheVersion();
        if (_lastCachedPolygonVersion != vxy) {
            RebuildPolygonCache(vxy);
        }

        Point retn = _regionBestControlPointCache![rgnIdx];
        if (!retn.IsNull()) {
            return retn;
        }

        const double minimumWidth = 0.01;
        const double precision = 0.01;

        var region = CompletedRegions[rgnIdx];
        if (region.InnerRings.Count == 0) {
            var poly = GetRegionOuterRingPolygon(rgnIdx);
            retn = poly.BestLabelPoint(minimumWidth, precision, double.MaxValue, 20);
            _regionBestControlPointCache[rgnIdx] = retn;
            return retn;
        }

        var complexPoly = GetRegionComplexPolygon(rgnIdx);
        retn = complexPoly.BestLabelPoint(minimumWidth, precision, double.MaxValue, 20);

        _regionBestControlPointCache[rgnIdx] = retn;
        return retn;
    }

    /// <summary>
    /// Computes the polygon for a ring by traversing its arcs.
    /// </summary>
    private Polygon ComputeRingPolygon(RegionRing ring) {
        // Each arc adds its internal points and the node it reaches in its travel direction, so
        // every node appears once and the first arc's start comes last. For example, forward arcs
        // n0 → n1, n1 → n2 and n2 → n0 give [n1, n2, n0].
        Polygon poly = new();
        for (int i = 0; i < ring.Arcs.Count; ++i) {
            ArcWithDirection wad = ring.Arcs[i];
            var arc = Arcs[wad.ArcID];

            if (wad.IsForward) {
                if (!arc.InternalPoints.IsNullOrEmpty()) {
                    poly.AddRange(arc.InternalPoints);
                }
                poly.Add(Nodes[arc.EndNode].Point);
            }
            else {
                if (!arc.InternalPoints.IsNullOrEmpty()) {
                    poly.AddRangeReverse(arc.InternalPoints);
                }
                poly.Add(Nodes[arc.StartNode].Point);
            }
        }

        return poly;
    }

    public List<int> GetNodesAroundRegion(int rgnId) {
        // For each outer arc, returns the node it departs from along the ring.
        return CompletedRegions[rgnId].OuterRing.Arcs
                 .Select(c => c.IsForward
                     ? Arcs[c.ArcID].StartNode
                     : Arcs[c.ArcID].EndNode)
                 .ToList();
    }

    /// <summary>
    /// Checks regions in order and returns the first whose outer ring holds the point and none of
    /// whose holes do; returns -1 when none matches.
    /// </summary>
    public int TryFindRegionContainingPoint(Point pt) {
        for (int i = 0; i < _regions.Count; ++i) {
            var complexPolygon = GetRegionComplexPolygon(i);

            if (!complexPolygon.OuterRing.Polygon.Contains(pt)) {
                continue;
            }

            // Quick loop through inner rings to make sure that we aren't inside one of those polygons.
            bool hasInnerPolygonContainingPoint = false;
            foreach (var child in complexPolygon.OuterRing.Children) {
                if (child.Polygon.Contains(pt)) {
                    hasInnerPolygonContainingPoint = true;
                    break;
                }
            }

            if (!hasInnerPolygonContainingPoint) {
                return i;
            }
        }

        return -1;
    }

    /// <summary>
    /// Copies one region's ring arcs, their nodes and its control point, with metadata, into a new
    /// topology, then completes it. The maps keep shared nodes and arcs from being copied twice.
    /// Inside this method, the local AddNode, AddArc and AddControlPoint take old indices and hide
    /// the instance methods of the same names, while retn.AddNode and the like call the new
    /// topology's own methods.
    /// </summary>
    public Topology GetRegionSubset(int rIdx) {
        Topology modifyingTopology = this;

        var rgn = CompletedRegions[rIdx];
        // What should we store in the new Topology?
        // - Need to store one "outer" ring
        // - May need to store inner rings

        var arcMap = new Dictionary<int, int>();
        var nodeMap = new Dictionary<int, int>();
        var ctrlMap = new Dictionary<int, int>();
        var retn = new Topology() {
            ArcMetadata = this.ArcMetadata.CloneStructure(true),
            NodeMetadata = this.NodeMetadata.CloneStructure(true),
            ControlPointMetadata = this.ControlPointMetadata.CloneStructure(true),
        };

        foreach (var arcRef in rgn.OuterRing.Arcs) {
            AddArc(arcRef.ArcID);
        }

        foreach (var innerRing in rgn.InnerRings) {
            foreach (var arcRef in innerRing.Arcs) {
                AddArc(arcRef.ArcID);
            }
        }

        // Only the region's reported control point is copied.
        if (rgn.ControlPointIndex >= 0) {
            AddControlPoint(rgn.ControlPointIndex);
        }

        // Now, complete the new basis topology.
        retn.Complete();

        return retn;

        int AddNode(int oldIdx) {
            // Check through the map.
            if (nodeMap.TryGetValue(oldIdx, out int nodeFid)) {
                return nodeFid;
            }

            Point nPt = modifyingTopology.Nodes[oldIdx].Point;

            // The new node's index is the last list position, since AddNode appends.
            TableRow tr = retn.AddNode(nPt);
            int newNodeIndex = retn.Nodes.Count - 1;
            nodeMap[oldIdx] = newNodeIndex;
            this.NodeMetadata[oldIdx].CopyTo(tr, true);

            return newNodeIndex;
        }

        int AddArc(int oldIdx) {
            // Check if already added
            if (arcMap.TryGetValue(oldIdx, out int arcFid)) {
                return arcFid;
            }

            Arc candidate = Arcs[oldIdx];

            int cre = candidate.StartNode;
            int cae = candidate.EndNode;

            if (!nodeMap.TryGetValue(cre, out int newCreFid)) {
                newCreFid = AddNode(cre);
            }
            if (!nodeMap.TryGetValue(cae, out int newCaeFid)) {
                newCaeFid = AddNode(cae);
            }

            var tr = retn.AddArc(newCreFid, newCaeFid, candidate.InternalPoints.IsNullOrEmpty() ? null : candidate.InternalPoints.ToList());
            int newArcIndex = retn.Arcs.Count - 1;
            arcMap[oldIdx] = newArcIndex;

            ArcMetadata[oldIdx].CopyTo(tr, true);
            return newArcIndex;
        }

        int AddControlPoint(int oldIdx) {
            if (ctrlMap.TryGetValue(oldIdx, out int cpIdx)) {
                return cpIdx;
            }

            Point newControlPoint = RegionControlPoints[oldIdx];

            var tr = retn.AddRegionControlPoint(newControlPoint);
            int newCtrlPtIndex = retn.RegionControlPoints.Count - 1;
            ctrlMap[oldIdx] = newCtrlPtIndex;

            ControlPointMetadata[oldIdx].CopyTo(tr, true);

            return newCtrlPtIndex;
        }
    }



    public bool NodesFormArc(int movingNode, int checkNode, out int sharedArcIndex) {
        // Looks through movingNode's connection list, which must be current, and returns the first
        // arc with either end on checkNode.
        foreach (NodeArcConnection nac in Nodes[movingNode].Arcs) {
            Arc candidateArc = Arcs[nac.ArcID];

            if (candidateArc.EndNode == checkNode || candidateArc.StartNode == checkNode) {
                sharedArcIndex = nac.ArcID;
                return true;
            }
        }

        sharedArcIndex = -1;
        return false;
    }

    #endregion Topology Queries

    #region Hit Testing

    /// <summary>
    /// Covers nodes, control points and internal points. With none of these the minimums stay above
    /// the maximums, and NullExtent is returned.
    /// </summary>
    private Extent ComputeExtent() {
        double minX = Double.MaxValue;
        double maxX = Double.MinValue;
        double minY = Double.MaxValue;
        double maxY = Double.MinValue;


        for (int i = 0; i < Nodes.Count; ++i) {
            Point pt = Nodes[i].Point;
            minX = Math.Min(minX, pt.X);
            maxX = Math.Max(maxX, pt.X);
            minY = Math.Min(minY, pt.Y);
            maxY = Math.Max(maxY, pt.Y);
        }

        for (int i = 0; i < RegionControlPoints.Count; ++i) {
            Point pt = RegionControlPoints[i];
            minX = Math.Min(minX, pt.X);
            maxX = Math.Max(maxX, pt.X);
            minY = Math.Min(minY, pt.Y);
            maxY = Math.Max(maxY, pt.Y);
        }

        for (int i = 0; i < Arcs.Count; ++i) {
            var arc = Arcs[i];

            if (arc.InternalPoints.IsNullOrEmpty()) {
                continue;
            }

            for (int j = 0; j < arc.InternalPoints.Count; ++j) {
                Point pt = arc.InternalPoints[j];
                minX = Math.Min(minX, pt.X);
                maxX = Math.Max(maxX, pt.X);
                minY = Math.Min(minY, pt.Y);
                maxY = Math.Max(maxY, pt.Y);
            }
        }

        if (minX > maxX || minY > maxY) {
            return Extent.NullExtent;
        }

        return new Extent(minX, maxX, minY, maxY);
    }

    private SpatialIndex<int> ComputeNodeSpatialIndex() {
        // Returns a default index when there are no nodes or no extent; the other builders below
        // follow the same rule.
        if (Nodes.Count == 0 || Extent.IsNull()) {
            return SpatialIndex<int>.DefaultSpatialIndex();
        }

        SpatialIndex<int> retn = new SpatialIndex<int>(Extent, Nodes.Count);

        for (int i = 0; i < Nodes.Count; ++i) {
            retn.Add(Nodes[i].Point, i);
        }

        return retn;
    }

    private SpatialIndex<Point> ComputeNodePointsSpatialIndex() {
        if (Nodes.Count == 0 || Extent.IsNull()) {
            return SpatialIndex<Point>.DefaultSpatialIndex();
        }

        SpatialIndex<Point> retn = new SpatialIndex<Point>(Extent, Nodes.Count);

        for (int i = 0; i < Nodes.Count; ++i) {
            var pt = Nodes[i].Point;
            retn.Add(pt, pt);
        }

        return retn;
    }

    private SpatialIndex<int> ComputeControlPointSpatialIndex() {
        if (RegionControlPoints.Count == 0 || Extent.IsNull()) {
            return SpatialIndex<int>.DefaultSpatialIndex();
        }

        SpatialIndex<int> retn = new SpatialIndex<int>(Extent, RegionControlPoints.Count);

        for (int i = 0; i < RegionControlPoints.Count; ++i) {
            retn.Add(RegionControlPoints[i], i);
        }

        return retn;
    }

    /// <summary>
    /// Regions go in by outer polygon, so lookups return candidates that still need an exact
    /// containment test.
    /// </summary>
    private SpatialIndex<int> ComputeRegionSpatialIndex() {
        if (CompletedRegions.Count == 0 || Extent.IsNull()) {
            return SpatialIndex<int>.DefaultSpatialIndex();
        }

        SpatialIndex<int> retn = new SpatialIndex<int>(Extent, CompletedRegions.Count);

        for (int i = 0; i < CompletedRegions.Count; ++i) {
            retn.Add(GetRegionOuterRingPolygon(i), i);
        }

        return retn;
    }

    /// <summary>
    /// Rasterizes every arc segment into the index bins with the state (index, arc, segment
    /// number), numbering segments as GetSegmentOnArc does, so hit tests can fetch a segment from a
    /// stored number. The extent is held to at least 0.01 in each direction and scaled by 1.01
    /// around its centre, so data on its edge falls inside.
    /// </summary>
    private SpatialIndex<FeatureSegmentSubset> ComputeArcSpatialIndex() {
        if (Arcs.Count == 0 || Extent.IsNull()) {
            return SpatialIndex<FeatureSegmentSubset>.DefaultSpatialIndex();
        }

        Extent indexedExtent = Extent;
        indexedExtent = indexedExtent
            .EnforceMinDimensions(0.01, 0.01)
            .RatioAroundCenter(1.01);

        if (indexedExtent.IsNull()) {
            return SpatialIndex<FeatureSegmentSubset>.DefaultSpatialIndex();
        }

        // Counts segments, not arcs: each arc contributes its internal points plus one. For
        // example, arcs with 0 and 3 internal points give 1 + 4 = 5.
        int totalNumberOfArcs = 0;
        for (int i = 0; i < Arcs.Count; ++i) {
            totalNumberOfArcs += 1 + (Arcs[i].InternalPoints?.Count ?? 0);
        }

        SpatialIndex<FeatureSegmentSubset> retn = new SpatialIndex<FeatureSegmentSubset>(indexedExtent, SpatialIndex.ReasonableBinCount(totalNumberOfArcs));

        for (int i = 0; i < Arcs.Count; ++i) {
            Arc a = Arcs[i];

            // Arcs missing an end have no segments to index.
            if (a.StartNode == -1 || a.EndNode == -1) {
                continue;
            }

            if (a.InternalPoints.IsNullOrEmpty()) {

                Segment seg = new Segment(Nodes[a.StartNode].Point, Nodes[a.EndNode].Point);
                (SpatialIndex<FeatureSegmentSubset>, int, int) info = (retn, i, 0);
                seg.Rasterize(
                    raster: retn.Raster,
                    state: info,
                    op: SpatialIndex.RasterizeFSSOperator);
            }
            else {
                Segment seg = new Segment(Nodes[a.StartNode].Point, a.InternalPoints[0]);

                (SpatialIndex<FeatureSegmentSubset>, int, int) info = (retn, i, 0);
                seg.Rasterize(
                    raster: retn.Raster,
                    state: info,
                    op: SpatialIndex.RasterizeFSSOperator);

                for (int j = 1; j < a.InternalPointCount; ++j) {
                    Point pt1 = a.InternalPoints[j - 1];
                    Point pt2 = a.InternalPoints[j];

                    seg = new Segment(pt1, pt2);
                    info = (retn, i, j);
                    seg.Rasterize(
                        raster: retn.Raster,
                        state: info,
                        op: SpatialIndex.RasterizeFSSOperator);
                }

                PointCollection pc = a.InternalPoints;
                seg = new Segment(pc[^1], Nodes[a.EndNode].Point);

                info = (retn, i, a.InternalPointCount);
                seg.Rasterize(
                    raster: retn.Raster,
                    state: info,
                    op: SpatialIndex.RasterizeFSSOperator);
            }
        }

        return retn;
    }
    #endregion Hit Testing

    /// <summary>
    /// Order-dependent hash of arc geometry, endpoints and metadata rows, node points, and control
    /// points with their rows. Regions and node metadata are not part of it.
    /// </summary>
    public int GetDataHash() {
        int A = 0;
        for (int i = 0; i < Arcs.Count; ++i)
        {
            Arc arc = Arcs[i];

            if (!arc.InternalPoints.IsNullOrEmpty()) {
                A = HashCode.Combine(A, arc.InternalPoints.GetDataHash());
            }

            A = HashCode.Combine(A, arc.StartNode);
            A = HashCode.Combine(A, arc.EndNode);

            var tr = ArcMetadata.Rows[i];
            for (int j = 0; j < tr.ItemArray.Length; ++j) {
                A = HashCode.Combine(A, tr.ItemArray[j]?.GetHashCode());
            }
        }

        int B = 0;
        for (int i = 0; i < Nodes.Count; ++i)
        {
            Node node = Nodes[i];
            B = HashCode.Combine(B, node.Point);
        }

        int C = 0;

        for (int i = 0; i < RegionControlPoints.Count; ++i)
        {
            C = HashCode.Combine(C, RegionControlPoints[i]);

            var tr = ControlPointMetadata.Rows[i];
            for (int j = 0; j < tr.ItemArray.Length; ++j) {
                C = HashCode.Combine(C, tr.ItemArray[j]?.GetHashCode());
            }
        }

        return HashCode.Combine(A, B, C);
    }

    /// <summary>
    /// Chains start point, internal points and end point in order, so reversing an arc changes its
    /// hash.
    /// </summary>
    public int GetArcSpatialHash(int arcIdx) {
        Arc arc = Arcs[arcIdx];
        Node n0 = Nodes[arc.StartNode];
        Node n1 = Nodes[arc.EndNode];
        if (arc.InternalPointCount > 0) {
            int hash = n0.Point.GetHashCode();
            for (int i = 0; i < arc.InternalPointCount; ++i) {
                hash = HashCode.Combine(hash, arc.InternalPoints[i].GetHashCode());
            }
            hash = HashCode.Combine(hash, n1.Point.GetHashCode());

            return hash;
        }
        return HashCode.Combine(n0.Point.GetHashCode(), n1.Point.GetHashCode());
    }

    /// <summary>
    /// XOR makes the ring hash independent of arc order; an arc listed twice cancels itself out.
    /// </summary>
    private int HashRingSpatial(RegionRing ring) {
        int hash = 0;
        for (int i = 0; i < ring.Arcs.Count; ++i) {
            hash ^= GetArcSpatialHash(ring.Arcs[i].ArcID);
        }
        return hash;
    }
    private int HashRingFull(RegionRing ring) {
        int hash = 0;
        for (int i = 0; i < ring.Arcs.Count; ++i) {
            var arcIdx = ring.Arcs[i].ArcID;
            hash ^= GetArcFullHash(arcIdx);
        }
        return hash;
    }

    /// <summary>
    /// Outer and inner rings are combined by XOR, so which ring is the outer one does not change
    /// the hash.
    /// </summary>
    public int GetRegionSpatialHash(int regionId) {
        Region rgn = CompletedRegions[regionId];

        int hash = HashRingSpatial(rgn.OuterRing);
        for (int i = 0; i < rgn.InnerRingCount; ++i) {
            var ring = rgn.InnerRings[i];

            hash ^= HashRingSpatial(ring);
        }

        return hash;
    }
    private int GetArcFullHash(int arcId) {
        int spatialHash = GetArcSpatialHash(arcId);
        int metadataHash = GetArcMetadataHash(arcId);

        return HashCode.Combine(spatialHash, metadataHash);
    }

    private int GetArcMetadataHash(int arcId) {
        var row = ArcMetadata.Rows[arcId];
        return HashRow(row.ItemArray);
    }

    /// <summary>
    /// Null items hash as 0, and item order matters.
    /// </summary>
    private static int HashRow(object[] data) {
        int hash = 0;
        for (int i = 0; i < data.Length; ++i) {
            hash = HashCode.Combine(hash, data[i]?.GetHashCode() ?? 0);
        }
        return hash;
    }

    /// <summary>
    /// Combines the control point row (when the region has one), the outer ring including arc
    /// metadata, and an order-free XOR of the holes.
    /// </summary>
    public int GetRegionFullHash(int regionId) {
        int hash = 0;
        var rgn = CompletedRegions[regionId];
        var ctrlPtIdx = rgn.ControlPointIndex;

        if (ctrlPtIdx >= 0) {
            hash = HashRow(ControlPointMetadata.Rows[ctrlPtIdx].ItemArray);
        }

        hash = HashCode.Combine(hash, HashRingFull(rgn.OuterRing));

        int innerHash = 0;
        for (int i = 0; i < rgn.InnerRingCount; ++i) {
            var ring = rgn.InnerRings[i];

            innerHash ^= HashRingFull(ring);
        }

        hash = HashCode.Combine(hash, innerHash);

        return hash;
    }

    #region Hit Testing
    /// <summary>
    /// Uses distance ordering for the arc step.
    /// </summary>
    public bool HitTest(
        Point queryPt,
        double nodeWorldSpaceHitDistance,
        double arcSegmentWorldSpaceHitDistance,
        double arcInternalPointWorldSpaceHitDistance,
        out TopologyElementType element,
        out int elementIndex,
        out int subElementIndex) {
        return HitTest(
            queryPt,
            mode: HitTestSortOrder.Distance,
            nodeWorldSpaceHitDistance,
            arcSegmentWorldSpaceHitDistance,
            arcInternalPointWorldSpaceHitDistance,
            this,
            out element,
            out elementIndex,
            out subElementIndex
        );
    }

    /// <summary>
    /// Tries a node first, then an arc segment, then a region; the first hit ends the search.
    /// </summary>
    public static bool HitTest(
        Point queryPt,
        HitTestSortOrder mode,
        double nodeWorldSpaceHitDistance,
        double arcSegmentWorldSpaceHitDistance,
        double arcInternalPointWorldSpaceHitDistance,
        Topology topology,
        out TopologyElementType element,
        out int elementIndex,
        out int subElementIndex) {
        // First attempt to hit test a node
        if (topology.HitTestNode(
            queryPt,
            hitTestRadius: nodeWorldSpaceHitDistance,
            out elementIndex
        )) {
            element = TopologyElementType.Node;
            subElementIndex = -1;
            return true;
        }

        // Next, attempt to hit test an ARC
        if (topology.HitTestArc(
            queryPt,
            mode: mode,
            segmentHitTestRadius: arcSegmentWorldSpaceHitDistance,
            internalPointHitTestRadius: arcInternalPointWorldSpaceHitDistance,
            out element,
            out elementIndex,
            out subElementIndex)) {
            return true;
        }

        // Finally, attempt to hit test a region.
        subElementIndex = -1;
        return topology.HitTestRegion(queryPt, out element, out elementIndex);
    }

    /// <summary>
    /// Determines node located within a hit test
    /// </summary>
    public bool HitTestNode(
        Point queryPt,
        double hitTestRadius,
        out int elementIndex) {
        // Returns the first node whose point lies in the extent built around queryPt from twice
        // the radius. The test is containment in that extent, and the first match wins rather than
        // the nearest node.
        elementIndex = -1;
        if (Nodes.Count == 0) {
            return false;
        }

        var nidx = NodeSpatialIndex;
        Extent queryExt = Extent.CenteredOn(queryPt, hitTestRadius * 2);
        var nodes = nidx.GetElements(queryExt, true);
        // Shouldn't be more than 1 or 2...
        for (int i = 0; i < nodes.Count; ++i) {
            int nIdx = nodes[i];
            var pt = Nodes[nIdx].Point;

            if (queryExt.Contains(pt)) {
                elementIndex = nIdx;
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Determines any arc segment, or internal point which is hit.
    /// 
    /// Segment index 0 => the segment leaving the start node.
    /// internalPoints.Length => the segment reaching the end node.
    /// </summary>
    public bool HitTestArc(
        Point queryPt,
        HitTestSortOrder mode,
        double segmentHitTestRadius,
        double internalPointHitTestRadius,
        out TopologyElementType element,
        out int elementIndex,
        out int subElementIndex) {
        // element is always ArcSegment here; the internal point radius only widens the index
        // query.
        element = TopologyElementType.ArcSegment;

        elementIndex = -1;
        subElementIndex = -1;

        if (Arcs.Count == 0) {
            return false;
        }

        // Squared distances avoid square roots; a radius of 2, for example, is compared against 4.
        double segHitDistSquared = segmentHitTestRadius * segmentHitTestRadius;


        // Build a query over the spatial index to rapidly determine
        var queryExtSeg = Extent.CenteredOn(queryPt, segmentHitTestRadius * 2);
        var queryExtPt = Extent.CenteredOn(queryPt, internalPointHitTestRadius * 2);
        var queryExt = queryExtSeg.Union(queryExtPt);
        var arcs = ArcSpatialIndex.GetElements(queryExt, true);

        int minElementFid = -1;
        int minSubElementFid = -1;
        double minElementDistanceMetric = Double.MaxValue;

        for (int i = 0; i < arcs.Count; ++i) {
            var fss = arcs[i];
            int fid = fss.Fid;
            var arc = Arcs[fid];

            for (int j = 0; j < fss.Ranges.Count; ++j) {
                Range1D range = fss.Ranges[j];

                for (int k = range.Start; k <= range.End; ++k) {
                    Segment seg = GetSegmentOnArc(fid, k);
                    double dist = seg.DistanceToPointSquared(queryPt);

                    if (dist > segHitDistSquared) {
                        continue;
                    }

                    // In Distance mode the closest segment wins, and strict less-than keeps the
                    // first of equally distant segments.
                    if (dist >= minElementDistanceMetric) {
                        continue;
                    }

                    // Index mode returns the first segment within range without looking further.
                    if (mode == HitTestSortOrder.Index) {
                        elementIndex = fid;
                        subElementIndex = k;
                        return true;
                    }

                    minElementFid = fid;
                    minSubElementFid = k;
                    minElementDistanceMetric = dist;
                }
            }
        }

        if (minElementFid == -1) {
            return false;
        }

        elementIndex = minElementFid;
        subElementIndex = minSubElementFid;
        return true;
    }

    /// <summary>
    /// Collects, per arc, the runs of consecutive segment numbers within range, and stops once
    /// maximumReturns arcs have hits.
    /// </summary>
    public bool HitTestArcs(
        Point queryPt,
        double segmentHitTestRadius,
        double internalPointHitTestRadius,
        out TopologyElementType element,
        out IList<FeatureSegmentSubset> hitElements,
        int maximumReturns = 5) {
        element = TopologyElementType.ArcSegment;
        hitElements = new CompactList<FeatureSegmentSubset>();
        double segHitDistSquared = segmentHitTestRadius * segmentHitTestRadius;

        if (Arcs.Count == 0) {
            return false;
        }

        var sIdx = ArcSpatialIndex;

        // Build a query over the spatial index to rapidly determine
        var queryExtSeg = Extent.CenteredOn(queryPt, segmentHitTestRadius * 2);
        var queryExtPt = Extent.CenteredOn(queryPt, internalPointHitTestRadius * 2);
        var queryExt = queryExtSeg.Union(queryExtPt);
        var arcs = sIdx.GetElements(queryExt, true);

        for (int i = 0; i < arcs.Count; ++i) {
            var fss = arcs[i];
            int fid = fss.Fid;
            var arc = Arcs[fid];

            FeatureSegmentSubset hits = new FeatureSegmentSubset() { Fid = fid };

            Range1D cumulativeRng = new(Int32.MinValue, Int32.MinValue);

            for (int j = 0; j < fss.Ranges.Count; ++j) {
                Range1D range = fss.Ranges[j];

                for (int k = range.Start; k <= range.End; ++k) {
                    Segment seg = GetSegmentOnArc(fid, k);
                    double dist = seg.DistanceToPointSquared(queryPt);

                    if (dist > segHitDistSquared) {
                        continue;
                    }
                    // Hits at segments 2, 3 and 5 become ranges [2, 3] and [5, 5]. A gap closes
                    // the current run and starts a new one, and Int32.MinValue means no run has
                    // started yet.
                    if (cumulativeRng.End != k - 1) {
                        if (cumulativeRng.End != Int32.MinValue) {
                            hits.Ranges.Add(cumulativeRng);
                        }
                        cumulativeRng = new Range1D(k, k);
                    }
                    else {
                        cumulativeRng = new Range1D(cumulativeRng.Start, k);
                    }
                }
            }

            // The last run is added even when empty, but only arcs with a real run are returned.
            hits.Ranges.Add(cumulativeRng);

            if (cumulativeRng.End != Int32.MinValue) {
                hitElements.Add(hits);
            }

            if (hitElements.Count >= maximumReturns) {
                return true;
            }
        }

        return hitElements.Count > 0;
    }

    /// <summary>
    /// Candidates from the region index are confirmed by exact containment with holes excluded; the
    /// first confirmed region wins.
    /// </summary>
    public bool HitTestRegion(Point queryPt, out TopologyElementType element, out int elementIndex) {
        element = TopologyElementType.Region;
        var puts = RegionSpatialIndex.GetElements(queryPt);

        for (int i = 0; i < puts.Count; ++i) {
            int idx = puts[i];
            if (RegionContainsPoint(idx, queryPt)) {
                elementIndex = idx;
                return true;
            }
        }
        elementIndex = -1;
        return false;
    }

    #endregion Hit Testing

    #region Methods for code emission

    /// <summary>
    /// Writes C# statements that rebuild this topology through the public API: nodes, arcs, control
    /// points, control point and arc mesh data, then Complete and mesh building. The indices in the
    /// emitted calls rely on elements being added in list order.
    /// </summary>
    public string DebugEmitCode() {
        static string PointCtor(Point pt) => $"new Point({pt.X},{pt.Y})";

        Topology topo = this;

        var sb = new StringBuilder();
        sb.AppendLine("Topology topo = new();");
        for (int i = 0; i < topo.Nodes.Count; ++i) {
            Point pt = topo.Nodes[i].Point;
            sb.AppendLine($"topo.AddNode({PointCtor(pt)});");
        }

        for (int i = 0; i < topo.Arcs.Count; ++i) {
            Arc a = topo.Arcs[i];
            string internalPointsStr = "null";
            if (a.InternalPointCount > 0) {
                internalPointsStr = "new[] {";
                for (int j = 0; j < a.InternalPointCount; ++j) {
                    var p = a.InternalPoints[j];
                    internalPointsStr += PointCtor(p);
                    if (j != a.InternalPointCount - 1) {
                        internalPointsStr += ",";
                    }
                }
                internalPointsStr += "}.ToList()";
            }
            sb.AppendLine($"topo.AddArc({a.StartNode}, {a.EndNode}, {internalPointsStr});");
        }

        for (int i = 0; i < topo.RegionControlPoints.Count; ++i) {
            Point pt = topo.RegionControlPoints[i];
            sb.AppendLine($"topo.AddRegionControlPoint({PointCtor(pt)});");
        }

        sb.AppendLine($"topo.EnsureMeshMetadataColumns();");
        for (int i = 0; i < topo.RegionControlPoints.Count; ++i) {
            MeshRegionMetadata data = MeshExtensions.GetControlPointData(topo, i);
            sb.AppendLine($"topo.SetControlPointData({i}, PatchType.{data.PatchType}, SizeFunction.{data.SizeFunction}, {data.ConstantSize}f, {data.StretchRate}f, {data.SecondaryConstantSize}f, {data.RotationDegrees}f, multipointPrecision: {data.MultipointPrecision}f, sizeTolerance: {data.SizeTolerance}f);");
            // Line endings become a backslash followed by n, so each recipe fits in one emitted
            // string literal.
            string recipeString = MeshExtensions.GetControlPointRecipeString(topo, i).ReplaceLineEndings("\\n");
            sb.AppendLine($"topo.SetControlPointRecipeString({i}, \"{recipeString}\");");
        }

        for (int i = 0; i < topo.Arcs.Count; ++i) {
            topo.GetArcData(i, out LinearSizeFunction sf, out float constantSize, out int segmentCount, out float stretchRate, out bool splitAtInflectionPoint, out bool refineWhileCreatingGeometry, out float minSpacing, out float maxSpacing, out bool forceMeshArc);
            string csstr = splitAtInflectionPoint ? "true" : "false";
            string rwcgstr = refineWhileCreatingGeometry ? "true" : "false";
            string fmastr = forceMeshArc ? "true" : "false";
            sb.AppendLine($"topo.SetArcData({i}, LinearSizeFunction.{sf}, {constantSize}f, {segmentCount}, {stretchRate}f, {csstr}, {rwcgstr},   {minSpacing}f, {maxSpacing}f, {fmastr});");
            topo.GetArcAngles(i, out float rotDeg, out float skewDeg);
            sb.AppendLine($"topo.SetArcAngles({i}, {rotDeg}f, {skewDeg}f);");
        }

        sb.AppendLine($"var topoRes = topo.Complete();");
        sb.AppendLine($"var meshRes = topo.BuildConceptualMesh(out var cmesh, out var finalMesh);");
        return sb.ToString();
    }
    #endregion Methods for code emission

    #region Streamables

    /// <summary>
    /// Reads in the order StreamOut writes: arcs, nodes, control points, regions, then mesh
    /// metadata. Each list is cleared first, and a null or empty collection leaves it empty.
    /// </summary>
    public void StreamIn(BinaryReader br) {
        _arcs.Clear();
        var arcs = br.StreamCollectionIn<Arc>();
        if (arcs != null && arcs.Length != 0)
            _arcs.AddRange(arcs);

        _nodes.Clear();
        var nodes = br.StreamCollectionIn<Node>();
        if (nodes != null && nodes.Length != 0)
            _nodes.AddRange(nodes);

        _regionControlPoints.Clear();
        var regionControlPoints = br.StreamCollectionIn<Point>();
        if (regionControlPoints != null && regionControlPoints.Length != 0)
            _regionControlPoints.AddRange(regionControlPoints);

        _regions.Clear();
        var regions = br.StreamCollectionIn<Region>();
        if (regions != null && regions.Length != 0)
            _regions.AddRange(regions);

        MeshExtensions.StreamInKnownMeshMetadata(this, br);
    }

    /// <summary>
    /// The write order must match StreamIn.
    /// </summary>
    public void StreamOut(BinaryWriter bw) {
        bw.StreamCollectionOut(_arcs);
        bw.StreamCollectionOut(_nodes);
        bw.StreamCollectionOut(_regionControlPoints);
        bw.StreamCollectionOut(_regions);
        MeshExtensions.StreamOutKnownMeshMetadata(this, bw);
    }

    #endregion Streamables

    #region Failure Handling

    private void OnReadLockAcquisitionFailure() {
        _logger.LogWarning("Topology failed to acquire reader lock. This can happen when modifying a topology layer during a complete operation.");
    }
    private void OnWriteLockAcquisitionFailure() {
        _logger.LogWarning("Topology failed to acquire writer lock. This can happen when modifying a topology layer during a complete operation.");
    }

    #endregion

    /// <summary>
    /// Compares counts first, then arcs, nodes and regions by Equals and control points by XY only,
    /// all in list order. Metadata tables are not compared.
    /// </summary>
    public bool PartsAreEqual(Topology otherTopo) {
        // First, early out
        if (Arcs.Count != otherTopo.Arcs.Count) {
            return false;
        }
        if (Nodes.Count != otherTopo.Nodes.Count) {
            return false;
        }
        if (RegionControlPoints.Count != otherTopo.RegionControlPoints.Count) {
            return false;
        }
        if (CompletedRegions.Count != otherTopo.CompletedRegions.Count) {
            return false;
        }

        for (int i = 0; i < Arcs.Count; ++i) {
            if (!Arcs[i].Equals(otherTopo.Arcs[i])) {
                return false;
            }
        }

        for (int i = 0; i < Nodes.Count; ++i) {
            if (!Nodes[i].Equals(otherTopo.Nodes[i])) {
                return false;
            }
        }

        for (int i = 0; i < RegionControlPoints.Count; ++i) {
            Point ctrlPtA = RegionControlPoints[i];
            Point ctrlPtB = otherTopo.RegionControlPoints[i];

            if (!ctrlPtA.EqualXY(ctrlPtB)) {
                return false;
            }
        }

        for (int i = 0; i < CompletedRegions.Count; ++i) {
            if (!CompletedRegions[i].Equals(otherTopo.CompletedRegions[i])) {
                return false;
            }
        }

        return true;
    }

    /// <summary>
    /// Copies into cloneInto, or into a new topology. The target is cleared and its versions bumped
    /// so its caches are dropped. Nodes, arcs and control points go in through the public adders,
    /// which rebuild arc connections and add rows, and regions are cloned directly. Last, the
    /// metadata tables are replaced with full copies, so rows match the source.
    /// </summary>
    public Topology Clone(Topology? cloneInto = null) {
        // Builds a table with the source's structure and a copy of each row's values, in order.
        Table CloneTable(Table tbl) {
            Table retn = tbl.CloneStructure(false);
            for (int i = 0; i < tbl.Rows.Count; ++i) {
                TableRow srcRow = tbl.Rows[i];
                TableRow newRow = retn.AddNewRow();
                srcRow.ItemArray.CopyTo(newRow.ItemArray, 0);
            }

            return retn;
        }


        if (cloneInto == null) {
            cloneInto = new Topology();
        }
        cloneInto.ArcMetadata.ClearRows();
        cloneInto.ControlPointMetadata.ClearRows();
        cloneInto.NodeMetadata.ClearRows();
        cloneInto._nodes.Clear();
        cloneInto._regions.Clear();
        cloneInto._regionControlPoints.Clear();
        cloneInto._arcs.Clear();

        cloneInto._globalVersion++;
        cloneInto._ctrlPtVersion++;
        cloneInto._lastCachedPolygonVersion = -1;
        cloneInto._lastCachedPolylineVersion++;
        cloneInto._nodeVersion++;

        // Add all nodes
        for (int i = 0; i < Nodes.Count; ++i) {
            cloneInto.AddNode(Nodes[i].Clone(), out _);
        }

        // Add all arcs
        for (int i = 0; i < Arcs.Count; ++i) {
            cloneInto.AddArc(Arcs[i].Clone());
        }

        // Add all control points
        for (int i = 0; i < RegionControlPoints.Count; ++i) {
            // No regions exist yet at this point, so these points are not attached by containment.
            // The cloned regions carry their own control point lists.
            cloneInto.AddRegionControlPoint(RegionControlPoints[i]);
        }

        // Add regions
        for (int i = 0; i < CompletedRegions.Count; ++i) {
            cloneInto._regions.Add(CompletedRegions[i].Clone());
        }

        // Region caches built while the clone had no regions are discarded.
        cloneInto._globalVersion++;

        if (ArcMetadata!=null) {
            cloneInto.ArcMetadata = CloneTable(this.ArcMetadata);
        }
        if (ControlPointMetadata != null) {
            cloneInto.ControlPointMetadata = CloneTable(this.ControlPointMetadata);
        }
        if (NodeMetadata != null) {
            cloneInto.NodeMetadata = CloneTable(this.NodeMetadata);
        }

        return cloneInto;
    }

    /// <summary>
    /// Copies a region's rings into a new topology, with forward and reverse index maps between the
    /// two. The region's control point and its mesh data become control point 0. The new topology
    /// is not completed.
    /// </summary>
    public Topology CloneRegionAsTopology(
        int regionIndex,
        out Dictionary<int, int> arcIndexMapping,
        out Dictionary<int, int> nodeIndexMapping,
        out Dictionary<int, int> reverseArcIndexMapping,
        out Dictionary<int, int> reverseNodeIndexMapping)  {
        if (regionIndex < 0 || regionIndex >= CompletedRegions.Count) {
            throw new ArgumentOutOfRangeException(nameof(regionIndex), "Region index out of range.");
        }

        Region region = CompletedRegions[regionIndex];
        
        Topology newTopo = new();
        newTopo.EnsureMeshMetadataColumns();
        // Initialize mappings for nodes and arcs
        arcIndexMapping = new Dictionary<int, int>();
        nodeIndexMapping = new Dictionary<int, int>();
        reverseArcIndexMapping = new Dictionary<int, int>();
        reverseNodeIndexMapping = new Dictionary<int, int>();

        // Add outer ring to the new topology
        CloneRegionAsTopologyHelper_AddRegion(newTopo, region.OuterRing, arcIndexMapping, nodeIndexMapping, reverseArcIndexMapping, reverseNodeIndexMapping);
        for (int i = 0; i < region.InnerRingCount; ++i) {
            CloneRegionAsTopologyHelper_AddRegion(newTopo, region.InnerRings[i], arcIndexMapping, nodeIndexMapping, reverseArcIndexMapping, reverseNodeIndexMapping);
        }

        // Copy control point data if the region had one.
        var ctrlPtIdx = region.ControlPointIndex;
        if (ctrlPtIdx != -1) {
            newTopo.AddRegionControlPoint(RegionControlPoints[ctrlPtIdx]);
            newTopo.SetControlPointData(0, this.GetControlPointData(ctrlPtIdx));
        }

        return newTopo;
    }

    /// <summary>
    /// Clone a region ring's arcs from the source topology into the new topology.
    /// </summary>
    private void CloneRegionAsTopologyHelper_AddRegion(Topology newTopo, RegionRing ring, Dictionary<int, int> arcIndexMapping, Dictionary<int, int> nodeIndexMapping, Dictionary<int, int> reverseArcIndexMapping, Dictionary<int, int> reverseNodeIndexMapping)  {
        // Arcs shared between rings, and their nodes, are added once through the maps.
        for (int i = 0; i < ring.Arcs.Count; ++i) {
            ArcWithDirection arcRef = ring.Arcs[i];
            CloneRegionAsTopologyHelper_AddArc(newTopo, arcRef.ArcID, arcIndexMapping, nodeIndexMapping, reverseArcIndexMapping, reverseNodeIndexMapping);
        }
    }

    /// <summary>
    /// Returns the existing new index when the arc was already copied. Otherwise it copies the
    /// arc's nodes, geometry and mesh arc data, then records both maps.
    /// </summary>
    private int CloneRegionAsTopologyHelper_AddArc(
        Topology newTopo,
        int arcIndex,
        Dictionary<int, int> arcIndexMapping,
        Dictionary<int, int> nodeIndexMapping,
        Dictionary<int, int> reverseArcIndexMapping,
        Dictionary<int, int> reverseNodeIndexMapping) { // Map old node index to new node index
        if (arcIndexMapping.TryGetValue(arcIndex, out var existingIndex)) {
            return existingIndex;
        }

        Arc arc = Arcs[arcIndex];

        // Clone start and end nodes
        int newStartNodeIndex = CloneRegionAsTopologyHelper_AddNode(
            newTopo,
            arc.StartNode,
            nodeIndexMapping,
            reverseNodeIndexMapping);

        int newEndNodeIndex = CloneRegionAsTopologyHelper_AddNode(
            newTopo,
            arc.EndNode,
            nodeIndexMapping,
            reverseNodeIndexMapping);

        // Add the arc to the new topology
        newTopo.AddArc(
            newStartNodeIndex,
            newEndNodeIndex,
            arc.InternalPointCount == 0
                ? null
                : arc.InternalPoints.ToList(),
            out int newArcIndex);

        arcIndexMapping[arcIndex] = newArcIndex;
        reverseArcIndexMapping[newArcIndex] = arcIndex;

        // Copy per-arc meshing metadata
        {
            this.GetArcData(arcIndex, out var sf, out var segCount, out var rotDeg, out var skewDeg, out var csf, out var rwcg, out var minSpacing, out var maxSpacing, out var fmaa);
            newTopo.SetArcData(newArcIndex, sf, segCount, rotDeg, skewDeg, csf, rwcg, minSpacing, maxSpacing, fmaa);
        }

        return newArcIndex;
    }
    /// <summary>
    /// If a node from our source topology hasn't been used yet, add it to the new topology
    /// Otherwise, get the index of that node in our new topology mapped by index
    /// </summary>
    /// <returns>the index of that node in our new topology mapped by index</returns>
    private int CloneRegionAsTopologyHelper_AddNode(
        Topology newTopo,
        int nodeIndex,
        Dictionary<int, int> nodeIndexMapping,
        Dictionary<int, int> reverseNodeIndexMapping) {
        // The mapping prevents duplicate nodes where arcs of the region meet.
        if (nodeIndexMapping.TryGetValue(nodeIndex, out var existingIndex)) {
            return existingIndex;
        }
        var node = Nodes[nodeIndex];
        newTopo.AddNode(node.Point, out int newNodeIndex);
        nodeIndexMapping[nodeIndex] = newNodeIndex;
        reverseNodeIndexMapping[newNodeIndex] = nodeIndex;

        return newNodeIndex;
    }



    /// <summary>
    /// A planned move of one control point between regions; -1 region indices mean none.
    /// </summary>
    public struct HealCommand {
        public int ControlPointIndex { get; init; }
        public int ToRegionIndex { get; init; }
        public int FromRegionIndex { get; init; }
        public Point FromPoint { get; init; }
        public Point ToPoint { get; init; }

        public HealCommand() {
            ControlPointIndex = default;
            FromPoint = default;
            ToPoint = default;

            ToRegionIndex = -1;
            FromRegionIndex = -1;
        }
    }

    /// <summary>
    /// A traced ring, the triangle it was traced from, and any hanging arcs found in its face.
    /// </summary>
    private class RegionRingPackage {
        public RegionRing Ring;
        public int TriangleIdx;
        public HashSet<int>? HangingArcs;
    }

    /// <summary>
    /// Message class that carries a RegionCompletionSeverity alongside the base code, severity and
    /// text.
    /// </summary>
    public class TopologyMessageClass : MessageClass {
        public RegionCompletionSeverity RegionCompletionSeverity { get; }

        public TopologyMessageClass(string code, MessageSeverity severity, RegionCompletionSeverity regionSeverity, string message)
            : base(code, severity, message) {
            RegionCompletionSeverity = regionSeverity;
        }
    }

    /// <summary>
    /// Message templates added during completion and healing. Each template pairs a code with a
    /// severity, a RegionCompletionSeverity and text with index placeholders.
    /// </summary>
    public static class MessageCodes {
        public static readonly TopologyMessageClass FloatingArc = new("Topology_FloatingArc", MessageSeverity.Error, RegionCompletionSeverity.Ineffectual, "Arc {ArcIndex} is floating.");
        public static readonly TopologyMessageClass ExternalArc = new("Topology_ExternalArc", MessageSeverity.Error, RegionCompletionSeverity.Ineffectual, "Arc {ArcIndex} is outside of all regions.");
        public static readonly TopologyMessageClass ArcIndexingError = new("Topology_ArcIndexingError", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Arc {ArcIndex} had an indexing error.");
        public static readonly TopologyMessageClass FloatingNode = new("Topology_FloatingNode", MessageSeverity.Error, RegionCompletionSeverity.Ineffectual, "Node {NodeIndex} is floating.");
        public static readonly TopologyMessageClass NodeIndexingError = new("Topology_NodeIndexingError", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Node {NodeIndex} has an indexing error.");
        public static readonly TopologyMessageClass RegionWithMultipleControlPoints = new("Topology_MultipleControlPoints", MessageSeverity.Error, RegionCompletionSeverity.Ineffectual, "Region {RegionIndex} has multiple control points.");
        public static readonly TopologyMessageClass RegionWithZeroArea = new("Topology_RegionWithZeroArea", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Region {RegionIndex} has no area. There must be overlapping arcs or an issue nearby.");
        public static readonly TopologyMessageClass SelfLoopingArc = new("Topology_SelfLoopingArc", MessageSeverity.Warning, RegionCompletionSeverity.Ineffectual, "Arc {ArcIndex} starts and ends on the same node.");
        public static readonly TopologyMessageClass ArcIdenticalEndpointAndNodeIdentical = new("Topology_ArcIdenticalEndpointAndNode", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Arc {ArcIndex} has internal points identical to its start/end node.");
        public static readonly TopologyMessageClass HangingArc = new("Topology_HangingArc", MessageSeverity.Error, RegionCompletionSeverity.Ineffectual, "Arc {ArcIndex} is hanging.");
        public static readonly TopologyMessageClass IncompleteArc = new("Topology_IncompleteArc", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Arc {ArcIndex} is incomplete.");
        public static readonly TopologyMessageClass NullNodeArc = new("Topology_ArcNullNode", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Arc {ArcIndex} is not attached to an arc on both ends.");
        public static readonly TopologyMessageClass ArcNodeConnectionInvalid = new("Topology_ArcNodeConnectionInvalid", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Node {NodeIndex} has an invalid connection to one or more of its arcs, check for nearby intersecting or coincident arcs.");
        public static readonly TopologyMessageClass ArcsIntersect = new("Topology_ArcsIntersect", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Arc {ArcIndex} intersects arc {ArcIndex}.");
        public static readonly TopologyMessageClass CoincidentNodes = new("Topology_CoincidentNodes", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Node {NodeIndex} is coincident with node {NodeIndex}.");
        public static readonly TopologyMessageClass ArcsOverlapping = new("Topology_ArcsOverlapping", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Arc {ArcIndex} overlaps Arc {ArcIndex}.");
        public static readonly TopologyMessageClass NoArcs = new("Topology_NoArcs", MessageSeverity.Error, RegionCompletionSeverity.Ineffectual, "There are no arcs.");
        public static readonly TopologyMessageClass UnknownTopologyFailure = new("Topology_UnknownFailure", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Topology completion encountered an unknown build error.");
        public static readonly TopologyMessageClass UnknownElementFailure = new("Topology_UnknownElementFailure", MessageSeverity.Error, RegionCompletionSeverity.Fatal, "Unknown error for element {ElementIndex}");
    }

    public enum RegionCompletionSeverity {
        Fatal = 0,
        Ineffectual = 1,
    }
}
