/*
 * Models a directed arc between two node indices, with optional interior points and two region
 * indices. Changing a node or replacing the point collection is reported to a private
 * CollectionVersionTracker, and VersionXY reads that tracker's version for the current points. The
 * point-adding methods create the collection on first use, and StreamOut and StreamIn share one
 * binary layout.
 */
using System.Diagnostics;
using Utility;
using Utility.Extensions;
using Utility.Systems;

namespace Geospatial.Vectors.Topology;

/// <summary>
/// One-way edge directly between endpoints
/// </summary>
[DebuggerDisplay("{DebugDisplay()}")]
public class Arc : ISpatialVersion, IStreamableObject
{
    // Start and End nodes impact the point collection
    int _startNode;
    int _endNode;
    /// <summary>
    /// The three-argument constructor sets both to -1 through UnsetRegions; the parameterless one
    /// leaves them at 0.
    /// </summary>
    public int RegionA, RegionB;

    /// <summary>
    /// Both constructors create this. StreamIn writes the node fields directly,
    /// so the setters never touch it there.
    /// </summary>
    CollectionVersionTracker _tracker;
    /// <summary>
    /// Null when the arc has no interior points; InternalPointCount treats null as zero.
    /// </summary>
    PointCollection _internalPoints;

    public int StartNode
    {
        get => _startNode;
        set
        {
            // Assigning the current value returns early, so the tracker hears nothing.
            if (_startNode == value)
                return;
            _tracker.OnDeleted();
            _startNode = value;
        }
    }

    public int EndNode
    {
        get => _endNode;
        set
        {
            if (_endNode == value)
                return;
            _tracker.OnDeleted();
            _endNode = value;
        }
    }

    public int InternalPointCount => InternalPoints?.Count ?? 0;

    public PointCollection InternalPoints
    {
        get => _internalPoints;
        set
        {
            // The outgoing collection is handed to the tracker before it is replaced; assigning
            // null is allowed.
            if (_internalPoints != null)
                _tracker.OnDeleted(_internalPoints);
            _internalPoints = value;
        }
    }

    public long VersionXY => _tracker.GetVersion(in _internalPoints);

    public Arc()
    {
        _tracker = new();
    }

    public Arc(int startNode, int endNode, List<Point> internalPoints)
    {
        _tracker = new();
        // The setter compares against the default 0, so new Arc(0, 5, pts) reports only the
        // end-node change to the tracker.
        StartNode = startNode;
        EndNode = endNode;
        // A null or empty list leaves InternalPoints null instead of creating an empty collection.
        if (!internalPoints.IsNullOrEmpty())
            InternalPoints = new(internalPoints);

        UnsetRegions();
    }

    public void AddPoints(IList<Point> pts)
    {
        if (InternalPoints is null)
        {
            InternalPoints = new(pts);
            return;
        }

        InternalPoints.AddRange(pts);
    }

    public void AddPoint(Point pt)
    {
        if (InternalPoints is null)
        {
            InternalPoints = new(false, false) { pt };
            return;
        }

        InternalPoints.Add(pt);
    }

    public void InsertPoints(IList<Point> pts, int index)
    {
        if (InternalPoints is null)
        {
            InternalPoints = new(pts);
            return;
        }

        // Points keep their order: inserting [p, q] at index 2 puts p at 2 and q at 3.
        for (int i = 0; i < pts.Count; i++)
            InternalPoints.Insert(index + i, pts[i]);
    }

    public void InsertPoint(int index, Point pt)
    {
        if (InternalPoints is null)
        {
            // With no collection yet, the index is ignored and the point becomes the only entry.
            InternalPoints = new(false, false) { pt };
            return;
        }

        InternalPoints.Insert(index, pt);
    }

    public void SetPoints(IList<Point> pts)
        => InternalPoints = new(pts);

    public void UnsetRegions()
    {
        RegionA = -1;
        RegionB = -1;
    }

    public int OtherNode(int node)
    {
        // When both nodes are equal, the start check matches first and EndNode, the same value, is
        // returned.
        if (node == StartNode)
            return EndNode;
        if (node == EndNode)
            return StartNode;
        throw new ArgumentException();
    }

    public string DebugDisplay()
        => $"{StartNode}->{EndNode}, {InternalPoints?.Count ?? 0} points";

    public void FreezeOne() { }

    public void ThawOne() { }

    public void StreamOut(BinaryWriter bw)
    {
        // Layout is StartNode, EndNode, RegionA and RegionB as Int32, a bool, then the points only
        // when the bool is true.
        bw.Write(StartNode);
        bw.Write(EndNode);
        bw.Write(RegionA);
        bw.Write(RegionB);
        bw.Write(InternalPoints != null);

        if (InternalPoints != null)
            InternalPoints.StreamOut(bw);
    }

    public void StreamIn(BinaryReader br)
    {
        // Writing the fields directly skips the setters and their tracker calls.
        _startNode = br.ReadInt32();
        _endNode = br.ReadInt32();
        RegionA = br.ReadInt32();
        RegionB = br.ReadInt32();
        var hasPts = br.ReadBoolean();
        // When the flag is false, any existing InternalPoints is left as it was.
        if (hasPts)
        {
            var pts = new PointCollection(false, false);
            pts.StreamIn(br);
            InternalPoints = pts;
        }
    }

    /// <summary>
    /// SpecialTests
    /// - Faster than default object comparer
    /// </summary>
    public bool Equals(Arc otherArc)
    {
        // Direction matters, so an arc and its reverse are not equal. Counts are compared first,
        // so EqualsXY runs only when both sides hold the same non-zero number of points.
        if (StartNode != otherArc.StartNode) return false;
        if (EndNode != otherArc.EndNode) return false;
        if (RegionA != otherArc.RegionA) return false;
        if (RegionB != otherArc.RegionB) return false;
        if (InternalPointCount != otherArc.InternalPointCount) return false;
        if (InternalPointCount != 0 && !InternalPoints.EqualsXY(otherArc.InternalPoints)) return false;
        return true;
    }

    public Arc Clone()
    {
        // The target-typed new builds a List<Point> copy for the constructor, so an empty point
        // collection becomes null in the clone, and the initializer overwrites the -1 regions set
        // by UnsetRegions.
        return new Arc(StartNode, EndNode, InternalPoints == null ? null : new(InternalPoints))
        {
            RegionA = RegionA,
            RegionB = RegionB
        };
    }
}
