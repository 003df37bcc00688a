using System.Diagnostics.CodeAnalysis;
using Utility.DataStructures;
using Utility.Geometry;
using Utility.Hashing;
using Utility.Systems;

#if NET9_0
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
#else
using System;
#endif

namespace Geospatial.Vectors.Topology;

/// <summary>
/// Information about a junction where multiple edge rings connect (a node)
/// </summary>
#if NET9_0
[DebuggerDisplay("{DebugDisplay()}")]
#endif
public class Node : IDataHash, IStreamableObject
{
    public const int NullNodeFID = -1;

    /// <summary>
    /// Information about a node, specifically represented with a position.
    /// A node can include connections to an unlimited number of arcs. If 2 lines are
    /// connected the data structure is adequate, if this is a complex node involving
    /// multiple branches, the data structure should take better notice of the arcdirs and
    /// add some functions to help navigate around the node.
    /// </summary>

    public Point Point;
    public List<NodeArcConnection> Arcs = new List<NodeArcConnection>();
    public Node()
    {
    }
    public Node(Point pt)
    {
        Point = pt;
    }
    public string DebugDisplay()
    {
        var s = Point.ToString() + ": A[";
        for (int i = 0; i < Arcs.Count; i++)
            s = s + Arcs[i] + ",";
        s += "]";
        return s;
    }

    public int GetDataHash()
    {
        int code = Point.GetHashCode();
        for (int i = 0; i < Arcs.Count; i++)
        {
            code = HashCode.Combine(code, Arcs[i]);
        }
        return code;
    }

    public Node Clone()
    {
        var n = new Node();
        n.Point = Point;
        n.Arcs = new List<NodeArcConnection>(Arcs);
        return n;
    }

    public bool Equals(Node otherNode)
    {
        if (!Point.EqualXY(in otherNode.Point))
        {
            return false;
        }

        if (Arcs.Count != otherNode.Arcs.Count)
        {
            return false;
        }

        for (int i = 0; i < Arcs.Count; i++)
        {
            if (!Arcs.Contains(otherNode.Arcs[i]))
            {
                return false;
            }
        }

        return true;
    }
    #region Serialization
    public void StreamOut(BinaryWriter bw)
    {
        Point.StreamOut(bw);
        bw.StreamCollectionOut(Arcs);
    }

    public void StreamIn(BinaryReader br)
    {
        Point.StreamIn(br);
        Arcs.Clear();
        Arcs.AddRange(br.StreamCollectionIn<NodeArcConnection>());
    }
    #endregion
}

/// <summary>
/// Contains connectivity information for a single line at a node
/// </summary>
#if NET9_0
[DebuggerDisplay("{DebugDisplay(),nq}")]
#endif
public struct NodeArcConnection : IStreamableObject
{
    public int ArcID;
    public bool IsStart;
    public NodeArcConnection()
    {
        this.ArcID = 0;
        this.IsStart = false;
    }

    public NodeArcConnection(int arcId, bool isStart)
    {
        this.ArcID = arcId;
        this.IsStart = isStart;
    }

    public bool Equals(NodeArcConnection otherNac)
    {
        if (ArcID != otherNac.ArcID)
        {
            return false;
        }

        if (IsStart != otherNac.IsStart)
        {
            return false;
        }

        return true;
    }

    public void StreamIn(BinaryReader br)
    {
        ArcID = br.ReadInt32();
        IsStart = br.ReadBoolean();
    }

    public void StreamOut(BinaryWriter bw)
    {
        bw.Write(ArcID);
        bw.Write(IsStart);
    }
    public string DebugDisplay()
    {
        return $"Arc: {ArcID}, IsStart: {IsStart}";
    }
    public override bool Equals([NotNullWhen(true)] object obj)
    {
        if (obj is NodeArcConnection nc)
        {
            if (nc.IsStart != IsStart)
                return false;
            if (nc.ArcID != ArcID)
                return false;
            return true;
        }
        else
        {
            return false;
        }
    }

    public override int GetHashCode()
    {
        return HashCode.Combine(IsStart, ArcID);
    }
}
