/*
 * Paints one mesh cell's pixels in an output buffer from values at the cell's facepoints and
 * faces, using precomputed per-pixel stencil weights. A SlopingCellMap lists the cell's pixels as
 * ranges with inclusive query start and end indices into the output, plus a local start index into
 * FullStencilWeights. In that weight buffer each pixel owns 2n floats: n facepoint weights
 * followed by n face weights. Each pixel's value is the dot product of those weights with the
 * local values, computed in scalar loops or, for four-sided stencils, with SSE4.1 or AVX
 * intrinsics. Several methods take a depth buffer and leave pixels whose depth is not above zero
 * unchanged.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Intrinsics;
using System.Runtime.Intrinsics.X86;

using Geospatial.Vectors.GridCells;
using Geospatial.Vectors.Meshes;

using Microsoft.Extensions.Logging;

using Utility.Geometry;

namespace Geospatial.Vectors.Rasterizers
{
	/// <summary>
	/// Pairs a pixel index with facepoint and velocity weight buffers; the constructor stores its
	/// face weights as VelocityWeights.
	/// </summary>
	public struct SlopingCellPoint
	{
		public int Index;
		public Memory<float> FacePointWeights;
		public Memory<float> VelocityWeights;

		public SlopingCellPoint(int pxIdx, Memory<float> fpWeights, Memory<float> faceWeights)
		{
			Index = pxIdx;
			FacePointWeights = fpWeights;
			VelocityWeights = faceWeights;
		}
	}

	/// <summary>
	/// Represents a cell's worth of sub-grid pixel data for some visualization.
	/// Consists of a set of points, and maps to a set of weights for applying a calculation of a set of values.
	/// </summary>
	[DebuggerDisplay("Cell {CellIndex}: {TotalPointCount} points")]
	public struct SlopingCellMap
	{
		public static int PaintPixelsPerThread = 256;

		/// <summary>
		/// Indicates the ranges of pixels that are to be painted.
		/// </summary>
		public readonly Memory<PointRange> PixelRanges;
		public readonly int CellIndex;

		/// <summary>
		/// Sums the Count of each range; an empty range list gives 0.
		/// </summary>
		public int TotalPointCount
		{
			get
			{
				int count = 0;
				var ranges = PixelRanges.Span;
				for (int i = 0; i < ranges.Length; ++i)
				{
					count += ranges[i].Count;
				}
				return count;
			}
		}

		/// <summary>
		/// Largest inclusive QueryEndIndex over all ranges; starting from 0 means an empty map also
		/// reports 0.
		/// </summary>
		public int HighestPointIndex
		{
			get
			{
				int max = 0;
				var ranges = PixelRanges.Span;
				for (int i = 0; i < ranges.Length; ++i)
				{
					max = Math.Max(max, ranges[i].QueryEndIndex);
				}
				return max;
			}
		}

		/// <summary>
		/// Per-pixel stencil weights in local pixel order; a range's first pixel starts at
		/// LocalStartIndex times the full stencil length.
		/// </summary>
		public readonly Memory<float> FullStencilWeights;

		public SlopingCellMap(int cellIndex, Memory<PointRange> cellPoints, Memory<float> fullStencilWeights)
		{
			CellIndex = cellIndex;
			PixelRanges = cellPoints;
			FullStencilWeights = fullStencilWeights;
		}


		/// <summary>
		/// Builds a map with a single PointRange over the given weights.
		/// </summary>
		public static SlopingCellMap SinglePoint(int cIdx, Memory<float> stencilWeights)
		{
			return new SlopingCellMap(cIdx, new PointRange[] { new PointRange(0,0,0) }, stencilWeights);
		}

		/// <summary>
		/// Set all points in the cell map to a single value.
		/// </summary>
		public void SimplePaint(float value, Memory<float> output, Memory<float> clipPixelDepth)
		{
			var pixels = PixelRanges.Span;
			Span<float> outputSpan = output.Span;
			// Without a depth buffer, each range is filled through Slice and Fill over Count
			// entries from QueryStartIndex.
			if (clipPixelDepth.IsEmpty)
			{
				for (int i = 0; i < pixels.Length; i++)
				{
					var px = pixels[i];
					var slice = outputSpan.Slice(px.QueryStartIndex, px.Count);
					slice.Fill(value);
				}
			}
			else
			{
				var depthSpan = clipPixelDepth.Span;
				for (int i = 0, c = pixels.Length; i < c; i++)
				{
					var px = pixels[i];
					for (int j = px.QueryStartIndex, ce = px.QueryEndIndex; j <= ce; j++)
					{
						// Written as !(d > 0) so that NaN depths are skipped along with zero and
						// negative ones.
						if (!(depthSpan[j] > 0)) { continue; }
						outputSpan[j] = value;
					}
				}
			}
		}

		/// <summary>
		/// Paints from the values at the cell's facepoints alone (slot i the facepoint before face
		/// i). Face i runs from facepoint i to facepoint i + 1, so its midpoint takes their mean and
		/// the full stencil is applied. With a depth buffer, pixels whose depth is not above 0 are
		/// left as they are.
		/// </summary>
		public void PaintByFacepoints(float[] fpLocalValues, float[] output, Memory<float> clipPixelDepths) =>
			PaintByFacepoints(Array.ConvertAll(fpLocalValues, v => (double)v), clipPixelDepths, (px, v) => output[px] = (float)v);

		/// <summary>Vector form of <see cref="PaintByFacepoints(float[], float[], Memory{float})"/>, a component at a time.</summary>
		public void PaintByFacepoints(Vector[] fpLocalValues, Vector[] output, Memory<float> clipPixelDepths)
		{
			// The X pass writes a new Vector with Y set to 0, and the Y pass then keeps that X, so
			// swapping the passes would lose the Y values. Masked pixels are skipped by both
			// passes and keep their earlier vectors.
			PaintByFacepoints(Array.ConvertAll(fpLocalValues, v => v.X), clipPixelDepths, (px, x) => output[px] = new Vector(x, 0));
			PaintByFacepoints(Array.ConvertAll(fpLocalValues, v => v.Y), clipPixelDepths, (px, y) => output[px] = new Vector(output[px].X, y));
		}

		private void PaintByFacepoints(double[] fpLocalValues, Memory<float> clipPixelDepths, Action<int, double> paint)
		{
			var n = fpLocalValues.Length;
			var weights = FullStencilWeights.Span;
			var depths = clipPixelDepths.Span;
			foreach (var pxRange in PixelRanges.Span)
			{
				// Weights advance by 2n per pixel. Example with n = 4: face 3's midpoint value is
				// the mean of facepoints 3 and 0 through the modulo, weighted by weights[weightPos
				// + 7].
				var weightPos = pxRange.LocalStartIndex * 2 * n;
				for (int px = pxRange.QueryStartIndex; px <= pxRange.QueryEndIndex; px++, weightPos += 2 * n)
				{
					// An empty depth buffer paints every pixel.
					if (!depths.IsEmpty && !(depths[px] > 0)) { continue; }
					double sum = 0;
					for (int q = 0; q < n; q++)
						sum += fpLocalValues[q] * weights[weightPos + q]
							+ 0.5 * (fpLocalValues[q] + fpLocalValues[(q + 1) % n]) * weights[weightPos + n + q];
					paint(px, sum);
				}
			}
		}

		public void PaintCell_8Stencil(Span<float> fpLocalValues, Span<float> fLocalValues, Span<float> output)
		{
			// The face count sets n, and fpLocalValues must hold at least that many entries. This
			// overload has no depth mask and writes every pixel in each range.
			var halfStencilLength = fLocalValues.Length;
			var fullStencilLength = halfStencilLength * 2;

			var ranges = PixelRanges.Span;
			var weights = FullStencilWeights.Span;
			for (int i = 0; i < ranges.Length; i++)
			{
				var pxRange = ranges[i];
				var weightPos = pxRange.LocalStartIndex * fullStencilLength;
				for (int px = pxRange.QueryStartIndex; px <= pxRange.QueryEndIndex; px++)
				{
					var dotProduct = 0f;
					for (int q = 0; q < halfStencilLength; q++)
					{
						dotProduct += fpLocalValues[q] * weights[weightPos + q];
					}

					for (int q = 0; q < halfStencilLength; q++)
					{
						dotProduct += fLocalValues[q] * weights[weightPos + halfStencilLength + q];
					}

					output[px] = dotProduct;
					weightPos += fullStencilLength;
				}
			}
		}

		/// <summary>
		/// Fixed at four facepoints and four faces: each pointer must address four floats and each
		/// pixel has eight weights. Sse41.DotProduct needs SSE4.1 support.
		/// </summary>
		public unsafe void PaintCell_8Stencil_4FaceSSE(float* fpLocalValues, float* fLocalValues, Memory<float> output)
        {
			var outputSpan = output.Span;
			var ranges = PixelRanges.Span;

			var weights = FullStencilWeights.Span;
			fixed (float* weightsPtr = &FullStencilWeights.Span.GetPinnableReference())
			{
				for (int i = 0; i < ranges.Length; i++)
				{
					var pxRange = ranges[i];
					var weightPos = pxRange.LocalStartIndex * 8;
					for (int px = pxRange.QueryStartIndex; px <= pxRange.QueryEndIndex; px++)
					{
						var cellWeights = Sse.LoadVector128(weightsPtr + weightPos);
						Vector128<float> fplv = Sse.LoadVector128(fpLocalValues);
						// Mask 0xFF multiplies all four lanes and broadcasts the sum to every
						// lane, so ToScalar reads the full dot product.
						var dp0 = Sse41.DotProduct(cellWeights, fplv, 0xFF);
						var dpValue = dp0.ToScalar();

						Vector128<float> flv = Sse.LoadVector128(fLocalValues);
						cellWeights = Sse.LoadVector128(weightsPtr + weightPos+4);
						var dp1 = Sse41.DotProduct(cellWeights, flv, 0xFF);
						dpValue += dp1.ToScalar();

						outputSpan[px] = dpValue;
						weightPos += 8;
					}
				}
			}
		}
		/// <summary>
		/// fpThenFaceLocalValues must point at eight floats, four facepoint values then four face
		/// values, matching the weight order.
		/// </summary>
		public unsafe void PaintCell_8Stencil_4FaceAVX(float* fpThenFaceLocalValues, Span<float> output)
		{
			var ranges = PixelRanges.Span;

			var weights = FullStencilWeights.Span;
			// Scratch space for storing the vector result, reused for every pixel.
			float* dpResult = stackalloc float[8];
			fixed (float* weightsPtr = &FullStencilWeights.Span.GetPinnableReference())
			{
				// we have concatenated the face point values, then face values, into 8-float chunks so we can load 'em all
				// at once.
				for (int i = 0; i < ranges.Length; i++)
				{
					var pxRange = ranges[i];
					var weightPos = pxRange.LocalStartIndex * 8;
					for (int px = pxRange.QueryStartIndex, end = pxRange.QueryEndIndex; px <= end; px++)
					{
						// load 8 floats for the cell weights.
						var weights2 = Avx.LoadVector256(weightsPtr + weightPos);

						// local point values are in form { fpLocalValues, fLocalValues}
						var localVals = Avx.LoadVector256(fpThenFaceLocalValues);
						// The 256-bit DotProduct works per 128-bit half: elements 0 to 3 get the
						// facepoint dot product and elements 4 to 7 the face one, so the pixel
						// value is element 0 plus element 4.
						var dps = Avx.DotProduct(weights2, localVals, 0xFF);

						Avx.Store(dpResult, dps);
						output[px] = dpResult[0] + dpResult[4];
						weightPos += 8;
					}
				}
			}
		}

		public void PaintCell_8Stencil(Span<Vector> fpLocalValues, Span<Vector> fLocalValues, Memory<float> clipPixelDepths, VectorMeshOutputs outputs)
		{
			var halfStencilLength = fLocalValues.Length;
			var fullStencilLength = halfStencilLength * 2;

			var ranges = PixelRanges.Span;
			var weights = FullStencilWeights.Span;
			var depthSpan = clipPixelDepths.Span;
			var voutSpan = outputs.OutputVx.Span;
			var houtSpan = outputs.OutputVy.Span;
			var magnitudeSpan = outputs.OutputMagnitude.Span;
			for (int i = 0; i < ranges.Length; i++)
			{
				var pxRange = ranges[i];
				var localStart = pxRange.LocalStartIndex * fullStencilLength;
				for (int px = pxRange.QueryStartIndex; px <= pxRange.QueryEndIndex; px++)
				{
					// depthSpan is read unconditionally, so the depth buffer must be non-empty and
					// cover every pixel index in the ranges.
					if (depthSpan[px] <= 0) { continue; }

					// The slice offset matches the running-position layout of the other painters:
					// pixel k of the range starts k full stencils past the range's local start.
					var cellWeights=weights.Slice(localStart+(px-pxRange.QueryStartIndex)*fullStencilLength,fullStencilLength);

					// Both components accumulate in double and are narrowed to float only when
					// written.
					double dx = 0, dy = 0;
					for (int q = 0; q < halfStencilLength; q++)
					{
						var fpVel = fpLocalValues[q];
						dx += fpVel.X * cellWeights[q];
						dy += fpVel.Y * cellWeights[q];
					}

					for (int q = 0; q < halfStencilLength; q++)
					{
						var fVel = fLocalValues[q];
						dx += fVel.X * cellWeights[halfStencilLength + q];
						dy += fVel.Y * cellWeights[halfStencilLength + q];
					}

					voutSpan[px] = (float)dx;
					houtSpan[px] = (float)dy;
					// Magnitude is the Euclidean length; e.g. dx of 3 and dy of 4 give 5.
					magnitudeSpan[px] = (float)Math.Sqrt(dx*dx + dy*dy);
				}
			}
		}
	}
}
