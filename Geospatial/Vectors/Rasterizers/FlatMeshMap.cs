/*
 * Paints per-cell values onto a pixel buffer for meshes whose cells are each drawn as one flat
 * value, and describes which parts of a mesh a map covers. FlatMeshMap walks its FlatCellMap list
 * in parallel and drops cells whose water surface from the MeshClip sits at or below the cell's
 * minimum elevation plus a tolerance. It hands each remaining cell's value to that cell's
 * SimplePaint, together with the clip's pixel depths. MeshMap supplies the mesh, the property
 * tables and a lazily built MeshSubset, and GenericMeshInputs sizes a value buffer by cell or face
 * count.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Intrinsics.X86;
using System.Threading.Tasks;

using Geospatial.Vectors.Meshes;

using Microsoft.Extensions.Logging;

using Utility;
using Utility.Geometry;

namespace Geospatial.Vectors.Rasterizers
{
	public class FlatMeshMap :
		MeshMap
	{
		public List<FlatCellMap> Cells;

		/// <summary>
		/// Passes null for the face and facepoint lists, so the MeshSubset built by GetMeshSubset
		/// reports UseAllFaces and UseAllFacepoints as true.
		/// </summary>
		public FlatMeshMap(Mesh mesh, int meshIdx, MeshPropertyTables tables, List<FlatCellMap> cellList) :
			base(mesh, meshIdx, tables, null, null)
		{
			Cells = cellList;
		}

		public override List<int> UniqueCells()
        {
			// Cell indices come out in list order; a cell listed twice in Cells appears twice
			// here.
			return Cells.Select(cell => cell.Index).ToList();
        }

		public void ComputeCellValuesFlat(Memory<float> cellInputValues, Memory<float> output, MeshClip clip, RenderOptions renderOptions)
		{
			if (Cells.Count==0)
			{
				return;
			}

			var minElevs = Tables.CellMinimumElevations;
			System.Threading.Tasks.Parallel.ForEach(Cells, flatCell => 
			{
				// An empty CellWaterSurfaces, as in MeshClip.Empty, turns off the dry-cell test
				// and every cell is painted; otherwise it is indexed by mesh cell index, like
				// minElevs and cellInputValues.
				if (!clip.CellWaterSurfaces.IsEmpty)
				{
					var minElevation = minElevs[flatCell.Index];

					// Example: a minimum elevation of 10.0, a tolerance of 0.1 and a water surface
					// of 10.05 give 10.05 <= 10.1, so the cell is skipped and its pixels keep
					// whatever output already held.
					if (clip.CellWaterSurfaces.Span[flatCell.Index] <= minElevation + renderOptions.MinWSPlotTolerance) { return; }
				}
				flatCell.SimplePaint(cellInputValues.Span[flatCell.Index], output, clip.PixelDepths);
			});
		}

		/// <summary>
		/// Same dry-cell filtering as the Memory&lt;float&gt; overload, painting Vector values
		/// instead.
		/// </summary>
		protected void ComputeCellValuesFlat(Vector[] cellInputValues, Vector[] output, MeshClip clip, RenderOptions renderOptions)
		{
			if (Cells.Count==0)
			{
				return;
			}

			var minElevs = Tables.CellMinimumElevations;
			System.Threading.Tasks.Parallel.ForEach(Cells, flatCell =>
			{
				if (!clip.CellWaterSurfaces.IsEmpty)
				{
					var minElevation = minElevs[flatCell.Index];

					if (clip.CellWaterSurfaces.Span[flatCell.Index] <= minElevation + renderOptions.MinWSPlotTolerance) { return; }
				}
				flatCell.SimplePaint(cellInputValues[flatCell.Index], output, clip.PixelDepths);
			});
		}

		protected void ComputeFromFacePerpValues(VectorMeshInputs inputs, VectorMeshOutputs outputs, MeshClip clip, RenderOptions renderOptions)
		{
			if (Cells.Count == 0) { return; }

			var minElevs = Tables.CellMinimumElevations;
			System.Threading.Tasks.Parallel.ForEach(Cells, flatCell =>
			{
				var cellIdx = flatCell.Index;
				if (!clip.CellWaterSurfaces.IsEmpty)
				{
					var cellWS = clip.CellWaterSurfaces.Span[cellIdx];
					var minElev = minElevs[cellIdx];
					if (cellWS <= minElev + renderOptions.MinWSPlotTolerance) { return; }
				}

				// The value comes from the inputs' face-perpendicular least-squares fit for this
				// cell, not from a precomputed per-cell array.
				var computedValues = inputs.ComputeCellValue_FacePerpLeastSquares(cellIdx);
				flatCell.SimplePaint(computedValues, outputs, clip.PixelDepths);
			});
		}
	}

	public class GenericMapType
	{
		public string VariableName { get; }
		public MeshElementType MeshElementType { get; }
		public bool FaceValuesAsNormalVectors { get; set; }
		public bool InterpolateCellValues { get; set; }
		public bool HonorHydraulicConnectivity { get; set; }

		public bool IsDebug { get; set; }

		public GenericMapType(string varName, MeshElementType mt)
		{
			VariableName = varName;
			MeshElementType = mt;
		}
	}

	/// <summary>
	/// Stores data about a mesh variable.
	/// </summary>
	public class GenericMeshInputs
	{
		public GenericMapType MapType { get; set; }
		public Mesh Mesh { get; set; }
		public MeshPropertyTables PropertyTables { get; set; }
		public Memory<float> Values { get; set; }

		public GenericMeshInputs(GenericMapType mt, Mesh mesh, MeshPropertyTables props)
		{
			MapType = mt;
			Mesh = mesh;
			PropertyTables = props;

			// The property tables and both minimum-elevation arrays must be present before any
			// buffer is allocated.
			if (props == null ||
				props.CellMinimumElevations == null ||
				props.FaceMinimumElevations == null)
			{
				throw new ArgumentNullException("props or some necessary internal buffer.");
			}

			// Values holds one float per mesh element of the map's type, e.g. CellCount floats for
			// a cell map; any other element type throws NotSupportedException.
			if (mt.MeshElementType == MeshElementType.Cell)
			{
				Values = new float[mesh.CellCount];
			}
			else if (mt.MeshElementType == MeshElementType.Face)
			{
				Values = new float[mesh.FaceCount];
			}
			else
			{
				throw new NotSupportedException();
			}
		}
	}
	public class MeshClip
	{
		/// <summary>
		/// Both buffers are left at their defaults, so IsEmpty is true for each and the dry-cell
		/// tests in FlatMeshMap are skipped.
		/// </summary>
		public static readonly MeshClip Empty = new MeshClip();

		public Memory<float> CellWaterSurfaces { get; set; }
		public Memory<float> PixelDepths { get; set; }
	}

	public abstract class MeshMap
	{
		public abstract List<int> UniqueCells();
		public Mesh Mesh { get; set; }
		public MeshPropertyTables Tables { get; set; }

		public Meshes.HydraulicMeshComputer HydraulicMesh => Mesh.MetadataCache;
		public int MeshIndex { get; }
		public List<int> UniqueFaces { get; }
		public List<int> UniqueFacePoints { get; }

		private MeshSubset _subset;
		private readonly object _lock = new();

		public MeshMap(Mesh mesh, int meshIdx, MeshPropertyTables tables, List<int> uniqueFaces, List<int> uniqueFacepoints)
		{
			Mesh = mesh;
			MeshIndex = meshIdx;
			Tables = tables;
			UniqueFaces = uniqueFaces;
			UniqueFacePoints = uniqueFacepoints;
		}

		public MeshSubset GetMeshSubset()
		{
			// AllocateOnce receives the cache field by reference, the lock and a factory; the
			// factory calls UniqueCells, which for FlatMeshMap builds a new list from Cells.
			return LazyThreadsafe<MeshSubset>.AllocateOnce(ref _subset, _lock,
				() => new MeshSubset
				{
					Mesh = Mesh,
					Cells = UniqueCells(),
					Faces = UniqueFaces,
					Facepoints = UniqueFacePoints
				});
		}
	}

	public class MeshSubset
	{
		public Mesh Mesh { get; set; }
		public List<int> Cells { get; set; }
		/// <summary>
		/// A null list stands for every element of that kind; the UseAll properties test only for
		/// null.
		/// </summary>
		public bool UseAllCells => Cells == null;
		public List<int> Faces { get; set; }
		public bool UseAllFaces => Faces == null;
		public List<int> Facepoints { get; set; }
		public bool UseAllFacepoints => Facepoints == null;
	}
}
