using System.Collections.Concurrent;
using System.Drawing;
using Utility.DataStructures;
using Utility.Systems;
using Utility.Geometry;

namespace Geospatial.Vectors.Topology;

/// <summary>
/// Additional definition and options for defining a region as a segment of a mesh, not easily stored in the base metadata
/// storage system of the Topology
/// </summary>
public struct MeshRegionMetadata : IStreamableObject
{
    /// <summary>
    /// These four defaults are what NullMetadata builds and what IsNull compares against.
    /// </summary>
    public const PatchType DefaultPatchType = PatchType.Empty;
    public const SizeFunction DefaultSizeFunction = SizeFunction.Constant;
    public const float DefaultConstantSize = 1;
    public const float DefaultStretchRate = 0.1f;
    /// <summary>
    /// Should the region be handled as an empty void, or a patch in the topology
    /// </summary>
    public PatchType PatchType;

    /// <summary>
    /// Size function for how edge sizes grow across a mesh region
    /// </summary>
    public SizeFunction SizeFunction;

    /// <summary>
    /// Size of an edge along a boundary
    /// </summary>
    public float ConstantSize;

    /// <summary>
    /// When using a LinearSizeFunction, how fast does the size of an edge grow.
    /// </summary>
    public float StretchRate;

    /// <summary>
    /// Some mesh regions are created by recipes, this contains the recipe used to create a particular face 
    /// </summary>
    public TopologyRecipe RegionRecipe;

    /// <summary>
    /// Allows for a secondary defining element of the region
    /// </summary>
    public float SecondaryConstantSize = 0; // required for an XY geometry

    /// <summary>
    /// Twist of the face, for different geometry types
    /// </summary>
    public float RotationDegrees = 0;

    /// <summary>
    /// When is the patchType a multipoint, this defines the variance expected between point locations
    /// </summary>
    public float MultipointPrecision = 0;

    /// <summary>
    /// If generating ns shapes, size tolerance is the difference in edge size the generator should be comfortable
    /// leaving edges to remain between the printers path step size
    /// </summary>
    public float SizeTolerance = 0;

    /// <summary>
    /// Only PatchType decides emptiness; the size settings may still be non-default.
    /// </summary>
    public bool IsEmpty => PatchType == PatchType.Empty;

    /// <summary>
    /// The extra fields keep their initializer values of 0, and each constructor gives a new
    /// recipe.
    /// </summary>
    public MeshRegionMetadata(PatchType pt, SizeFunction sf, float cs, float stretchRate)
    {
        PatchType = pt;
        SizeFunction = sf;
        ConstantSize = cs;
        StretchRate = stretchRate;
        RegionRecipe = new();
    }

    public MeshRegionMetadata(PatchType pt, SizeFunction sf, float cs)
    {
        PatchType = pt;
        SizeFunction = sf;
        ConstantSize = cs;
        StretchRate = DefaultStretchRate;
        RegionRecipe = new();
    }

    /// <summary>
    /// This is a sentinel for "no metadata". A default(MeshRegionMetadata) does not match it,
    /// because its ConstantSize is 0, not 1.
    /// </summary>
    public static MeshRegionMetadata NullMetadata() => new MeshRegionMetadata(DefaultPatchType,
                                                                               DefaultSizeFunction,
                                                                               DefaultConstantSize,
                                                                               DefaultStretchRate);
    /// <summary>
    /// Exact float equality works here because the defaults are stored exactly as assigned. Only
    /// these four fields count, so a non-default recipe, rotation or tolerance still reads as null.
    /// </summary>
    public static bool IsNull(MeshRegionMetadata meta) => meta.PatchType == DefaultPatchType
                                                          && meta.SizeFunction == DefaultSizeFunction
                                                          && meta.ConstantSize == DefaultConstantSize
                                                          && meta.StretchRate == DefaultStretchRate;
    public bool IsNull() => IsNull(this);

    #region Serialization

    /// <summary>
    /// The field order here is the wire format and must match StreamIn exactly. The recipe sits
    /// between ConstantSize and StretchRate. New fields must go in the same place in both methods.
    /// </summary>
    public void StreamOut(BinaryWriter bw)
    {
        bw.Write((int)PatchType);
        bw.Write((int)SizeFunction);
        bw.Write(ConstantSize);
        RegionRecipe.StreamOut(bw);
        bw.Write(StretchRate);
        bw.Write(SecondaryConstantSize);
        bw.Write(RotationDegrees);
        bw.Write(MultipointPrecision);
        bw.Write(SizeTolerance);
    }

    public void StreamIn(BinaryReader br)
    {
        PatchType = (PatchType)br.ReadInt32();
        SizeFunction = (SizeFunction)br.ReadInt32();
        ConstantSize = br.ReadSingle();
        // Reads into a fresh recipe instead of the one held before the call.
        RegionRecipe = new();
        RegionRecipe.StreamIn(br);
        StretchRate = br.ReadSingle();
        SecondaryConstantSize = br.ReadSingle();
        RotationDegrees = br.ReadSingle();
        MultipointPrecision = br.ReadSingle();
        SizeTolerance = br.ReadSingle();
    }
    #endregion


}
