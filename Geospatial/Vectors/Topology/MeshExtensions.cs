/*
 * Stores mesh-generation parameters as columns on a topology's arc, control-point and global
 * metadata tables, and reads, writes and serializes them. The heal methods add any missing
 * columns, convert integer-typed enum columns, size each table to its element count and fill null
 * cells; EnsureMeshMetadataColumns runs them in order, and both cloning and stream reading call it
 * first. The getters read each cell with a type-checked cast and fall back to a constant, so a
 * null or differently typed value gives a default rather than an exception. A region's data comes
 * from its control point's row, or from the single global row when it has none. Streaming writes
 * one fixed arc record per arc, then one region record per completed region, and reading consumes
 * them in the same order.
 */
using Geospatial.Vectors.MeshTopology;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using Utility.Memory;

namespace Geospatial.Vectors.Topology
{
	public static partial class MeshExtensions
	{
		/// <summary>
		/// Each name is used as a column key in the metadata tables, so renaming one leaves
		/// previously stored data under the old key. A heal then adds a fresh column under the new
		/// name.
		/// </summary>
		public const string PatchTypeColumnName = "PatchType";
		public const string SizeFunctionColumnName = "SizeFunction";
		public const string ConstantSizeColumnName = "ConstantSize";
		public const string SecondaryConstantSizeColumnName = "SecondaryConstantSize";
		public const string RotationDegreesColumnName = "RotationDegrees";
		public const string RecipeColumnName = "Recipe";
		public const string StretchRateColumnName = "StretchRate";
		public const string MultipointColumnName = "Multipoint";
		public const string SizeToleranceColumnName = "SizeTolerance";
		public const string ConstrainStretchingColumnName = "ConstrainStretching";
		public const string ArcPointCountColumnName = "Count";
		public const string ArcBiasColumnName = "Bias";
		public const string DistanceStraightLineColumnName = "DistanceStraightLine";
		public const string AreaWeightColumnName = "AreaWeight";
		public const string DiscretizeMagnetismColumnName = "DiscretizeMagnetism";
		public const string FollowExactlyColumnName = "FollowExactly";
		public const string ArcAngleLeftColumnName = "ArcAngleLeft";
		public const string ArcAngleRightColumnName = "ArcAngleRight";
		/// <summary>
		/// These defaults sit beside the per-table dictionaries below, which carry their own copies
		/// of the same kinds of values.
		/// </summary>
		public const PatchType DefaultPatchType = PatchType.TrianglePaver;
		public const float DefaultRegionCellSize = 100f;
		public const float DefaultArcSpacing = 100f;
		public const LinearSizeFunction DefaultArcSizeFunction = LinearSizeFunction.Constant;
		/// <summary>
		/// Used as the fallback for both StretchRate and DiscretizeMagnetism. It also replaces any
		/// negative stretch rate passed to SetGlobalData or SetControlPointData.
		/// </summary>
		public const float DefaultStretchRate = 0.1f;

		/// <summary>
		/// Ensures inclusion of all of the necessary mesh metadata columns in the topology tables, adding if necessary.
		/// Also verifies required meta information within the topology.
		/// </summary>
		/// <param name="topo">The topology object.</param>
		public static void EnsureMeshMetadataColumns(this Topology topo)
		{
			// defaults first
			HealAssignControlPointMetadata(topo, topo.ControlPointMetadata);
			// These columns are added with no defaults or row sizing. A null cell in global row 0
			// is covered only by the fallbacks in GetGlobalData.
			topo.GlobalMetadata.AddColumnIfNotExists(PatchTypeColumnName, typeof(PatchType));
			topo.GlobalMetadata.AddColumnIfNotExists(SizeFunctionColumnName, typeof(SizeFunction));
			topo.GlobalMetadata.AddColumnIfNotExists(ConstantSizeColumnName, typeof(float));
			topo.GlobalMetadata.AddColumnIfNotExists(SecondaryConstantSizeColumnName, typeof(float));
			topo.GlobalMetadata.AddColumnIfNotExists(RotationDegreesColumnName, typeof(float));
			topo.GlobalMetadata.AddColumnIfNotExists(StretchRateColumnName, typeof(float));
			topo.GlobalMetadata.AddColumnIfNotExists(MultipointColumnName, typeof(float));
			topo.GlobalMetadata.AddColumnIfNotExists(SizeToleranceColumnName, typeof(float));

			// Arcs are healed last, after the control-point table and the global columns are in
			// place.
			HealAssignArcMetadata(topo, topo.ArcMetadata);

		}

		/// <summary>
		/// Makes a copy of the topology with all of the meshing metadata columns added if needed.
		/// Does not copy over any information, just adds new columns with default values if they don't exist.
		/// </summary>
		/// <param name="topology">The topology object.</param>
		/// <param name="cloneInto">The topology object to clone into.</param>
		/// <returns>The cloned topology object.</returns>
		public static Topology CloneWithMeshGenerationHooks(this Topology topology, Topology cloneInto = null) {
			// Ensuring columns on the clone leaves the source topology's tables untouched.
			var clone = topology.Clone(cloneInto);
			EnsureMeshMetadataColumns(clone);
			return clone;
		}

		/// <summary>
		/// Overwrites every listed key, including values already in the row. InitTable installs it
		/// as the OnNewRow hook, so it shapes rows that AddNewRow creates.
		/// </summary>
		public static void AssignTableRowDefaults(TableRow tr, IReadOnlyDictionary<string, object> defaults) {
			foreach (var kvp in defaults) tr[kvp.Key] = kvp.Value;
		}

		/// <summary>
		/// A row counts as default only if every key exists as a column and holds an equal boxed
		/// value. Because object.Equals compares boxed types, an int 100 in a float column is not
		/// equal to 100f.
		/// </summary>
		public static bool IsDefaultRow(TableRow tr, IReadOnlyDictionary<string, object> defaults) {
			foreach (var kvp in defaults) {
				// A missing column makes the row non-default, not an error.
				if (!tr.Table.TryGetColumnIndex(kvp.Key, out var ci)) return false;
				if (!object.Equals(tr[ci], kvp.Value)) return false;
			}
			return true;
		}

		/// <summary>
		/// Element types matter because IsDefaultRow compares boxed values: Count must be int and
		/// the sizes must be float.
		/// </summary>
		public static readonly IReadOnlyDictionary<string, object> ArcDefaults = new Dictionary<string, object> {
			{ ArcPointCountColumnName, 8 },
			{ ArcBiasColumnName, 1f },
			{ SizeFunctionColumnName, LinearSizeFunction.Constant },
			{ ConstantSizeColumnName, 100f },
			{ ConstrainStretchingColumnName, true },
			{ DistanceStraightLineColumnName, true },
			{ AreaWeightColumnName, 0f },
			{ DiscretizeMagnetismColumnName, 0.1f },
			{ FollowExactlyColumnName, true },
			{ ArcAngleLeftColumnName, 0f },
			{ ArcAngleRightColumnName, 0f },
		};

		/// <summary>
		/// New rows get the recipe string shown here. Existing null recipe cells are filled with an
		/// empty string by HealAssignControlPointMetadata instead.
		/// </summary>
		public static readonly IReadOnlyDictionary<string, object> ControlPointDefaults = new Dictionary<string, object> {
			{ SizeFunctionColumnName, SizeFunction.Constant },
			{ PatchTypeColumnName, PatchType.TrianglePaver },
			{ ConstantSizeColumnName, 100f },
			{ RecipeColumnName, "Default()" },
			{ StretchRateColumnName, DefaultStretchRate },
			{ MultipointColumnName, 0f },
			{ SizeToleranceColumnName, 1f },
			{ SecondaryConstantSizeColumnName, 100f },
			{ RotationDegreesColumnName, 0f },
		};
		/// <summary>
		/// Adds missing arc columns, converts a legacy int SizeFunction column, resizes the table
		/// to Arcs.Count and fills null cells. It then installs the result as the topology's arc
		/// table, so every arc index used by GetArcData has a row.
		/// </summary>
		public static void HealAssignArcMetadata(this Topology topo, Table t) {

			// Checks the column by name only: an existing column with a different element type is
			// left as it is.
			void addIfMissing<T>(string name) {
				int ci = t.GetColumnIndex(name);
				if (ci == -1) {
					t.AddColumn(name, typeof(T));
				}
			}

			addIfMissing<float>(ConstantSizeColumnName);
			addIfMissing<int>(ArcPointCountColumnName);
			addIfMissing<float>(ArcBiasColumnName);
			addIfMissing<bool>(ConstrainStretchingColumnName);
			addIfMissing<bool>(DistanceStraightLineColumnName);
			addIfMissing<float>(AreaWeightColumnName);
			addIfMissing<float>(DiscretizeMagnetismColumnName);
			addIfMissing<bool>(FollowExactlyColumnName);
			addIfMissing<float>(ArcAngleLeftColumnName);
			addIfMissing<float>(ArcAngleRightColumnName);

			// The conversion is needed because GetArcData reads the cell with "as
			// LinearSizeFunction?". A boxed int fails that cast and would silently fall back to
			// the enum default.
			int i = t.GetColumnIndex(SizeFunctionColumnName);
			if (i == -1) {
				t.AddColumn(SizeFunctionColumnName, typeof(LinearSizeFunction));
			}
			else {
				TableColumn col = t.Columns[i];
				if (col.Type == typeof(int)) {
					t.ChangeIntColumnToEnum<LinearSizeFunction>(SizeFunctionColumnName);
				}
			}

			// initialize new rows to defaults
			// doesn't set type-required values when default
			InitTable(t, topo.Arcs.Count, ArcDefaults, "Arc");

			// Covers rows that existed before InitTable, whose newly added columns start null.
			// Rows appended by InitTable already carry ArcDefaults.
			for (int ai = 0; ai < t.Rows.Count; ai++) {
				var tr = t.Rows[ai];

				// This null fallback is 100, while new rows from ArcDefaults get 8 and GetArcData
				// falls back to 10 for a non-int cell.
				if (tr[ArcPointCountColumnName] == null) tr[ArcPointCountColumnName] = 100;
				if (tr[ArcBiasColumnName] == null) tr[ArcBiasColumnName] = 1f;
				if (tr[SizeFunctionColumnName] == null) tr[SizeFunctionColumnName] = LinearSizeFunction.Constant;
				if (tr[ConstantSizeColumnName] == null) tr[ConstantSizeColumnName] = 100f;
				if (tr[ConstrainStretchingColumnName] == null) tr[ConstrainStretchingColumnName] = true;
				if (tr[DistanceStraightLineColumnName] == null) tr[DistanceStraightLineColumnName] = true;
				if (tr[AreaWeightColumnName] == null) tr[AreaWeightColumnName] = 0f;
				if (tr[DiscretizeMagnetismColumnName] == null) tr[DiscretizeMagnetismColumnName] = DefaultStretchRate;
				if (tr[FollowExactlyColumnName] == null) tr[FollowExactlyColumnName] = true;
				if (tr[ArcAngleLeftColumnName] == null) tr[ArcAngleLeftColumnName] = 0f;
				if (tr[ArcAngleRightColumnName] == null) tr[ArcAngleRightColumnName] = 0f;
			}

			// The table is installed only after it has been fully healed.
			topo.SetArcMetadataTable(t);
		}


		/// <summary>
		/// Installs the default-row hooks on the metadata table and appends or trims rows
		/// so that the table holds the expected number of rows.
		/// WARNING DOESN'T RESET PREEXISTING COLUMNS
		/// </summary>
		/// <param name="t">The metadata table.</param>
		/// <param name="expectedRowCount">The number of rows the table should hold.</param>
		/// <param name="defaultRow">A dictionary of column names to default values for adding new rows.</param>
		/// <param name="elementType">The element type name used in log messages.</param>
		private static void InitTable(Table t, int expectedRowCount, IReadOnlyDictionary<string, object> defaultRow, string elementType) {
			// The hooks capture defaultRow, so any later AddNewRow on this table applies the same
			// defaults.
			t.InitValueTypesToDefault = true;
			t.OnNewRow = (tr) => AssignTableRowDefaults(tr, defaultRow);
			t.IsDefault = (tr) => IsDefaultRow(tr, defaultRow);

			// in the rare case we're missing data, append new rows.
			if (t.Rows.Count < expectedRowCount) {
				// Appended rows pass through OnNewRow, so they receive the defaults just
				// installed.
				_logger.LogWarning("Incorrect row count for '{ElementType}', appending. {ExpectedRowCount} vs {ActualRowCount}", elementType, expectedRowCount, t.Rows.Count);
				for (int i = t.Rows.Count; i < expectedRowCount; i++) {
					t.AddNewRow();
				}
			}
			else if (t.Rows.Count > expectedRowCount) {
				_logger.LogWarning("Incorrect row count for '{ElementType}', trimming. {ExpectedRowCount} vs {ActualRowCount}", elementType, expectedRowCount, t.Rows.Count);
				// Removes rows from the end. For example, expecting 5 rows with 7 present calls
				// RemoveRowRange(5, 2), keeping rows 0 to 4.
				t.RemoveRowRange(expectedRowCount, t.Rows.Count - expectedRowCount);
			}
		}

		/// <summary>
		/// This goes through the Control Point Metadata table and adds default information to it as needed.
		/// Does not check for existing rows but assumes they're in the same order as ConformedRegions.
		/// It's up to the user to heal that state.
		/// </summary>
		/// <param name="topo">The topology object.</param>
		/// <param name="t">The input ControlPointMetadata table.</param>
		public static void HealAssignControlPointMetadata(this Topology topo, Table t) {
			// ensure all of these columns are present and accounted for
			void addIfMissing<T>(string name) {
				int ci = t.GetColumnIndex(name);
				if (ci == -1) {
					t.AddColumn(name, typeof(T));
				}
			}
			addIfMissing<float>(ConstantSizeColumnName);
			addIfMissing<float>(SecondaryConstantSizeColumnName);
			addIfMissing<float>(RotationDegreesColumnName);
			addIfMissing<string>(RecipeColumnName);
			addIfMissing<float>(StretchRateColumnName);
			addIfMissing<float>(MultipointColumnName);
			addIfMissing<float>(SizeToleranceColumnName);
			// Converted for the same reason as the arc table: GetControlPointData reads this cell
			// with "as SizeFunction?", which rejects a boxed int.
			int i = t.GetColumnIndex(SizeFunctionColumnName);
			if (i == -1) {
				t.AddColumn(SizeFunctionColumnName, typeof(SizeFunction));
			}
			else {
				TableColumn col = t.Columns[i];
				if (col.Type == typeof(int)) {
					t.ChangeIntColumnToEnum<SizeFunction>(SizeFunctionColumnName);
				}
			}
			// A PatchType stored as int would otherwise read back as TrianglePaver through the
			// fallback in GetControlPointData.
			i = t.GetColumnIndex(PatchTypeColumnName);
			if (i == -1) {
				t.AddColumn(PatchTypeColumnName, typeof(PatchType));
			}
			else {
				TableColumn col = t.Columns[i];
				if (col.Type == typeof(int)) t.ChangeIntColumnToEnum<PatchType>(PatchTypeColumnName);
			}



			// initialize new rows to defaults
			// doesn't set type-required values when default
			InitTable(t, topo.RegionControlPoints.Count, ControlPointDefaults, "Control Point");

			// Rows beyond the topology's control points were already trimmed by InitTable, so this
			// covers exactly RegionControlPoints.Count rows.
			for (int ci = 0; ci < t.Rows.Count; ci++) {
				var tr = t.Rows[ci];

				// Null rows are table position fills, not attached to a CP record on the topo
				// though they are saved to file.

				if (tr[SizeFunctionColumnName] == null)
					tr[SizeFunctionColumnName] = SizeFunction.Constant;
				// The else branch runs on every heal and unboxes the stored enum as an int. Any
				// non-null value equal to 1 is rewritten to Quad.
				if (tr[PatchTypeColumnName] == null)
					tr[PatchTypeColumnName] = PatchType.TrianglePaver;
				// fixup legacy bad patch type assignments
				else if ((int)tr[PatchTypeColumnName] == 1)
					tr[PatchTypeColumnName] = PatchType.Quad;

				if (tr[ConstantSizeColumnName] == null)
					tr[ConstantSizeColumnName] = 100f;
				if (tr[SecondaryConstantSizeColumnName] == null)
					tr[SecondaryConstantSizeColumnName] = 100f;
				if (tr[RotationDegreesColumnName] == null)
					tr[RotationDegreesColumnName] = 0f;
				// Empty is the fill for existing null cells. ParseRecipe also treats a null or
				// non-string cell as empty.
				if (tr[RecipeColumnName] == null)
					tr[RecipeColumnName] = "";
				if (tr[StretchRateColumnName] == null)
					tr[StretchRateColumnName] = DefaultStretchRate;
				if (tr[MultipointColumnName] == null)
					tr[MultipointColumnName] = 0f;
				if (tr[SizeToleranceColumnName] == null)
					tr[SizeToleranceColumnName] = 1f;
			}

			// Installed after healing so the topology sees only the completed table.
			topo.SetControlPointMetadataTable(t);
		}
		/// <summary>
		/// Writes to global row 0, which must already exist. Both the primary and secondary sizes
		/// are set to cellSize.
		/// </summary>
		public static void SetGlobalData(this Topology topo, PatchType patchType, SizeFunction sf, float cellSize,
			float stretchRate = -1f, float multipointPrecision = 0f, float sizeTolerance = 1f) {
			topo.GlobalMetadata[0][PatchTypeColumnName] = patchType;
			topo.GlobalMetadata[0][SizeFunctionColumnName] = sf;
			topo.GlobalMetadata[0][ConstantSizeColumnName] = cellSize;
			topo.GlobalMetadata[0][SecondaryConstantSizeColumnName] = cellSize;
			// A negative argument, including the -1 default, selects DefaultStretchRate. Zero is
			// kept as given.
			topo.GlobalMetadata[0][StretchRateColumnName] = stretchRate >= 0 ? stretchRate : DefaultStretchRate;
			// The multipoint precision is clamped to at least zero. For example, -0.5 is stored as
			// 0.
			topo.GlobalMetadata[0][MultipointColumnName] = System.Math.Max(multipointPrecision, 0);
			topo.GlobalMetadata[0][SizeToleranceColumnName] = sizeTolerance;
		}
		/// <summary>
		/// Negative stretch rates and secondary sizes are replaced before the metadata is built.
		/// For example, cellSize 50 with secondaryCellSize -1 stores 50 for both sizes.
		/// </summary>
		public static void SetControlPointData(this Topology topo, int ctrlPtIdx, PatchType pt, SizeFunction sf, float cellSize,
			float stretchRate = -1f, float secondaryCellSize = -1, float rotationDegrees = 0, string recipeSource = "", float multipointPrecision = 0f, float sizeTolerance = 1)
		{
			if (stretchRate < 0) stretchRate = DefaultStretchRate;
			if (secondaryCellSize < 0) secondaryCellSize = cellSize;
			MeshRegionMetadata md = new(pt, sf, cellSize, stretchRate) {
				SecondaryConstantSize=secondaryCellSize,
				RotationDegrees=rotationDegrees,
				MultipointPrecision=multipointPrecision,
				SizeTolerance = sizeTolerance,
			};
			// The recipe source is set on the metadata object before it is written;
			// SetControlPointData then stores it back as RegionRecipe.Source.
			md.RegionRecipe.SetSource(recipeSource);
			SetControlPointData(topo, ctrlPtIdx, md);
		}
		/// <summary>
		/// Writes all nine control-point columns at once. A null RegionRecipe writes null to
		/// Recipe, which a later heal replaces with an empty string.
		/// </summary>
		public static void SetControlPointData(this Topology topo, int ctrlPtIdx, MeshRegionMetadata md) {
			topo.ControlPointMetadata[ctrlPtIdx][PatchTypeColumnName] = md.PatchType;
			topo.ControlPointMetadata[ctrlPtIdx][SizeFunctionColumnName] = md.SizeFunction;
			topo.ControlPointMetadata[ctrlPtIdx][ConstantSizeColumnName] = md.ConstantSize;
			topo.ControlPointMetadata[ctrlPtIdx][SecondaryConstantSizeColumnName] = md.SecondaryConstantSize;
			topo.ControlPointMetadata[ctrlPtIdx][RotationDegreesColumnName] = md.RotationDegrees;
			topo.ControlPointMetadata[ctrlPtIdx][RecipeColumnName] = md.RegionRecipe?.Source;
			topo.ControlPointMetadata[ctrlPtIdx][StretchRateColumnName] = md.StretchRate;
			topo.ControlPointMetadata[ctrlPtIdx][MultipointColumnName] = md.MultipointPrecision;
			topo.ControlPointMetadata[ctrlPtIdx][SizeToleranceColumnName] = md.SizeTolerance;
		}
		/// <summary>
		/// Writes every streamed arc field and resets both angle columns to 0f. Any angles must
		/// therefore be set with SetArcAngles after this call.
		/// </summary>
		public static void SetArcData(this Topology topo, int arcIdx, LinearSizeFunction sf,
			float constSz, int count, float bias, bool constrainStretching = true, bool distanceStraightLine = true,
			float areaWeight = 0f, float discretizeMagnetism = 0.1f, bool followExactly = true) {
			topo.ArcMetadata[arcIdx][SizeFunctionColumnName] = sf;
			topo.ArcMetadata[arcIdx][ConstantSizeColumnName] = constSz;
			topo.ArcMetadata[arcIdx][ArcPointCountColumnName] = count;
			topo.ArcMetadata[arcIdx][ArcBiasColumnName] = bias;
			topo.ArcMetadata[arcIdx][ConstrainStretchingColumnName] = constrainStretching;
			topo.ArcMetadata[arcIdx][DistanceStraightLineColumnName] = distanceStraightLine;
			topo.ArcMetadata[arcIdx][AreaWeightColumnName] = areaWeight;
			topo.ArcMetadata[arcIdx][DiscretizeMagnetismColumnName] = discretizeMagnetism;
			topo.ArcMetadata[arcIdx][FollowExactlyColumnName] = followExactly;
			// StreamInKnownMeshMetadata goes through this method, so reading a stream clears every
			// arc's angles.
			topo.ArcMetadata[arcIdx][ArcAngleLeftColumnName] = 0f;
			topo.ArcMetadata[arcIdx][ArcAngleRightColumnName] = 0f;
		}

		public static void SetArcAngles(this Topology topo, int arcIdx, float angleLeft, float angleRight) {
			topo.ArcMetadata[arcIdx][ArcAngleLeftColumnName] = angleLeft;
			topo.ArcMetadata[arcIdx][ArcAngleRightColumnName] = angleRight;
		}

		public static void GetArcAngles(this Topology topo, int arcIdx, out float angleLeft, out float angleRight) {
			// The angles are in degrees; BuildConceptualMeshInternal multiplies them by π/180
			// before storing them on the conceptual mesh. A null or non-float cell yields 0.
			angleLeft = (topo.ArcMetadata[arcIdx][ArcAngleLeftColumnName] as float?) ?? 0f;
			angleRight = (topo.ArcMetadata[arcIdx][ArcAngleRightColumnName] as float?) ?? 0f;
		}

		/// <summary>
		/// Switching the function to Constant makes the discretizer use constSz. Count and Bias
		/// stay stored but are ignored until the function is CountWithBias again.
		/// </summary>
		public static void SetArcConstantSize(this Topology topo, int arcIdx, float constSz) {
			topo.ArcMetadata[arcIdx][SizeFunctionColumnName] = LinearSizeFunction.Constant;
			topo.ArcMetadata[arcIdx][ConstantSizeColumnName] = constSz;
		}

		/// <summary>
		/// True only when every arc column added by HealAssignArcMetadata exists.
		/// StreamOutKnownMeshMetadata uses this to choose between stored values and
		/// GetDefaultArcData.
		/// </summary>
		public static bool HasArcMeshgenData(this Topology topo) {
			return topo.ArcMetadata.GetColumnIndex(SizeFunctionColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(ConstantSizeColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(ArcPointCountColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(ArcBiasColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(ConstrainStretchingColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(DistanceStraightLineColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(AreaWeightColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(DiscretizeMagnetismColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(FollowExactlyColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(ArcAngleLeftColumnName) >= 0 &&
				topo.ArcMetadata.GetColumnIndex(ArcAngleRightColumnName) >= 0;
		}



		/// <summary>
		/// BuildConceptualMeshInternal uses count and bias for CountWithBias arcs, building a
		/// DiscretizeLine from count + 1 and bias. Otherwise it uses constSz, and it rejects a
		/// count below 1, a bias of 0 or less, or a size of 0 or less.
		/// </summary>
		public static void GetArcData(this Topology topo, int arcIdx, out LinearSizeFunction sf,
			out float constSz, out int count, out float bias, out bool constrainStretching, out bool distanceStraightLine,
			out float areaWeight, out float discretizeMagnetism, out bool followExactly) {
			TableRow tr = topo.ArcMetadata[arcIdx];
			// A missing or int-typed cell gives default(LinearSizeFunction), not a value named in
			// the defaults tables.
			sf = (tr[SizeFunctionColumnName] as LinearSizeFunction?) ?? default;
			constSz = (tr[ConstantSizeColumnName] as float?) ?? 100f;
			count = (tr[ArcPointCountColumnName] as int?) ?? 10;
			bias = (tr[ArcBiasColumnName] as float?) ?? 1f;
			constrainStretching = (tr[ConstrainStretchingColumnName] as bool?) ?? true;
			distanceStraightLine = (tr[DistanceStraightLineColumnName] as bool?) ?? true;
			areaWeight = (tr[AreaWeightColumnName] as float?) ?? 0f;
			discretizeMagnetism = (tr[DiscretizeMagnetismColumnName] as float?) ?? DefaultStretchRate;
			followExactly = (tr[FollowExactlyColumnName] as bool?) ?? true;
		}

		/// <summary>
		/// Gives the values written for every arc when the arc table lacks its meshing columns.
		/// followExactly is false here, while GetArcData falls back to true.
		/// </summary>
		public static void GetDefaultArcData(out LinearSizeFunction sf,
			out float constSz, out int count, out float bias, out bool constrainStretching, out bool distanceStraightLine,
			out float areaWeight, out float discretizeMagnetism, out bool followExactly) {
			sf = LinearSizeFunction.Constant;
			constSz = 100f;
			count = 10;
			bias = 1f;
			constrainStretching = true;
			distanceStraightLine = true;
			areaWeight = 0f;
			discretizeMagnetism = DefaultStretchRate;
			followExactly = false;
		}

		/// <summary>
		/// Only patch type, size function and the two sizes come from row 0. Rotation is fixed at
		/// 0, the recipe is newly constructed, and the other fields keep the MeshRegionMetadata
		/// initializer values.
		/// </summary>
		public static MeshRegionMetadata GetGlobalData(this Topology topo) {
			TableRow tr = topo.GlobalMetadata[0];

			PatchType pt = (tr[PatchTypeColumnName] as PatchType?) ?? PatchType.TrianglePaver;
			SizeFunction sf = (tr[SizeFunctionColumnName] as SizeFunction?) ?? default;
			float constSz = (tr[ConstantSizeColumnName] as float?) ?? 100f;
			float constSecondarySz = (tr[SecondaryConstantSizeColumnName] as float?) ?? 100f;
			return new MeshRegionMetadata {
				ConstantSize = constSz,
				PatchType = pt,
				SizeFunction = sf,
				SecondaryConstantSize = constSecondarySz,
				RegionRecipe = new(),
				RotationDegrees = 0
			};
		}

		/// <summary>
		/// Returns null when the cell is null or not a string.
		/// </summary>
		public static string GetControlPointRecipeString(this Topology topo, int ctrlPtIdx) {
			TableRow tr = topo.ControlPointMetadata[ctrlPtIdx];
			return tr[RecipeColumnName] as string;
		}
		public static void SetControlPointRecipeString(this Topology topo, int ctrlPtIdx, string recipe) {
			TableRow tr = topo.ControlPointMetadata[ctrlPtIdx];
			tr[RecipeColumnName] = recipe;
		}

		/// <summary>
		/// Every field has a fallback, so a partly healed row still yields complete metadata. The
		/// recipe is parsed from the stored string on every call.
		/// </summary>
		public static MeshRegionMetadata GetControlPointData(this Topology topo, int ctrlPtIdx) {
			TableRow tr = topo.ControlPointMetadata[ctrlPtIdx];

			PatchType pt = (tr[PatchTypeColumnName] as PatchType?) ?? PatchType.TrianglePaver;
			SizeFunction sf = (tr[SizeFunctionColumnName] as SizeFunction?) ?? default;
			float constSz = (tr[ConstantSizeColumnName] as float?) ?? 100f;
			// Unlike GetGlobalData, which falls back to 100, a missing secondary size takes the
			// primary size here.
			float constSecondarySz = (tr[SecondaryConstantSizeColumnName] as float?) ?? constSz;
			float rotDeg = (tr[RotationDegreesColumnName] as float?) ?? 0f;
			float stretch = (tr[StretchRateColumnName] as float?) ?? DefaultStretchRate;
			float multipoint = (tr[MultipointColumnName] as float?) ?? 0f;
			float sizeTolerance = (tr[SizeToleranceColumnName] as float?) ?? 1f;

			return new MeshRegionMetadata {
				ConstantSize = constSz,
				PatchType = pt,
				SizeFunction = sf,
				RegionRecipe = ParseRecipe(tr[RecipeColumnName]),
				StretchRate = stretch,
				SecondaryConstantSize = constSecondarySz,
				RotationDegrees = rotDeg,
				MultipointPrecision = multipoint,
				SizeTolerance = sizeTolerance,

			};
		}

		/// <summary>
		/// The success flag from TryParse is ignored and its output recipe is returned. A null or
		/// non-string cell is parsed as an empty string.
		/// </summary>
		public static TopologyRecipe ParseRecipe(object obj) {
			string recipeSrc = (obj as string) ?? "";
			TopologyRecipe.TryParse(recipeSrc, out TopologyRecipe steps, false);
			return steps;
		}

		/// <summary>
		/// Checks to see that the table for a topology has the minimum amount of metadata
		/// to have meshing metadata. Should have all necessary columns for CP meshing.
		/// MAY still have no rows in the table.
		/// </summary>
		/// <param name="topo">The topology object.</param>
		/// <returns>True if the required columns are present.</returns>
		public static bool HasRegionMeshgenData(this Topology topo) {
			// Checks only these four columns, so true does not imply that the recipe, rotation or
			// multipoint columns exist.
			return topo.ControlPointMetadata.GetColumnIndex(PatchTypeColumnName) >= 0 &&
				topo.ControlPointMetadata.GetColumnIndex(SizeFunctionColumnName) >= 0 &&
				topo.ControlPointMetadata.GetColumnIndex(ConstantSizeColumnName) >= 0 &&
				topo.ControlPointMetadata.GetColumnIndex(StretchRateColumnName) >= 0;
		}

		/// <summary>
		/// Safe getter for determing Region mesh metadata.
		/// Will return defaults if rows DNE. User should use this rather than access
		/// The control point metadata table directly.
		/// </summary>
		/// <param name="topo">The topology object.</param>
		/// <param name="rgnIdx">The index of the region.</param>
		/// <returns>The RegionMeshMetadata object.</returns>
		public static MeshRegionMetadata GetRegionData(this Topology topo, int rgnIdx) {
			// A region with no control point (index below 0) shares the global row, so edits to
			// global data affect every such region.
			Region rgn = topo.CompletedRegions[rgnIdx];
			int ri = rgn.ControlPointIndex;
			if (ri < 0) {
				return GetGlobalData(topo);
			}
			return GetControlPointData(topo, ri);
		}
		/// <summary>
		/// Safe setter for determing Region mesh metadata. User should use this rather than access
		/// The control point metadata table directly. WARNING - will overwrite existing metadata in
		/// the table if it exists. Otherwise it will be added to the end of the table.
		/// </summary>
		/// <param name="topo">The topology object.</param>
		/// <param name="rgnIdx">The index of the region.</param>
		/// <param name="mrm">The RegionMeshMetadata object to insert.</param>
		public static void SetRegionData(this Topology topo, int rgnIdx, MeshRegionMetadata mrm) {
			// Global-backed regions cannot be changed through this method. Their values must be
			// set with SetGlobalData.
			Region rgn = topo.CompletedRegions[rgnIdx];
			int ri = rgn.ControlPointIndex;
			if (ri < 0) {
				throw new System.NotSupportedException("Cannot set mesh metadata with no underlying control point");
			}
			SetControlPointData(topo, ri, mrm);
		}

		/// <summary>
		/// Writes Arcs.Count arc records followed by CompletedRegions.Count region records.
		/// StreamInKnownMeshMetadata reads them back with no length prefix, so both counts must
		/// match on the reading topology.
		/// </summary>
		public static void StreamOutKnownMeshMetadata(this Topology topo, System.IO.BinaryWriter bw) {
			bool hasArcData = MeshExtensions.HasArcMeshgenData(topo);

			for (int ai = 0; ai < topo.Arcs.Count; ai++) {
				LinearSizeFunction sf;
				float constSize, bias, areaWeight, discretizeMagnetism;
				int count;
				bool constrainStretching, distanceStraightLine, followExactly;
				if (hasArcData) {
					MeshExtensions.GetArcData(topo, ai, out sf, out constSize, out count,
						out bias, out constrainStretching, out distanceStraightLine,
						out areaWeight, out discretizeMagnetism, out followExactly);
				}
				else {
					MeshExtensions.GetDefaultArcData(out sf, out constSize, out count,
						out bias, out constrainStretching, out distanceStraightLine,
						out areaWeight, out discretizeMagnetism, out followExactly);
				}
				// The arc record is int, float, int, float, bool, bool, float, float, bool:
				// 4+4+4+4+1+1+4+4+1 = 27 bytes. Arc angles are not part of it.
				bw.Write((int)sf);
				bw.Write((float)constSize);
				bw.Write((int)count);
				bw.Write((float)bias);
				bw.Write((bool)constrainStretching);
				bw.Write((bool)distanceStraightLine);
				bw.Write((float)areaWeight);
				bw.Write((float)discretizeMagnetism);
				bw.Write((bool)followExactly);
			}

			// Both branches write one record per region, so the stream length does not depend on
			// whether the region columns exist.
			if (MeshExtensions.HasRegionMeshgenData(topo)) {
				for (int ri = 0; ri < topo.CompletedRegions.Count; ri++) {
					MeshExtensions.GetRegionData(topo, ri).StreamOut(bw);
				}
			}
			else {
				MeshRegionMetadata md = MeshRegionMetadata.NullMetadata();
				for (int ri = 0; ri < topo.CompletedRegions.Count; ri++) {
					md.StreamOut(bw);
				}
			}
		}
		/// <summary>
		/// Ensuring the columns first makes every arc and control-point row writable, even for a
		/// topology loaded without meshing metadata.
		/// </summary>
		public static void StreamInKnownMeshMetadata(this Topology topo, System.IO.BinaryReader br) {

			// support older files by ensuring columns exist first
			MeshExtensions.EnsureMeshMetadataColumns(topo);

			// The read order must mirror the write order in StreamOutKnownMeshMetadata field for
			// field; any change to one must be made in the other.
			for (int ai = 0; ai < topo.Arcs.Count; ai++) {
				int sf = br.ReadInt32();
				float constSize = br.ReadSingle();
				int count = br.ReadInt32();
				float bias = br.ReadSingle();
				bool constrainStretching = br.ReadBoolean();
				bool distanceStraightLine = br.ReadBoolean();
				float areaWeight = br.ReadSingle();
				float discretizeMagnetism = br.ReadSingle();
				bool followExactly = br.ReadBoolean();
				// The int is cast straight to the enum without range checking, and SetArcData
				// resets both arc angles to zero.
				MeshExtensions.SetArcData(topo, ai, (LinearSizeFunction)sf, constSize, count, bias,
					constrainStretching,
					distanceStraightLine,
					areaWeight, discretizeMagnetism, followExactly);
			}
			for (int ri = 0; ri < topo.CompletedRegions.Count; ri++) {
				MeshRegionMetadata mrm = new MeshRegionMetadata();
				mrm.StreamIn(br);
				// A null record leaves that region's existing metadata untouched. A region without a
				// control point carries the global record, which is read and not applied.
				if (!MeshRegionMetadata.IsNull(mrm) && topo.CompletedRegions[ri].ControlPointIndex >= 0) {
					MeshExtensions.SetRegionData(topo, ri, mrm);
				}
			}
		}

	}
}
