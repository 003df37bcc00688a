using System;
using System.Collections.Concurrent;
using System.Diagnostics;
using Utility.DataStructures;
using Utility.Geometry;
using Utility.Systems;

namespace Geospatial.Vectors.Topology;

#if NET9_0
[DebuggerDisplay("{DebuggerDisplayString(),nq}")]
#endif
public class Region : IEquatable<Region>, IStreamableObject
{
    public CompactList<int> ControlPointIndices = new();

    public RegionRing OuterRing;
    public List<RegionRing> InnerRings = new List<RegionRing>();
    public List<int> ContainedArcs;
    public int ControlPointIndex
    {
        get
        {
            if (ControlPointIndices.Count == 0) return -1;
            return ControlPointIndices[0];
        }
    }

    public int InnerRingCount
    {
        get
        {
            return InnerRings == null ? 0 : InnerRings.Count;
        }
    }

    public bool HasEqualInnerAndOuterRings(Region other)
    {
        var cRingCount = InnerRings == null ? 0 : InnerRings.Count;
        var oRingCount = other.InnerRings == null ? 0 : other.InnerRings.Count;

        if (cRingCount != oRingCount) return false;
        if (!OuterRing.Equals(other.OuterRing)) return false;
        if (InnerRings != null)
        {
            foreach (var ir in InnerRings)
            {
                if (!other.InnerRings.Contains(ir))
                    return false;
            }
        }

        return true;
    }

    public void AddInnerRing(RegionRing ring)
    {
        if (InnerRings == null) InnerRings = new List<RegionRing>();
        InnerRings.Add(ring);
    }
    public bool Equals(Region other)
    {
        if (!this.HasEqualInnerAndOuterRings(other))
            return false;

        if (ControlPointIndices.Count != other.ControlPointIndices.Count)
            return false;

        for (int i = 0; i < ControlPointIndices.Count; i++)
        {
            if (ControlPointIndices[i] != other.ControlPointIndices[i])
                return false;
        }

        return true;
    }

    public string DebuggerDisplayString()
    {
        return $"Ctrl Pts: {string.Join(',', ControlPointIndex)}, OuterRing: {OuterRing.DebuggerDisplayString()}";
    }

    #region Serialization

    public void StreamOut(BinaryWriter bw)
    {
        bw.Write(ControlPointIndices.Count);
        for (int i = 0; i < ControlPointIndices.Count; i++)
        {
            bw.Write(ControlPointIndices[i]);
        }
        OuterRing.StreamOut(bw);
        bw.StreamCollectionOut(InnerRings);
    }

    public void StreamIn(BinaryReader br)
    {
        var ctrlIdxCount = br.ReadInt32();
        ControlPointIndices = new();
        for (int i = 0; i < ctrlIdxCount; i++)
        {
            ControlPointIndices.Add(br.ReadInt32());
        }
        OuterRing = new();
        OuterRing.StreamIn(br);
        var innerRings = br.StreamCollectionIn<RegionRing>();
        if (innerRings != null && innerRings.Length > 0)
        {
            InnerRings = new List<RegionRing>(innerRings);
        }
        else
        {
            InnerRings = new List<RegionRing>();
        }
    }
    #endregion

    public Region Clone()
    {
        var cr = new Region();
        cr.ControlPointIndices = new CompactList<int>(ControlPointIndices);
        cr.OuterRing = OuterRing.Clone();

        if (InnerRings != null)
        {
            cr.InnerRings = new List<RegionRing>();
            foreach (var ring in InnerRings)
            {
                cr.InnerRings.Add(ring.Clone());
            }
        }
        return cr;
    }
}
