/*
 * Holds the tolerances and sampling settings for building mesh property tables, with
 * unit-dependent defaults and a data hash so option sets can be compared. Default(units) fills the
 * six tolerance properties from the constants and the unit-aware helpers, while the sampling
 * fields keep their initializers. Clone copies those six properties plus UseSimpleTables.
 */
using Utility.Hashing;
using Utility.ORM;
using Utility.Units;

namespace Geospatial.Vectors.Meshes;

public class PropertyTableOptions : IDataHash
{
    public const double DefaultFaceConveyanceTolerance = 0.02f;
    public const double MinimumFaceConveyanceTolerance = 0.0001f;

    public const double DefaultCellMinAreaFraction = 0.01f;

    /// <summary>
    /// SI units get 0.003 and any other UnitSystem gets 0.01; the face profile and face area
    /// helpers below use the same split.
    /// </summary>
    public static double DefaultCellVolumeFilterTolerance(UnitSystem units) => (units == UnitSystem.SI ? 0.003 : 0.01);

    public static double DefaultFaceProfileFilterTolerance(UnitSystem units) => (units == UnitSystem.SI ? 0.003 : 0.01);

    public static double DefaultFaceAreaElevFilterTolerance(UnitSystem units) => (units == UnitSystem.SI ? 0.003 : 0.01);
	/// <summary>
	/// Unlike the other tolerances, SI gets the larger value here: 0.06, against 0.01 for any other
	/// unit system.
	/// </summary>
	public static double DefaultLaminarDepthTolerance(UnitSystem units) => (units == UnitSystem.SI ? 0.06 : 0.01);
	/// <summary>
	/// Each of the six tolerance properties carries HashContributor and ColumnName attributes; the
	/// public fields further down carry neither.
	/// </summary>
	[HashContributor]
	[ColumnName("Cell Vol Tol")]
    public double CellVolumeFilterTolerance { get; set; }

    [HashContributor]
    [ColumnName("Face Conv Ratio")]
    public double FaceAreaConveyanceRatio { get; set; }

    [HashContributor]
    [ColumnName("Cell Min Area Fraction")]
    public double CellMinAreaFraction { get; set; }

    [HashContributor]
    [ColumnName("Face Profile Tol")]
    public double FaceProfileFilterTolerance { get; set; }

    [HashContributor]
    [ColumnName("Face Area Tol")]
    public double FaceAreaElevFilterTolerance { get; set; }
	[HashContributor]
	[ColumnName("Laminar Depth")]
	public double FaceLaminarDepthTolerance { get; set; }

	public bool UseSimpleTables = false;
    public int SampledPointsPerCell = 1000;
    public int BinsPerCell = 256;
    public int SampledPointsPerFace = 100;

    public static PropertyTableOptions Default(UnitSystem units) => new()
    {
        CellVolumeFilterTolerance = DefaultCellVolumeFilterTolerance(units),
        FaceAreaConveyanceRatio = DefaultFaceConveyanceTolerance,
        CellMinAreaFraction = DefaultCellMinAreaFraction,
        FaceProfileFilterTolerance = DefaultFaceProfileFilterTolerance(units),
        FaceAreaElevFilterTolerance = DefaultFaceAreaElevFilterTolerance(units),
		FaceLaminarDepthTolerance = DefaultLaminarDepthTolerance(units),
	};

    /// <summary>
    /// Delegates to the shared hashing utility and passes it the whole options object.
    /// </summary>
    public int GetDataHash() => Hash.GetDefaultDataHash(this);

    public PropertyTableOptions Clone() => new()
    {
        CellVolumeFilterTolerance = CellVolumeFilterTolerance,
        FaceAreaConveyanceRatio = FaceAreaConveyanceRatio,
        CellMinAreaFraction = CellMinAreaFraction,
        FaceProfileFilterTolerance = FaceProfileFilterTolerance,
        FaceAreaElevFilterTolerance = FaceAreaElevFilterTolerance,
        FaceLaminarDepthTolerance = FaceLaminarDepthTolerance,
		UseSimpleTables = UseSimpleTables,
	};
}
