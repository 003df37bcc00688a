using System;
using System.Diagnostics;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Runtime.CompilerServices;
using Utility.DataStructures;
using Utility.Systems;

namespace Geospatial.Vectors.Topology;

#if NET9_0
[DebuggerDisplay("{DebuggerDisplayString(),nq}")]
#endif
public class RegionRing : IEquatable<RegionRing>, IStreamableObject
{
    public List<ArcWithDirection> Arcs;

    public RegionRing(int capacity = 0)
    {
        Arcs = new(capacity);
    }

    internal void Add(ArcWithDirection connection) => Arcs.Add(connection);

    public bool ContainsArc(int arcId)
    {
        for (int i = 0; i < Arcs.Count; i++)
        {
            if (Arcs[i].ArcID == arcId)
            {
                return true;
            }
        }
        return false;
    }

    public RegionRing Reverse()
    {
        var nAa = new RegionRing(Arcs.Count);
        for (int i = 0; i < Arcs.Count; i++)
        {
            var arc = Arcs[Arcs.Count - i - 1];
            nAa.Add(new ArcWithDirection(arc.ArcID, !arc.IsForward));
        }
        return nAa;
    }

    public bool Equals(RegionRing other)
    {
        if (Arcs.Count != other.Arcs.Count) return false;
        if (Arcs.Count == 0 && other.Arcs.Count == 0) return true;

        var arcIdx = other.Arcs.IndexOf(Arcs[0]);
        if (arcIdx == -1) return false;

        for (var i = 0; i < Arcs.Count; i++)
        {
            if (!Arcs[i].Equals(other.Arcs[(arcIdx + i) % Arcs.Count]))
                return false;
        }

        return true;
    }

    public RegionRing Clone()
    {
        var newRing = new RegionRing(Arcs.Count);
        foreach (var arc in Arcs)
        {
            newRing.Add(new ArcWithDirection(arc.ArcID, arc.IsForward));
        }
        return newRing;
    }

    public string DebuggerDisplayString()
    {
        if (Arcs.Count > 20)
            return "20+ node/arc connections";
        return $"Arc: [{string.Join(", ", Arcs.Select(arc => arc.ArcID))}]";
    }

    #region Serialization

    public void StreamOut(BinaryWriter bw)
    {
        bw.StreamCollectionOut(Arcs);
    }

    public void StreamIn(BinaryReader br)
    {
        Arcs = new List<ArcWithDirection>(br.StreamCollectionIn<ArcWithDirection>());
    }
    #endregion
}
