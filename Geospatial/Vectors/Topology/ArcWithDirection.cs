using Utility.DataStructures;
using Utility.Systems;

#if NET9_0
using System.Diagnostics;
#else
#endif

namespace Geospatial.Vectors.Topology;

/// <summary>
/// Contains connectivity information for a single line at a node
/// </summary>
#if NET9_0
[DebuggerDisplay("{DebugDisplay(),nq}")]
#endif
public struct ArcWithDirection : IStreamableObject
{
    public int ArcID;
    public bool IsForward;
    public ArcWithDirection()
    {
        this.ArcID = 0;
        this.IsForward = false;
    }

    public ArcWithDirection(int arcId, bool isForward)
    {
        this.ArcID = arcId;
        this.IsForward = isForward;
    }

    public bool Equals(ArcWithDirection otherNac)
    {
        if (ArcID != otherNac.ArcID)
        {
            return false;
        }

        if (IsForward != otherNac.IsForward)
        {
            return false;
        }

        return true;
    }

    public void StreamIn(BinaryReader br)
    {
        ArcID = br.ReadInt32();
        IsForward = br.ReadBoolean();
    }

    public void StreamOut(BinaryWriter bw)
    {
        bw.Write(ArcID);
        bw.Write(IsForward);
    }
    public string DebugDisplay()
    {
        return $"Arc: {ArcID}, IsForward: {IsForward}";
    }
}
