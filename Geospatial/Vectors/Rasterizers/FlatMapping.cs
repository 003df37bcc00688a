/*
 * Records which raster cells a feature covers and writes values into flat per-cell buffers.
 * PointRange describes a run of consecutive cell indices plus where that run begins in a packed
 * local array, and its two builders make runs from a sorted index list or from row scanlines.
 * StorageAreaMapPoint groups such runs under an ID, XSISMap collects per-cell Z, M and normal
 * values, and FlatCellMap paints one value at each of its listed buffer indices, optionally only
 * where a clip depth is positive.
 */
using System;
using System.Buffers;
using System.Collections.Generic;
using System.Diagnostics;
using Geospatial.GIS.CellMaps;
using Geospatial.Rasters;
using Utility;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.Vectors.Rasterizers;

/// <summary>
/// Both query indices are inclusive cell indices; LocalStartIndex is where the run's first cell
/// sits when all runs are packed end to end.
/// </summary>
public struct PointRange {
	public readonly int QueryStartIndex;
	public readonly int QueryEndIndex;
	public readonly int LocalStartIndex;
	public int Count => (QueryEndIndex - QueryStartIndex)+1;

	public PointRange(int queryStart, int queryEnd, int localStart) {
		QueryStartIndex = queryStart;
		QueryEndIndex = queryEnd;
		LocalStartIndex = localStart;
	}

	/// <summary>
	/// Needs a non-empty ascending list, since element 0 is read unguarded. Example [3,4,5,9,10]:
	/// runs start at list positions 0 and 3, giving (3,5,local 0) and (9,10,local 3). A repeated
	/// value is not prev+1, so it starts a new run.
	/// </summary>
	public static PointRange[] ComputeRanges(IList<int> sortedPixels) {
		List<int> valueSpans = new List<int>();
		int prev = sortedPixels[0];
		valueSpans.Add(0);
		for(int i = 1; i < sortedPixels.Count; i++) {
			int pixel = sortedPixels[i];
			if(pixel == prev+1) {
				prev++;
			} else {
				valueSpans.Add(i);
				prev = pixel;
			}
		}

		PointRange[] ranges = new PointRange[valueSpans.Count];
		int outputOffset = 0;
		for(int i = 0; i < valueSpans.Count; i++) {
			int start = sortedPixels[valueSpans[i]];
			int end = 0;
			if(i < valueSpans.Count-1) {
				// A run ends at the element just before the next run's first element.
				end = sortedPixels[valueSpans[i+1]-1];
			} else {
				end = sortedPixels[sortedPixels.Count-1];
			}
			ranges[i] = new PointRange(start, end, outputOffset);
			outputOffset += (end - start)+1;
		}
		return ranges;
	}

	public static PointRange[] ComputeRangesFromRowScanlines(List<PixelRange> pixelRanges, RasterDefinition rdef) {
		PointRange[] ranges = new PointRange[pixelRanges.Count];
		int outputOffset = 0;
		for(int i = 0; i < pixelRanges.Count; i++) {
			PixelRange r = pixelRanges[i];
			// Only the UpperLeft and UpperRight corners are read, so each range contributes the
			// span of its top row.
			int start = rdef.CellIndex(r.UpperLeft);
			int end = rdef.CellIndex(r.UpperRight);

			ranges[i] = new PointRange(start, end, outputOffset);
			outputOffset += (end - start)+1;
		}

		return ranges;
	}
}

[DebuggerDisplay("SA {ID}: {TotalPointCount} points")]
public class StorageAreaMapPoint {
	public int ID;
	public readonly Memory<PointRange> PixelRanges;
	/// <summary>
	/// Recomputed on every read by summing each run's inclusive Count.
	/// </summary>
	public int TotalPointCount {
		get {
			int sum = 0;
			var t = PixelRanges.Span;
			for(int pi = 0; pi < t.Length; pi++) {
				sum += t[pi].Count;
			}
			return sum;
		}
	}
	public StorageAreaMapPoint(int id, Memory<PointRange> mapPoints) {
		ID = id;
		PixelRanges = mapPoints;
	}
}

[DebuggerDisplay("XSIS {ID}: {MapPoints.Count} points")]
public class XSISMap {
	public int ID;
	public List<XSISMapPoint> MapPoints;
	public XSISMap(int ID) {
		this.ID = ID;
		MapPoints = new List<XSISMapPoint>();
	}
	public XSISMap(int ID, int startingSize) {
		this.ID = ID;
		MapPoints = new List<XSISMapPoint>(startingSize);
	}
	public void Add(int index, float z, float m, float streamNX, float streamNY) {
		MapPoints.Add(new XSISMapPoint(index, z, m, streamNX, streamNY));
	}
	public void Add(int index, float z, float m) {
		MapPoints.Add(new XSISMapPoint(index, z, m, 0, 0));
	}
}

[DebuggerDisplay("Map Point {Index}: Z={Z}, M={M}")]
public struct XSISMapPoint {
	public int Index;
	public float Z;
	public float M;
	public float StreamNX;
	public float StreamNY;

	public XSISMapPoint(int index, float z, float m, float streamNX, float streamNY) {
		Index = index;
		Z = z;
		M = m;
		StreamNX = streamNX;
		StreamNY = streamNY;
	}
}

[DebuggerDisplay("Cell {Index}: {PointIndexes.Count} points")]
public class FlatCellMap {
	public int Index;
	public IList<int> PointIndexes { get; set; }

	/// <summary>
	/// Alias for PointIndexes, the same list.
	/// </summary>
	public IList<int> MapPoints => PointIndexes;
	public FlatCellMap(int cellIndex) {
		Index = cellIndex;
		PointIndexes = new CompactList<int>();
	}

	public FlatCellMap(int cellIndex, IList<int> points) {
		Index = cellIndex;
		PointIndexes = points;
	}

	/// <summary>
	/// An empty clip memory disables clipping; otherwise a cell is written only when its depth, at
	/// the same index as the output, is above zero, which also skips NaN depths.
	/// </summary>
	public void SimplePaint<T>(T value, Memory<T> output, Memory<float> clipPixelDepth) {
		Span<T> span = output.Span;
		if(clipPixelDepth.IsEmpty) {
			for(int j = 0; j < PointIndexes.Count; j++) {
				span[PointIndexes[j]] = value;
			}
			return;
		}
		Span<float> pdepths = clipPixelDepth.Span;
		for(int j = 0; j < PointIndexes.Count; j++) {
			int loc = PointIndexes[j];
			if(pdepths[loc] > 0) {
				span[loc] = value;
			}
		}
	}

	public void SimplePaint(Vector value, VectorMeshOutputs outputs, Memory<float> clipPixelDepths) {
		Span<float> outputVx = outputs.OutputVx.Span;
		Span<float> outputVy = outputs.OutputVy.Span;
		Span<float> outputMagnitude = outputs.OutputMagnitude.Span;
		Span<float> pdepths = clipPixelDepths.Span;
		bool withClipping = !clipPixelDepths.IsEmpty;

		float vx = (float)value.X;
		float vy = (float)value.Y;
		// Magnitude is the Euclidean length, so a vector (3, 4) writes 3, 4 and 5.
		float vm = (float)Math.Sqrt((value.X * value.X) + (value.Y * value.Y));

		for(int j = 0; j < MapPoints.Count; j++) {
			int point = MapPoints[j];
			if(withClipping && !(pdepths[point] > 0)) continue;
			outputVx[point] = vx;
			outputVy[point] = vy;
			outputMagnitude[point] = vm;
		}
	}
}
