/*
 * Paints per-cell mesh results onto a raster output by running each SlopingCellMap in Cells in
 * parallel, or serially when the intent is None. Cell-centred values are first turned into
 * facepoint values. Each face gets the mean of its two cells, or separate side values when the
 * water surface shows no hydraulic connection. Each facepoint then combines its faces. For every
 * cell, the local facepoint and face values are gathered and passed to that cell map's paint
 * routines. Cells whose water surface does not rise above their minimum elevation plus
 * MinWSPlotTolerance are skipped and leave their pixels in the output untouched.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Formats.Asn1;
using System.Linq;
using System.Runtime.Intrinsics;
using Geospatial.Vectors;
using Geospatial.Vectors.Meshes;
using Geospatial.PointClouds;
using Utility.Extensions;
using Utility;
using System.Runtime.CompilerServices;
using Parallel = Utility.Parallel;

namespace Geospatial.Vectors.Rasterizers;
public class SlopingMeshMap : MeshMap
{
	/// <summary>
	/// Each entry carries a global CellIndex into Mesh and the tables. The render methods run over
	/// this list in parallel, so different entries write into the same output array at the same
	/// time.
	/// </summary>
	public List<SlopingCellMap> Cells;

	public SlopingMeshMap(Mesh mesh, int meshIndex, MeshPropertyTables tables, List<SlopingCellMap> d2MapCells, List<int> faces = null, List<int> facepoints = null) : base(mesh, meshIndex, tables, faces, facepoints)
	{
		Cells = d2MapCells;
	}

	/// <summary>
	/// Returns one CellIndex per entry in list order, keeping any duplicates the list holds.
	/// </summary>
	public override List<int> UniqueCells()
	{
		return Cells.Select(cell => cell.CellIndex).ToList();
	}


	#region Scalar Mesh Value Interpolation
	// Helpers for common cases

	public void ComputeFromCellValues_SimpleHydraulicConnectivity(float[] cellInputValues, float[] cellWaterSurfaces, float[] output, MeshClip clip, RenderOptions renderOptions)
	{
		// An empty cell list returns before any facepoint work, leaving output unchanged.
		if (Cells.Count == 0)
			return;

		// Construct unique facepoint mesh values, accounting for hydraulic connectivity
		float[][] facepointInputValues = null;
		// The facepoint array starts as null and is filled through the ref parameter. Note that
		// the callee takes water surfaces first and the interpolated variable second, the reverse
		// of this method's parameters.
		ComputeFacepointValues_SimpleHydraulicConnectivity(cellWaterSurfaces, cellInputValues, ref facepointInputValues);

		// Standard interpolation of mesh values
		ComputeFromFacepointValues(facepointInputValues, output, clip, renderOptions);
	}
	public void ComputeFromCellValues_NoHydraulicConnectivity(float[] cellInputValues, float[] output, MeshClip clip, RenderOptions renderOptions)
	{
		if (Cells.Count == 0)
			return;

		// Construct unique facepoint mesh values
		float[] facepointInputValues = null;
		ComputeFacepointValues_NoHydraulicConnectivity(cellInputValues, ref facepointInputValues);

		// Standard interpolation of mesh values
		ComputeFromFacepointValues(facepointInputValues, output, clip, renderOptions);
	}
	/// <summary>
	/// Paints one constant value per cell through SimplePaint, with no interpolation between nodes.
	/// With an empty Cells list the ForEach simply does nothing.
	/// </summary>
	public void ComputeCellValuesFlat(Memory<float> cellInputValues, Memory<float> output, MeshClip clip, RenderOptions renderOptions)
	{
		// Check
		var elevs = Tables.CellMinimumElevations;

		// Interpolate
		System.Threading.Tasks.Parallel.ForEach(this.Cells, flatCell =>
		{
			// Check variable depth condition
			if (!clip.CellWaterSurfaces.IsEmpty)
			{
				// Check ws<elev
				if (clip.CellWaterSurfaces.Span[flatCell.CellIndex] <= elevs[(int)flatCell.CellIndex] + renderOptions.MinWSPlotTolerance)
					return;
			}

			flatCell.SimplePaint(cellInputValues.Span[flatCell.CellIndex], output, clip.PixelDepths);
		});
	}
	public void ComputeFromFacepointValues(float[] fpValues, float[] output, MeshClip clip, RenderOptions renderOptions)
	{
		// Check
		var elevs = Tables.CellMinimumElevations;

		// Interpolate
		System.Threading.Tasks.Parallel.ForEach(this.Cells, mapCell =>
		{
			// Check variable depth condition
			if (!clip.CellWaterSurfaces.IsEmpty)
			{
				// Check ws<elev
				if (clip.CellWaterSurfaces.Span[mapCell.CellIndex] <= elevs[(int)mapCell.CellIndex] + renderOptions.MinWSPlotTolerance)
					return;
			}

			// Get local node inputs
			var localData = this.Mesh.GetLocalNodeValues<float>(mapCell.CellIndex, fpValues);

			// Interpolate triangles
			mapCell.PaintByFacepoints(localData, output, clip.PixelDepths);
		});
	}
	/// <summary>
	/// Same flow as the float overload, but for Vector values, so each pixel receives a vector
	/// result.
	/// </summary>
	protected void ComputeFromFacepointValues(Vector[] fpValues, Vector[] output, MeshClip clip, RenderOptions renderOptions)
	{
		// Sanity check
		if (this.Cells.Count == 0)
			return;

		// Check
		var elevs = Tables.CellMinimumElevations;

		// Interpolate
		System.Threading.Tasks.Parallel.ForEach(this.Cells, mapCell =>
		{
			// Check variable depth condition
			if (!clip.CellWaterSurfaces.IsEmpty)
			{
				// Check ws<elev
				if (clip.CellWaterSurfaces.Span[mapCell.CellIndex] <= elevs[(int)mapCell.CellIndex] + renderOptions.MinWSPlotTolerance)
					return;
			}

			// Get local node inputs
			var localData = this.Mesh.GetLocalNodeValues<Vector>(mapCell.CellIndex, fpValues);

			// Interpolate triangles
			mapCell.PaintByFacepoints(localData, output, clip.PixelDepths);
		});
	}
	/// <summary>
	/// Takes a separate value array per facepoint, such as the output of the hydraulic-connectivity
	/// construction, so one facepoint can hold different values for each of its faces.
	/// </summary>
	public void ComputeFromFacepointValues(float[][] fpValuesPerCell, float[] output, MeshClip clip, RenderOptions renderOptions)
	{
		// Sanity check
		if (this.Cells.Count == 0)
			return;

		// Check
		var elevs = Tables.CellMinimumElevations;

		// Interpolate
		System.Threading.Tasks.Parallel.ForEach(this.Cells, mapCell =>
		{
			// Check variable depth condition
			if (!clip.CellWaterSurfaces.IsEmpty)
			{
				// Check ws<elev
				if (clip.CellWaterSurfaces.Span[mapCell.CellIndex] <= elevs[(int)mapCell.CellIndex] + renderOptions.MinWSPlotTolerance)
					return;
			}

			// Get local node inputs
			var localData = this.Mesh.GetLocalNodeValues<float>(mapCell.CellIndex, fpValuesPerCell);

			// Interpolate triangles
			mapCell.PaintByFacepoints(localData, output, clip.PixelDepths);
		});
	}
	#endregion


	#region Facepoint Mesh Value Construction
	/// <summary>
	/// Runs three passes, and each must finish before the next starts: face water surfaces, then
	/// face side values, then facepoint values. The face arrays are sized to the full FaceCount and
	/// indexed by global face index, even when only the unique subset is filled.
	/// </summary>
	public void ComputeFacepointValues_SimpleHydraulicConnectivity(float[] cellWaterSurface, float[] cellVariable, ref float[][] facePointValues)
	{
			var faceVars = new FaceValues[this.Mesh.FaceCount];
			var faceWS = new FaceValues[this.Mesh.FaceCount];
			Buffers.EnsureArraySize(ref facePointValues, this.Mesh.FacePointCount);
			var lFacepointValue = facePointValues;

			// Only when both unique lists are present is the work limited to those faces and
			// facepoints; otherwise every face and facepoint in the mesh is computed.
			if (!this.UniqueFacePoints.IsNullOrEmpty() && !this.UniqueFaces.IsNullOrEmpty())
			{
				// SmartFor hands out inclusive [start, finish] ranges, hence the <= in each inner
				// loop.
				Parallel.SmartFor(this.UniqueFaces.Count, (start, finish) =>
				{
					for (var i = start; i <= finish; i++)
					{
						var fIdx = this.UniqueFaces[i];
						faceWS[fIdx] = HydraulicMesh.FaceComputes.WSEL(fIdx, cellWaterSurface, Tables, FaceWaterSurfaceMode.Adjusted);
					}
				}, 100);

				Parallel.SmartFor(this.UniqueFaces.Count, (start, finish) =>
				{
					for (var i = start; i <= finish; i++)
					{
						var fIdx = this.UniqueFaces[i];
						var face = this.Mesh.Faces[fIdx];
						var faceWS_fIdx = faceWS[fIdx];

						// A connected face gives both sides the average of the two cells, for
						// example A = 2 and B = 4 gives 3 on both sides. An unconnected face keeps
						// each cell's own value on its side.
						if (faceWS_fIdx.IsHydraulicallyConnected)
						{
							faceVars[fIdx].HydraulicConnection = HydraulicConnection.DownhillDeep;
							var wse = (cellVariable[face.cellA] + cellVariable[face.cellB]) / 2f;
							faceVars[fIdx].ValueA = wse;
							faceVars[fIdx].ValueB = wse;
						}
						else
						{
							faceVars[fIdx].HydraulicConnection = HydraulicConnection.None;
							faceVars[fIdx].ValueA = cellVariable[face.cellA];
							faceVars[fIdx].ValueB = cellVariable[face.cellB];
						}
					}
				}, 100);

				Parallel.SmartFor(this.UniqueFacePoints.Count, (start, finish) =>
				{
					for (var i = start; i <= finish; i++)
					{
						var fpIdx = this.UniqueFacePoints[i];
						// The facepoint value is built from the side values of the faces around
						// it, so the faceVars pass must be complete first.
						lFacepointValue[fpIdx] = HydraulicMesh.NodeComputes.WSEL_Global(fpIdx, faceVars);
					}
				}, 100);
			}
			else
			{
				Parallel.SmartFor(this.Mesh.FaceCount, (start, finish) =>
				{
					for (var fIdx = start; fIdx <= finish; fIdx++)
						faceWS[fIdx] = HydraulicMesh.FaceComputes.WSEL(fIdx, cellWaterSurface, Tables, FaceWaterSurfaceMode.Adjusted);
				}, 100);

				Parallel.SmartFor(this.Mesh.FaceCount, (start, finish) =>
				{
					for (var fIdx = start; fIdx <= finish; fIdx++)
					{
						var face = this.Mesh.Faces[fIdx];
						var faceWS_fIdx = faceWS[fIdx];

						if (faceWS_fIdx.IsHydraulicallyConnected)
						{
							faceVars[fIdx].HydraulicConnection = HydraulicConnection.DownhillDeep;
							var wse = (cellVariable[face.cellA] + cellVariable[face.cellB]) / 2f;
							faceVars[fIdx].ValueA = wse;
							faceVars[fIdx].ValueB = wse;
						}
						else
						{
							faceVars[fIdx].HydraulicConnection = HydraulicConnection.None;
							faceVars[fIdx].ValueA = cellVariable[face.cellA];
							faceVars[fIdx].ValueB = cellVariable[face.cellB];
						}
					}
				}, 100);

				Parallel.SmartFor(this.Mesh.FacePointCount, (start, finish) =>
				{
					for (var fpIdx = start; fpIdx <= finish; fpIdx++)
						lFacepointValue[fpIdx] = HydraulicMesh.NodeComputes.WSEL_Global(fpIdx, faceVars);
				}, 100);
			}
	}
	/// <summary>
	/// Face value is the mean of its two cells, and the facepoint value is the mean over its faces.
	/// For example, faces of 3, 5 and 7 give 5. A facepoint with no faces gives 0/0, which is NaN
	/// in float arithmetic.
	/// </summary>
	public void ComputeFacepointValues_NoHydraulicConnectivity(float[] cellVariable, ref float[] facePointValues)
	{
			var faceVars = new float[this.Mesh.FaceCount];
			Buffers.EnsureArraySize(ref facePointValues, this.Mesh.FacePointCount);
			var lFacepointValue = facePointValues;

			if (!this.UniqueFacePoints.IsNullOrEmpty() && !this.UniqueFaces.IsNullOrEmpty())
			{
				Parallel.SmartFor(this.UniqueFaces.Count, (start, finish) =>
				{
					for (var i = start; i <= finish; i++)
					{
						var fIdx = this.UniqueFaces[i];
						var face = this.Mesh.Faces[fIdx];
						faceVars[fIdx] = (cellVariable[face.cellA] + cellVariable[face.cellB]) / 2f;
					}
				}, 100);

				Parallel.SmartFor(this.UniqueFacePoints.Count, (start, finish) =>
				{
					for (var i = start; i <= finish; i++)
					{
						var fpIdx = this.UniqueFacePoints[i];
						var facepoint = this.Mesh.FacePoints[fpIdx];
						var sum = 0f;
						foreach (var fIdx in facepoint.Faces)
							sum += faceVars[fIdx];
						// Every face in facepoint.Faces is read here, so in the unique branch
						// UniqueFaces must cover all faces touching the unique facepoints; any
						// others are still zero.
						lFacepointValue[fpIdx] = sum / facepoint.Faces.Count;
					}
				}, 100);
			}
			else
			{
				Parallel.SmartFor(this.Mesh.FaceCount, (start, finish) =>
				{
					for (var fIdx = start; fIdx <= finish; fIdx++)
					{
						var face = this.Mesh.Faces[fIdx];
						faceVars[fIdx] = (cellVariable[face.cellA] + cellVariable[face.cellB]) / 2f;
					}
				}, 100);

				Parallel.SmartFor(this.Mesh.FacePointCount, (start, finish) =>
				{
					for (var fpIdx = start; fpIdx <= finish; fpIdx++)
					{
						var facepoint = this.Mesh.FacePoints[fpIdx];
						var sum = 0f;
						foreach (var fIdx in facepoint.Faces)
							sum += faceVars[fIdx];
						lFacepointValue[fpIdx] = sum / facepoint.Faces.Count;
					}
				}, 100);
			}
	}
	#endregion


	#region 8-stencil Interpolation
	/// <summary>
	/// Unlike the facepoint methods, this reads CellWaterSurfaces without an IsEmpty check, so the
	/// clip must supply a water surface for every cell index.
	/// </summary>
	public void Render2D_8Stencil(VectorMeshInputs inputs, VectorMeshOutputs outputs, MeshClip clip, RenderOptions renderOptions)
	{
		// Sanity check
		if (this.Cells.Count == 0)
			return;

		// Check
		var elevs = Tables.CellMinimumElevations;

		// Interpolate
		System.Threading.Tasks.Parallel.ForEach(this.Cells, slopedCell =>
		{
			var cIdx = slopedCell.CellIndex;

			// Check variable depth condition
			var ws = clip.CellWaterSurfaces.Span[cIdx];
			var elev = elevs[cIdx];
			if (ws <= elev + renderOptions.MinWSPlotTolerance)
				return;

			// Get local node inputs
			var cell = this.Mesh.Cells[cIdx];
			var faceCount = cell.Faces.Length;
			// Both buffers are sized to the cell's face count and filled in the cell's face order,
			// one value per face and one per facepoint.
			Span<Vector> faceResults = stackalloc Vector[faceCount];
			Span<Vector> facepointResults = stackalloc Vector[faceCount];
			inputs.GetLocalFaceValues(cIdx, faceResults);
			inputs.GetLocalFacepointValues(cIdx, facepointResults);

			// Interpolate triangles
			slopedCell.PaintCell_8Stencil(facepointResults, faceResults, clip.PixelDepths, outputs);
		});
	}
	#endregion


	#region Water Surface 8-stencil Interpolation
	/// <summary>
	/// Builds each cell's 8-stencil from facepoint water surfaces and face side values, then paints
	/// the result straight into output.
	/// </summary>
	public void Render2D_NodeDonatedWeights_WaterSurface(WaterSurfaceMeshInputs inputs, Memory<float> output, RenderOptions renderOptions, ParallelizationIntent intent = ParallelizationIntent.HeavyInternally)
	{
		// Slope data
		var cellWaterSurface = inputs.CellWaterSurfaces;
		var fpWSAccess = inputs.FacePointWaterSurfaces;

		// Sanity check
		if (this.Cells.Count == 0)
			return;

		// Check tables
		var elevs = Tables.CellMinimumElevations;

		// Interpolate
		if (intent == ParallelizationIntent.None)
			for (var i = 0; i < this.Cells.Count; i++)
				doWork(this.Cells[i]);
		else
			System.Threading.Tasks.Parallel.ForEach(this.Cells, doWork);


		// Private Implementation
		unsafe void doWork(SlopingCellMap slopedCell)
		{
			var cIdx = slopedCell.CellIndex;

			// Get local node inputs
			var cell = this.Mesh.Cells[cIdx];
			var cFPSpan = cell.Faces.Span;
			var mFaceSpan = this.Mesh.Faces;
			var mFPSpan = this.Mesh.FacePoints;

			// Get cell ws
			var cellWsSpan = cellWaterSurface.Span;
			var ws = cellWsSpan[cIdx];

			// Get cell elevation
			var elev = elevs[cIdx];

			// Check variable depth condition
			if (ws <= elev + renderOptions.MinWSPlotTolerance)
				return;

			// Get local node values
			var faceCount = cFPSpan.Length;
			// Layout: the first faceCount entries are facepoint values and the next faceCount are
			// face-side values. A four-face cell therefore fills indices 0 to 3 with facepoints
			// and 4 to 7 with faces, giving the eight stencil inputs.
			var localDataF = stackalloc float[faceCount * 2];
			for (var f = 0; f < faceCount; f++)
			{
				var localIdx = f;
				var globalFaceIdx = cFPSpan[f];
				// Each facepoint stores one water surface per adjacent face. The position of this
				// face within the facepoint's Faces list selects which of those values this cell
				// sees.
				var prevFpIdx = mFaceSpan[globalFaceIdx].GetFPPrev(cIdx);
				var fpSpan = fpWSAccess[prevFpIdx].Span;
				localDataF[localIdx] = fpSpan[mFPSpan[prevFpIdx].Faces.IndexOf(globalFaceIdx)];
			}
			var faceAccess = inputs.FaceWaterSurfaces.Span;
			for (var f = 0; f < faceCount; f++)
			{
				var globalFaceIdx = cFPSpan[f];
				var fv = faceAccess[globalFaceIdx];

				// The face stores one value per side, so a cell that is cellA reads ValueA and any
				// other cell reads ValueB.
				if (cIdx == mFaceSpan[globalFaceIdx].cellA)
					localDataF[faceCount + f] = fv.ValueA;
				else
					localDataF[faceCount + f] = fv.ValueB;
			}

			// Interpolate triangles
			if (faceCount == 4)
				slopedCell.PaintCell_8Stencil_4FaceAVX(localDataF, output.Span);
			else
				slopedCell.PaintCell_8Stencil(new Span<float>(localDataF, faceCount), new Span<float>(localDataF + faceCount, faceCount), output.Span);
		}
	}

	/// <summary>
	/// Time-series form of the method above: cell water surfaces, facepoint values and face values
	/// each hold one entry per timestep. output is indexed by pixel point index, and each entry
	/// holds one value per timestep.
	/// </summary>
	public void Render2D_NodeDonatedWeights_WaterSurface(WaterSurfaceMeshTimeSeriesInputs inputs, Memory<float>[] output, RenderOptions renderOptions, ParallelizationIntent intent = ParallelizationIntent.HeavyInternally)
	{
		// Slope data
		var cellWaterSurface = inputs.CellWaterSurfaces;
		var fpWSAccess = inputs.NodeWaterSurfaces;

		// Sanity check
		if (this.Cells.Count == 0)
			return;

		// Check tables
		var elevs = Tables.CellMinimumElevations;
		var tsCount = output[0].Length;



		// Interpolate
		if (intent == ParallelizationIntent.None)
			for (var cc = 0; cc < this.Cells.Count; cc++)
				doWork(cc);
		else
			System.Threading.Tasks.Parallel.For(0, this.Cells.Count, cc => doWork(cc));

		// Private implementation
		unsafe void doWork(int localCIdx)
		{
			// Get slope cell
			var slopedCell = this.Cells[localCIdx];
			var globalCIdx = slopedCell.CellIndex;

			// Get mesh cell
			var cell = this.Mesh.Cells[globalCIdx];
			var cFPSpan = cell.Faces.Span;
			var includedPRanges = slopedCell.PixelRanges.Span;

			// Get mesh attributes
			var mFaceSpan = this.Mesh.Faces;
			var mFPSpan = this.Mesh.FacePoints;

			// Get cell ws and elevation
			var cellWsSpan = cellWaterSurface[globalCIdx].Span;
			var elev = elevs[globalCIdx];

			// For saving intermediate output
			var localOutput = new float[slopedCell.HighestPointIndex + 1];

			// Get local node values
			var faceCount = cFPSpan.Length;
			var localDataF = stackalloc float[faceCount * 2];
			var H = cellWsSpan.Length;
			for (var h = 0; h < H; h++)
			{
				var ws = cellWsSpan[h];

				// Check variable depth condition
				if (ws <= elev + renderOptions.MinWSPlotTolerance)
					continue;

				for (var f = 0; f < faceCount; f++)
				{
					var localFaceIdx = f;
					var globalFaceIdx = cFPSpan[f];
					var fpGlobalIdx = mFaceSpan[globalFaceIdx].GetFPPrev(globalCIdx);
					var fpSpan = fpWSAccess[fpGlobalIdx].Span;

					var fp = this.Mesh.FacePoints[fpGlobalIdx];
					var SF = fp.Faces.Count;
					var fpFaceIdx = mFPSpan[fpGlobalIdx].Faces.IndexOf(globalFaceIdx);

					// Skip over timeslice SF spots, then choose the SF position as prescribe by our face indexing
					var idx = SF * h + fpFaceIdx;
					localDataF[localFaceIdx] = fpSpan[idx];
				}

				// Get local node values
				for (var f = 0; f < faceCount; f++)
				{
					var globalFaceIdx = cFPSpan[f];
					var fv = inputs.FaceWaterSurfaces[globalFaceIdx].Span[h];
					if (globalCIdx == mFaceSpan[globalFaceIdx].cellA)
						localDataF[faceCount + f] = fv.ValueA;
					else
						localDataF[faceCount + f] = fv.ValueB;
				}

				// Interpolate triangles
				if (faceCount == 4)
					slopedCell.PaintCell_8Stencil_4FaceAVX(localDataF, localOutput);
				else
					slopedCell.PaintCell_8Stencil(new(localDataF, faceCount), new(localDataF + faceCount, faceCount), localOutput);

				// Save intermediate results to output times series
				foreach (var prange in includedPRanges)
					for (var p = prange.QueryStartIndex; p <= prange.QueryEndIndex; p++)
						output[p].Span[h] = localOutput[p];
			}
		}
	}
	#endregion
}
