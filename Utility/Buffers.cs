/*
 * Array and span helpers for numeric buffers. They cover sizing and filling arrays, conditional
 * replacement, type conversion, equality checks, min/max search, arithmetic that skips a no-data
 * sentinel, clamping, mantissa truncation, interpolation, square roots, vector magnitudes and
 * floor clipping. Many numeric routines check Avx.IsSupported (or Avx2) and then run a 256-bit or
 * 128-bit intrinsic loop over pinned pointers; without that support they use a plain loop, and
 * several also use the plain loop below a size threshold. The vector loops handle whole blocks of
 * 8 floats or 4 doubles, and a scalar loop finishes the leftover tail. Methods given a no-data
 * value treat matching elements specially, mostly leaving them alone or writing the sentinel, and
 * there are no fields, so nothing is shared between calls.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Numerics;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Runtime.Intrinsics;
using System.Runtime.Intrinsics.X86;
using Utility.Extensions;

namespace Utility
{
	public static partial class Buffers
	{
		/// <summary>
		/// Replaces a with a new default-filled array when a is null or its length differs from
		/// count; an array of the right length keeps its contents. For example, a 10-element array
		/// with count 10 is left as is, while count 12 gives a fresh array of 12 default values.
		/// </summary>
		public static void EnsureArraySize<T>(ref T[] a, int count)
		{
			if (a == null || a.Length != count)
			{
				a = new T[count];
			}
		}
		/// <summary>
		/// Same rule in two dimensions: dimension 0 must equal height and dimension 1 must equal
		/// width, otherwise a new default-filled height by width array replaces a.
		/// </summary>
		public static void EnsureArraySize<T>(ref T[,] a, int height, int width)
		{
			if (a == null || a.GetLength(0) != height || a.GetLength(1) != width)
			{
				a = new T[height, width];
			}
		}
		//Fills array a with with value v
		public static void ArraySetAll<T>(ref T[] a, T v, int count)
			where T : struct
		{
			// Resizing first means a may be swapped for a new array of count elements before the
			// fill, so callers see the result through the ref parameter.
			EnsureArraySize(ref a, count);
			IListExtensions.Fill(a, v);
		}
		/// <summary>
		/// Resizes a to count, then sets every element to v through Span.Fill.
		/// </summary>
		public static void ArraySetAllVB<T>(ref T[] a, T v, int count)
			where T : struct
		{
			EnsureArraySize(ref a, count);
			ArraySetAllVB(a, v);
		}
		/// <summary>
		/// Overwrites every element of the existing array with v without resizing it.
		/// </summary>
		public static void ArraySetAllVB<T>(T[] a, T v)
			where T : struct
		{
			a.AsSpan().Fill(v);
		}
		//if inBuffer==matchValue then outBuffer =outValue
		public static void ArraySetIfEqual<T, K>(Memory<T> inBuffer, T matchValue, Memory<K> outBuffer, K outValue)
			where T : unmanaged, IEquatable<T>
			where K : unmanaged, IEquatable<K>
		{
			var bufferA = inBuffer.Span;
			var bufferB = outBuffer.Span;

			// The loop runs over inBuffer's length, so outBuffer must be at least that long;
			// positions whose input does not match keep their old output value.
			for (int i = 0; i < bufferA.Length; i++)
			{
				if (bufferA[i].Equals(matchValue))
				{
					bufferB[i] = outValue;
				}
			}
		}
		//if inBuffer!=matchValue then outBuffer =outValue
		public static void ArraySetIfNotEqual<T, K>(Memory<T> inBuffer, T matchValue, Memory<K> outBuffer, K outValue)
			where T : unmanaged, IEquatable<T>
			where K : unmanaged, IEquatable<K>
		{
			var bufferA = inBuffer.Span;
			var bufferB = outBuffer.Span;

			// Mirror of ArraySetIfEqual: every input that differs from matchValue gets outValue,
			// and matching positions are untouched. For example, inBuffer {1,0,2} with matchValue
			// 0 and outValue 9 makes outBuffer {9, unchanged, 9}.
			for (int i = 0; i < bufferA.Length; i++)
			{
				if (!bufferA[i].Equals(matchValue))
				{
					bufferB[i] = outValue;
				}
			}
		}

		//This only works for 4 byte objects, over 200x faster though
		private static unsafe void ArraySetIfEqual_AVX2_4Byte<T, K>(Span<T> inBuffer, T matchValue, Span<K> outBuffer, K outValue)
			where T : unmanaged, IEquatable<T>
			where K : unmanaged, IEquatable<K>
		{
			// In the vector path both element types are read as 32-bit ints, so the comparison
			// there is bitwise: for floats, 0.0 and -0.0 do not match, while a NaN matches a NaN
			// with identical bits.
			int tsize = sizeof(T);
			int ksize = sizeof(K);
			if (tsize!=4||ksize!=4)
			{
				throw new ArgumentException("Input arguments must currently be 4-byte values (float, int).");
			}
			if (inBuffer.Length != outBuffer.Length) { throw new ArgumentException(); }
			int length = inBuffer.Length;

			//if the array is really small skip the unsafe/sim stuff
			if (length < 1024)
			{
				// Below 1024 elements this plain Equals loop runs instead, so the bitwise rule
				// applies only to longer buffers.
				for (int i = 0; i < length; i++)
				{
					if(inBuffer[i].Equals(matchValue))
					{
						outBuffer[i] = outValue;
					}
				}
				return;
			}

			unsafe
			{
				// Pinning keeps the garbage collector from moving either buffer while raw pointers
				// into them are in use.
				fixed (T* inBufPtr = &inBuffer.GetPinnableReference())
				fixed (K* outBufPtr = &outBuffer.GetPinnableReference())
				{
					int* pinBuffer = (int*)inBufPtr;
					int* poutBuffer = (int*)outBufPtr;

					// 32 bytes per 256-bit vector divided by 4 bytes per element gives 8 lanes.
					int vectorSize = (256 / 8) / tsize;
					T* pfill = &matchValue;
					// The bits of matchValue are read as an int and written into all eight slots
					// of the stackalloc scratch area, which is loaded as a vector and then reused
					// the same way for outValue.
					int intFill = *(int*)pfill;
					K* poutFill = &outValue;
					int intOutFill = *(int*)poutFill;
					int* intFillPtr = stackalloc int[vectorSize];
					for (int i = 0; i < vectorSize; i++)
					{
						intFillPtr[i] = intFill;
					}
					Vector256<int> intFillVect = System.Runtime.Intrinsics.X86.Avx.LoadVector256(intFillPtr);
					for (int i = 0; i < vectorSize; i++)
					{
						intFillPtr[i] = intOutFill;
					}
					Vector256<int> intOutFill256 = Avx.LoadVector256(intFillPtr);

					// iterations counts full 8-lane blocks; for example, 1030 elements give 128
					// blocks covering indices 0-1023.
					int iterations = length / vectorSize;
					for (int i = 0; i < iterations; i++)
					{
						int offset = i * vectorSize;
						Vector256<int> rawData = Avx.LoadVector256(pinBuffer + offset);
						// CompareEqual sets a lane to all ones where the bits match, and MaskStore
						// writes outValue only into those lanes, so other output lanes keep their
						// old values.
						Vector256<int> compare = Avx2.CompareEqual(rawData, intFillVect);
						Avx2.MaskStore(poutBuffer + offset, compare, intOutFill256);
					}
					// The scalar tail starts one block before the end of the vector part, so for
					// 1030 elements it covers 1016-1029, and indices 1016-1023 are checked a
					// second time with Equals.
					for (int i = (iterations - 1) * vectorSize; i < length; i++)
					{
						if (inBuffer[i].Equals(matchValue))
						{
							outBuffer[i] = outValue;
						}
					}
				}
			}
		}
		//Fills 2D array a with with value. v
		public static void ArraySetAll<T>(T[,] a, T v)
			where T : struct
		{
			// Rows and columns come from the array's own dimensions, so there is no resizing and
			// every cell is set to v.
			for (int r = 0; r < a.GetLength(0); r++)
			{
				for (int c = 0; c < a.GetLength(1); c++)
				{
					a[r, c] = v;
				}
			}
		}
		//Copies values between two buffers. Destination must be same size or smaller than source. Uses unsafe buffer to avoid marshaling.
		public static void ArrayCopyUnsafe<TFrom, TTo>(Memory<TFrom> source, Memory<TTo> dest)
			where TFrom : unmanaged
			where TTo : unmanaged
		{
			// Delegates to the Span overload; bytes are copied without conversion, so for example
			// int bits become float bits, not float values.
			ArrayCopyUnsafe(source.Span, dest.Span);
		}
		//Copies values between two buffers. Destination must be same size or smaller than source. Uses unsafe buffer to avoid marshaling.
		public static unsafe void ArrayCopyUnsafe<TFrom, TTo>(Span<TFrom> source, Span<TTo> dest)
			where TFrom : unmanaged
			where TTo : unmanaged
		{
			// The byte count comes from the source, limited to what the destination can hold.
			// Bytes are copied raw, with
			// no type conversion.
			int byteCount = source.Length * Marshal.SizeOf<TFrom>();
			int destBytes = dest.Length * Marshal.SizeOf<TTo>();
			byteCount = Math.Min(byteCount, destBytes);

			fixed (TFrom* pointerFrom = &source.GetPinnableReference())
			fixed (TTo* pointerTo = &dest.GetPinnableReference())
			{
				// MemoryCopy gets the destination size as its limit and byteCount as the amount.
				// For example, 10 ints (40 bytes) copied into 4 doubles (32 bytes) copies 32
				// bytes, filling the doubles with the raw bits of the first 8 ints.
				Buffer.MemoryCopy(pointerFrom, pointerTo, destBytes, byteCount);
			}
		}

		//This will choose avx automatically, if it's unavailable it falls back to a serial loop
		public static void ConvertAll(Memory<int> from, Memory<float> to)
		{
			// Both routes walk the length of from, so to must be at least as long; the AVX route
			// still uses a scalar loop for fewer than 1024 elements.
			if (System.Runtime.Intrinsics.X86.Avx.IsSupported)
			{
				ArrayConvertAllSIMD_AVX(from, to);
			}
			else
			{
				Span<int> spanFrom = from.Span;
				Span<float> spanTo = to.Span;
				int length = spanFrom.Length;
				for (int i = 0; i < length; i++)
				{
					spanTo[i] = spanFrom[i];
				}
			}
		}
		public static void ConvertAll(Memory<float> from, Memory<double> to)
		{
			// Widening float to double is exact, so either route gives the same values.
			if (System.Runtime.Intrinsics.X86.Avx.IsSupported)
			{
				ArrayConvertAllSIMD_AVX(from, to);
			}
			else
			{
				Span<float> spanFrom = from.Span;
				Span<double> spanTo = to.Span;
				int length = spanFrom.Length;
				for (int i = 0; i < length; i++)
				{
					spanTo[i] = spanFrom[i];
				}
			}
		}
		public static void ConvertAll(Memory<double> from, Memory<float> to)
		{
			// The cast to float rounds each double to the nearest float.
			if (System.Runtime.Intrinsics.X86.Avx.IsSupported)
			{
				ArrayConvertAllSIMD_AVX(from, to);
			}
			else
			{
				Span<double> spanFrom = from.Span;
				Span<float> spanTo = to.Span;
				int length = spanFrom.Length;
				for (int i = 0; i < length; i++)
				{
					spanTo[i] = (float)spanFrom[i];
				}
			}
		}
		/// <summary>
		/// Converts ints to floats eight at a time with ConvertToVector256Single. Ints larger than
		/// 2^24 in magnitude can round; for example, 16777217 becomes 16777216.
		/// </summary>
		private static unsafe void ArrayConvertAllSIMD_AVX(Memory<int> fromBuffer, Memory<float> toBuffer)
		{
			var spFrom = fromBuffer.Span;
			var spTo = toBuffer.Span;
			int length = spFrom.Length;

			//4 is size of int (32bit)
			int byteCount = length * 4;

			//if the array is really small skip the unsafe/sim stuff
			if (length < 1024)
			{
				for (int i = 0; i < length; i++)
				{
					spTo[i] = spFrom[i];
				}
				return;
			}

			//32 is size of Vector256
			int iterations = byteCount / (32);
			// byteCount / 32 equals length / 8, the number of full 8-int blocks.
			fixed (int* pinFrom = &spFrom.GetPinnableReference())
			fixed (float* pinTo = &spTo.GetPinnableReference())
			{
				for (int i = 0; i < iterations; i++)
				{
					int localIndex = i * 8;
					var vectorRaw = System.Runtime.Intrinsics.X86.Avx.LoadVector256(pinFrom + localIndex);
					var vectorConvert = Avx.ConvertToVector256Single(vectorRaw);
					Avx.Store(pinTo + localIndex, vectorConvert);
				}
				// The tail starts one block early, converting the last full block again before the
				// remaining 0-7 elements; the 1024-element minimum keeps this start at zero or
				// above.
				for (int i = ((iterations - 1) * 8); i < length; i++)
				{
					spTo[i] = pinFrom[i];
				}
			}
		}

		/// <summary>
		/// Widens exactly four floats at from into four doubles at to; from needs 16 readable bytes
		/// and to needs 32 writable bytes.
		/// </summary>
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		public static unsafe void Convert4_AVX(float* from, double* to)
		{
			var vectorRaw = Sse.LoadVector128(from);
			var vectorConvert = Avx.ConvertToVector256Double(vectorRaw);
			Avx.Store(to, vectorConvert);
		}

		/// <summary>
		/// Each step loads 4 floats (16 bytes) with SSE, widens them to 4 doubles and stores 32
		/// bytes, so input and output advance by the same element offset.
		/// </summary>
		private static unsafe void ArrayConvertAllSIMD_AVX(Memory<float> fromBuffer, Memory<double> toBuffer)
		{
			var spFrom = fromBuffer.Span;
			var spTo = toBuffer.Span;
			int length = spFrom.Length;

			if (length < 1024)//arbitrarily chosen
			{
				for (int i = 0; i < length; i++)
				{
					spTo[i] = spFrom[i];
				}
				return;
			}
			int iterations = length / Vector128<float>.Count;
			fixed (float* pinFrom = &spFrom.GetPinnableReference())
			fixed (double* pinTo = &spTo.GetPinnableReference())
			{
				for (int i = 0; i < iterations; i++)
				{
					int offset = i * Vector128<float>.Count;
					var vectorRaw = Sse.LoadVector128(pinFrom + offset);
					var vectorConvert = Avx.ConvertToVector256Double(vectorRaw);
					Avx.Store(pinTo + offset, vectorConvert);
				}
				// As in the int version, the tail converts the last full block of 4 again before
				// the leftover elements, and the 1024 minimum keeps the start non-negative.
				for (int i = (iterations - 1) * Vector128<float>.Count; i < length; i++)
				{
					spTo[i] = pinFrom[i];
				}
			}
		}
		/// <summary>
		/// Each step loads 4 doubles (32 bytes), since Vector256&lt;double&gt;.Count is 4, narrows
		/// them to 4 floats and stores 16 bytes with SSE.
		/// </summary>
		private static unsafe void ArrayConvertAllSIMD_AVX(Memory<double> fromBuffer, Memory<float> toBuffer)
		{
			var spFrom = fromBuffer.Span;
			var spTo = toBuffer.Span;
			int length = spFrom.Length;

			if (length < 1024)//arbitrarily chosen
			{
				for (int i = 0; i < length; i++)
				{
					spTo[i] = (float)spFrom[i];
				}
				return;
			}
			int size = Vector256<double>.Count;
			int iterations = length / size;
			fixed (double* pinFrom = &spFrom.GetPinnableReference())
			fixed (float* pinTo = &spTo.GetPinnableReference())
			{
				for (int i = 0; i < iterations; i++)
				{
					int offset = i * size;
					var vectorRaw = Avx.LoadVector256(pinFrom + offset);
					var vectorConvert = Avx.ConvertToVector128Single(vectorRaw);
					Sse.Store(pinTo + offset, vectorConvert);
				}
				for (int i = (iterations - 1) * size; i < length; i++)
				{
					spTo[i] = (float)pinFrom[i];
				}
			}
		}

		/// <summary>
		/// Generic path with no vectorisation: elements that Equals reports equal to from become
		/// to, and the others are left alone.
		/// </summary>
		public static void ReplaceValue<T>(Span<T> sp, T from, T to)
			where T : struct, IEquatable<T>
		{
			for (int i = 0; i < sp.Length; i++)
			{
				if (sp[i].Equals(from))
				{
					sp[i] = to;
				}
			}
		}
		//This will choose avx automatically, if it's unavailable it falls back to a serial loop
		public static unsafe void ReplaceValue(Span<float> bufferIO, float from, float to)
		{
			int length = bufferIO.Length;
			int i = 0;
			if (System.Runtime.Intrinsics.X86.Avx.IsSupported)
			{
				// The vector path works on 128-bit vectors of 4 floats and uses the 128-bit form
				// of Avx.MaskStore.
				var size = Vector128<float>.Count;
				if (length >= size)
				{
					var vFrom = Vector128.Create(from);
					var vTo = Vector128.Create(to);

					fixed (float* pBuffer = &bufferIO.GetPinnableReference())
					{
						for (; i <= length - size; i += size)
						{
							float* ptr = pBuffer + i;
							var data = Vector128.Load(ptr);
							// Sse.CompareEqual uses ordinary float equality, as does the == in the
							// scalar tail, so a NaN from never matches.
							var mask = System.Runtime.Intrinsics.X86.Sse.CompareEqual(data, vFrom);
							System.Runtime.Intrinsics.X86.Avx.MaskStore(ptr, mask, vTo);
						}
					}
				}
				// i is set to the end of the last whole block even if the vector loop was skipped.
				// For length 3, 3 - 3 % 4 = 0, so the tail handles every element; for length 10 it
				// is 8.
				i = length - (length % size);
			}
			//serial processing for remainder of non-vectorised elements
			for (; i < length; i++)
			{
				var r = bufferIO[i];
				if (r == from)
				{
					bufferIO[i] = to;
				}
			}
		}
		/// <summary>Returns true if all elements in the two arrays are the same.
		/// </summary>T IEquatable
		public static bool Compare<T>(Span<T> a, Span<T> b)
			where T : unmanaged, IEquatable<T>
		{
			//both empty(but not null) == true
			//one but not the other empty == false
			//both empty(but not null) == true
			var aEmpty = a.IsEmpty;
			var bEmpty = b.IsEmpty;
			if (aEmpty && bEmpty) { return true; }
			if (aEmpty || bEmpty) { return false; }
			// Lengths must match before either comparison runs, because both walk the two spans in
			// step.
			if (a.Length != b.Length) { return false; }

			// With AVX2 the check goes to ArrayCompare_AVX2; otherwise CompareSerial compares
			// element by element.
			if (Avx2.IsSupported)
			{
				return ArrayCompare_AVX2(a, b);
			}
			else
			{
				return CompareSerial(a, b);
			}
		}
		/// <summary>
		/// Returns true if all elements match scalar b
		/// </summary>
		public static bool EqualsScalar<T>(Span<T> a, T b)
			where T : unmanaged, IEquatable<T>
		{
			// An empty span returns true, since no element can differ.
			for (int i = 0; i < a.Length; i++)
			{
				if (!(a[i].Equals(b)))
				{
					return false;
				}
			}
			return true;
		}
		/// <summary>
		/// Returns false at the first index that differs, and relies on the caller having made bsp
		/// at least as long as asp.
		/// </summary>
		private static bool CompareSerial<T>(Span<T> asp, Span<T> bsp)
			where T : unmanaged, IEquatable<T>
		{
			for (int i = 0; i < asp.Length; i++)
			{
				if (!(asp[i].Equals(bsp[i])))
				{
					return false;
				}
			}
			return true;
		}

		//WIP - warning - kind of ugly
		public static void MaxMin(Span<float> a, float noDataValue, out float max, out float min)
		{
			// Uses the AVX routine when it is supported, otherwise ArrayMaxMin_Direct.
			if (Avx.IsSupported)
			{
				ArrayMaxMin_AVX(a, noDataValue, out max, out min);
			}
			else
			{
				ArrayMaxMin_Direct(a, noDataValue, out max, out min);
			}
		}
		//WIP - warning - kind of ugly
		public static void MaxMin(Span<double> a, double noDataValue, out double max, out double min)
		{
			if (Avx.IsSupported)
			{
				ArrayMaxMin_AVX(a, noDataValue, out max, out min);
			}
			else
			{
				ArrayMaxMin_Direct(a, noDataValue, out max, out min);
			}
		}
		/// <summary>
		/// Scans 8 floats per step. Blocks with no no-data lanes update two running vectors, blocks
		/// with some no-data lanes are scanned element by element into the scalar results, and
		/// all-no-data blocks are skipped. The vectors are folded into max and min at the end, and
		/// then the 0-7 leftover elements are scanned. An empty or all-no-data span leaves max at
		/// float.MinValue and min at float.MaxValue.
		/// </summary>
		private static unsafe void ArrayMaxMin_AVX(Span<float> buf, float noDataValue, out float max, out float min)
		{
			max = float.MinValue;
			min = float.MaxValue;

			int bufferLength = buf.Length;
			int elementBytes = bufferLength * 4;
			// length * 4 bytes / 32 is length / 8 full blocks.
			int iterations = (elementBytes / 32);//iterate in vector size

			fixed (float* pBuffer = &buf.GetPinnableReference())
			{
				//Create 256bit vector filled with nodata, and one with floatmin and one with floatmax
				var vNoData = System.Runtime.Intrinsics.X86.Avx.BroadcastScalarToVector256(&noDataValue);
				float floatMin = float.MinValue;
				var vFloatMin = System.Runtime.Intrinsics.X86.Avx.BroadcastScalarToVector256(&floatMin);
				float floatMax = float.MaxValue;
				var vFloatMax = System.Runtime.Intrinsics.X86.Avx.BroadcastScalarToVector256(&floatMax);

				for (int dataHead = 0; dataHead < iterations; dataHead++)
				{
					int vectorIndex = dataHead * 8;

					//load a vector and compare to nodata
					var vTile = System.Runtime.Intrinsics.X86.Avx.LoadVector256(pBuffer + vectorIndex);
					var vNoDataMatches = System.Runtime.Intrinsics.X86.Avx.CompareEqual(vTile, vNoData);
					// MoveMask packs the top bit of each of the 8 lanes into bits 0-7, so 0 means
					// no lane equals noDataValue and 255 means all eight do.
					int noDataMask = System.Runtime.Intrinsics.X86.Avx.MoveMask(vNoDataMatches);

					//If there are no nodata values in vTile, use vTile
					if (noDataMask == 0)
					{
						// vFloatMin starts at float.MinValue and takes Avx.Max, so it holds the
						// running per-lane maximum; vFloatMax likewise holds the per-lane minimum,
						// and below they are stored into aMax and aMin to match.
						vFloatMin = Avx.Max(vFloatMin, vTile);
						vFloatMax = Avx.Min(vFloatMax, vTile);
					}
					//if every value in vTile is nodata, no-op
					else if (noDataMask != 255)
					{
						for (int j = vectorIndex; j < vectorIndex + 8; j++)
						{
							float bufVal = pBuffer[j];
							if (bufVal != noDataValue)
							{
								max = Math.Max(max, bufVal);
								min = Math.Min(min, bufVal);
							}
						}
					}
				}
				float* aMax = stackalloc float[8];
				float* aMin = stackalloc float[8];
				Avx.Store(aMax, vFloatMin);
				Avx.Store(aMin, vFloatMax);
				for (int i = 0; i < 8; i++)
				{
					max = Math.Max(max, aMax[i]);
					min = Math.Min(min, aMin[i]);
				}
				// Elements past the last full block are handled here; for example, indices 16-20
				// of a 21-element span.
				for (int i = iterations * 8; i < bufferLength; i++)
				{
					var bufval = buf[i];
					if (bufval != noDataValue)
					{
						max = Math.Max(max, bufval);
						min = Math.Min(min, bufval);
					}
				}
			}
		}
		/// <summary>
		/// Double version of the same scan, with 4 lanes per vector, so an all-no-data mask is 15
		/// (bits 0-3) rather than 255.
		/// </summary>
		private static unsafe void ArrayMaxMin_AVX(Span<double> buf, double noDataValue, out double max, out double min)
		{
			max = double.MinValue;
			min = double.MaxValue;

			int bufferLength = buf.Length;
			int elementBytes = bufferLength * 8;//double
			int iterations = (elementBytes / 32);//iterate in vector size 32 (4 double elements)

			fixed (double* pBuffer = &buf.GetPinnableReference())
			{
				//Create 256bit vector filled with nodata, and one with floatmin and one with floatmax
				var vNoData = System.Runtime.Intrinsics.X86.Avx.BroadcastScalarToVector256(&noDataValue);
				var floatMin = double.MinValue;
				var vFloatMin = System.Runtime.Intrinsics.X86.Avx.BroadcastScalarToVector256(&floatMin);
				var floatMax = double.MaxValue;
				var vFloatMax = System.Runtime.Intrinsics.X86.Avx.BroadcastScalarToVector256(&floatMax);

				for (int dataHead = 0; dataHead < iterations; dataHead++)
				{
					var vectorIndex = dataHead * 4;

					//load a vector and compare to nodata
					var vTile = System.Runtime.Intrinsics.X86.Avx.LoadVector256(pBuffer + vectorIndex);
					var vNoDataMatches = System.Runtime.Intrinsics.X86.Avx.CompareEqual(vTile, vNoData);
					var noDataMask = System.Runtime.Intrinsics.X86.Avx.MoveMask(vNoDataMatches);

					//If there are no nodata values in vTile, use vTile
					if (noDataMask == 0)
					{
						vFloatMin = Avx.Max(vFloatMin, vTile);
						vFloatMax = Avx.Min(vFloatMax, vTile);
					}
					//if every value in vTile is nodata, no-op
					else if (noDataMask != 15)
					{
						for (int localIndex = vectorIndex; localIndex < vectorIndex + 4; localIndex++)
						{
							double bufVal = pBuffer[localIndex];
							if (bufVal != noDataValue)
							{
								max = Math.Max(max, bufVal);
								min = Math.Min(min, bufVal);
							}
						}
					}
				}
				double* aMax = stackalloc double[4];
				double* aMin = stackalloc double[4];
				Avx.Store(aMax, vFloatMin);
				Avx.Store(aMin, vFloatMax);
				for (int i = 0; i < 4; i++)
				{
					max = Math.Max(max, aMax[i]);
					min = Math.Min(min, aMin[i]);
				}
				for (int localIndex = iterations * 4; localIndex < bufferLength; localIndex++)
				{
					var bufval = buf[localIndex];
					if (bufval != noDataValue)
					{
						max = Math.Max(max, bufval);
						min = Math.Min(min, bufval);
					}
				}
			}
		}

		/// <summary>
		/// Multiplies in place every element not equal to noDataValue by ratio, and no-data
		/// elements keep their value. For example, {2, -9999, 3} with ratio 10 and noData -9999
		/// gives {20, -9999, 30}.
		/// </summary>
		public static unsafe void MultiplyConstant(Span<float> bufferIO, float ratio, float noDataValue)
		{
			int vectoredLength = 0;
			int length = bufferIO.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<float>.Count;
				if (length >= size)
				{
					var noDataBuffer = Vector256.Create(noDataValue);
					var ratioBuffer = Vector256.Create(ratio);
					fixed (float* pBuffer = &bufferIO.GetPinnableReference())
					{
						for (int i = 0; i <= length - size; i += size)
						{
							var ptr = pBuffer + i;
							//read a vector
							//do nodata compare
							var data = Vector256.Load(ptr);
							// The whole vector is multiplied, but MaskStore writes back only the
							// lanes that differed from noDataValue, so no-data lanes are never
							// overwritten.
							var mask = Avx.CompareNotEqual(data, noDataBuffer);
							var resultVector = data * ratioBuffer;
							Avx.MaskStore(pBuffer + i, mask, resultVector);
						}
					}
				}
				// vectoredLength marks where the scalar loop takes over. It stays 0 without AVX,
				// so the loop covers the whole span, and for fewer than 8 elements length % 8
				// equals length, so it is 0 there too.
				vectoredLength = length - (length % size);
			}
			for (var i = vectoredLength; i < length; i++)
			{
				var r = bufferIO[i];
				if (r != noDataValue)
				{
					bufferIO[i] = r * ratio;
				}
			}
		}
		/// <summary>
		/// Double form of the same operation, with 4 lanes per vector.
		/// </summary>
		public static unsafe void MultiplyConstant(Span<double> bufferIO, double ratio, double noDataValue)
		{
			int vectoredLength = 0;
			int length = bufferIO.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<double>.Count;
				if (length >= size)
				{
					var noDataBuffer = Vector256.Create(noDataValue);
					var ratioBuffer = Vector256.Create(ratio);
					fixed (double* pBuffer = &bufferIO.GetPinnableReference())
					{
						for (int i = 0; i <= length - size; i += size)
						{
							var ptr = pBuffer + i;
							//read a vector
							//do nodata compare
							var data = Vector256.Load(ptr);
							var mask = Avx.CompareNotEqual(data, noDataBuffer);
							var resultVector = data * ratioBuffer;
							Avx.MaskStore(pBuffer + i, mask, resultVector);
						}
					}
				}
				vectoredLength = length - (length % size);
			}
			for (var i = vectoredLength; i < length; i++)
			{
				var r = bufferIO[i];
				if (r != noDataValue)
				{
					bufferIO[i] = r * ratio;
				}
			}
		}

		/// <summary>
		/// Element-wise product spOut[i] = sp1[i] * sp2[i] using Vector&lt;double&gt;, whose lane
		/// count depends on the hardware. The length comes from sp1, so sp2 and spOut must be at
		/// least as long, and there is no no-data handling.
		/// </summary>
		public static unsafe void MultiplyVector(Span<double> sp1, Span<double> sp2, Span<double> spOut)
		{
			var length = sp1.Length;

			int size = Vector<double>.Count;
			if (length >= size)
			{
				for (int i = 0; i <= length - size; i += size)
				{
					Vector<double> V1 = new Vector<double>(sp1.Slice(i));
					Vector<double> V2 = new Vector<double>(sp2.Slice(i));
					var Q = V1 * V2;
					Q.CopyTo(spOut.Slice(i));
				}
			}
			// vectoredLength is the end of the last whole vector; for example, 10 elements with 4
			// lanes give 8, leaving 2 for the scalar loop.
			var vlength = length % size;
			var vectoredLength = length - vlength;

			for (var i = vectoredLength; i < length; i++)
			{
				spOut[i] = sp1[i] * sp2[i];
			}
		}

		/// <summary>
		/// Adds addValue in place to each element not equal to noDataValue, using the same
		/// masked-store pattern as MultiplyConstant.
		/// </summary>
		public static unsafe void AddConstant(Span<float> bufferIO, float addValue, float noDataValue)
		{
			int vectoredLength = 0;
			int length = bufferIO.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<float>.Count;
				if (length >= size)
				{
					var noDataBuffer = Vector256.Create(noDataValue);
					var addValueBuffer = Vector256.Create(addValue);
					fixed (float* pBuffer = &bufferIO.GetPinnableReference())
					{
						for (int i = 0; i <= length - size; i += size)
						{
							var ptr = pBuffer + i;
							var data = Vector256.Load(ptr);
							var mask = Avx.CompareNotEqual(data, noDataBuffer);
							var resultVector = data + addValueBuffer;
							Avx.MaskStore(pBuffer + i, mask, resultVector);
						}
					}
				}
				vectoredLength = length - (length % size);
			}
			for (var i = vectoredLength; i < length; i++)
			{
				var r = bufferIO[i];
				if (r != noDataValue)
				{
					bufferIO[i] = r + addValue;
				}
			}
		}

		/// <summary>
		/// Clamps each element in place to at least floorValue. With overwriteNoDataValues true,
		/// no-data elements become floorValue; with false they keep their value.
		/// </summary>
		public static unsafe void TakeHigher(Span<float> bufferIO, float floorValue, float noDataValue, bool overwriteNoDataValues = true)
		{
			int vectoredLength = 0;
			int length = bufferIO.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<float>.Count;
				if (length >= size)
				{
					var noDataBuffer = Vector256.Create(noDataValue);
					var floorValueBuf = Vector256.Create(floorValue);

					fixed (float* pBuffer = &bufferIO.GetPinnableReference())
					{
						if (overwriteNoDataValues)
						{
							// When noDataValue <= floorValue, Max alone already turns no-data into
							// floorValue (for example, noData -9999 with floor 0 gives 0), so no
							// mask is needed.
							if (noDataValue <= floorValue)
							{
								for (int i = 0; i <= length - size; i += size)
								{
									var ptr = pBuffer + i;
									var data = Vector256.Load(ptr);
									//write the max of the two
									var result = Avx.Max(data, floorValueBuf);
									Avx.Store(ptr, result);
								}
							}
							else
							{
								for (int i = 0; i <= length - size; i += size)
								{
									var ptr = pBuffer + i;
									var data = Vector256.Load(ptr);
									//if ndv, replace with floor value
									var nodataMask = Avx.CompareEqual(data, noDataBuffer);
									var result = Avx.Max(data, floorValueBuf);
									Avx.Store(ptr, result);
									// Here noData is above the floor, so Max leaves no-data lanes
									// unchanged. The mask was taken from the data before the
									// Store, and this MaskStore then overwrites just those lanes
									// with floorValue.
									Avx.MaskStore(ptr, nodataMask, floorValueBuf);
								}
							}
						}
						else//don't overwrite nodata
						{
							for (int i = 0; i <= length - size; i += size)
							{
								var ptr = pBuffer + i;
								var data = Vector256.Load(ptr);
								// Only lanes that were not no-data receive the clamped value.
								var dataMask = Avx.CompareNotEqual(data, noDataBuffer);
								var result = Avx.Max(data, floorValueBuf);
								Avx.MaskStore(ptr, dataMask, result);
							}
						}
					}
				}
				vectoredLength = length - (length % size);
			}
			// The scalar tail applies the same rule as the vector loop that ran to the elements
			// the vector loop did not reach.
			if (overwriteNoDataValues)
			{
				for (var i = vectoredLength; i < length; i++)
				{
					var r = bufferIO[i];
					if (r == noDataValue)
					{
						bufferIO[i] = floorValue;
					}
					else
					{
						bufferIO[i] = Math.Max(r, floorValue);
					}
				}
			}
			else
			{
				for (var i = vectoredLength; i < length; i++)
				{
					var r = bufferIO[i];
					if (r != noDataValue)
					{
						bufferIO[i] = Math.Max(r, floorValue);
					}
				}
			}
		}
		/// <summary>
		/// Mirror of TakeHigher: clamps each element to at most ceilingValue, with the same choice
		/// about no-data elements.
		/// </summary>
		public static unsafe void TakeLower(Span<float> bufferIO, float ceilingValue, float noDataValue, bool overwriteNoDataValues = true)
		{
			int vectoredLength = 0;
			int length = bufferIO.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<float>.Count;
				if (length >= size)
				{
					var noDataBuffer = Vector256.Create(noDataValue);
					var ceilVal = Vector256.Create(ceilingValue);

					fixed (float* pBuffer = &bufferIO.GetPinnableReference())
					{
						if (overwriteNoDataValues)
						{
							// A no-data value at or above the ceiling is turned into ceilingValue
							// by Min alone; for example, noData 9999 with ceiling 100 gives 100.
							if (noDataValue >= ceilingValue)
							{
								for (int i = 0; i <= length - size; i += size)
								{
									var ptr = pBuffer + i;
									var data = Vector256.Load(ptr);
									//write the min of the two
									var result = Avx.Min(data, ceilVal);
									Avx.Store(ptr, result);
								}
							}
							else
							{
								for (int i = 0; i <= length - size; i += size)
								{
									var ptr = pBuffer + i;
									var data = Vector256.Load(ptr);
									//if ndv, replace with ceiling value
									var nodataMask = Avx.CompareEqual(data, noDataBuffer);
									var result = Avx.Min(data, ceilVal);
									Avx.Store(ptr, result);
									// With noData below the ceiling, Min leaves no-data lanes
									// unchanged, so this masked store replaces them with
									// ceilingValue after the full Store.
									Avx.MaskStore(ptr, nodataMask, ceilVal);
								}
							}
						}
						else//don't overwrite nodata
						{
							for (int i = 0; i <= length - size; i += size)
							{
								var ptr = pBuffer + i;
								var data = Vector256.Load(ptr);
								var dataMask = Avx.CompareNotEqual(data, noDataBuffer);
								var result = Avx.Min(data, ceilVal);
								Avx.MaskStore(ptr, dataMask, result);
							}
						}
					}
				}
				vectoredLength = length - (length % size);
			}
			if (overwriteNoDataValues)
			{
				for (var i = vectoredLength; i < length; i++)
				{
					var r = bufferIO[i];
					if (r == noDataValue)
					{
						bufferIO[i] = ceilingValue;
					}
					else
					{
						bufferIO[i] = Math.Min(r, ceilingValue);
					}
				}
			}
			else
			{
				for (var i = vectoredLength; i < length; i++)
				{
					var r = bufferIO[i];
					if (r != noDataValue)
					{
						bufferIO[i] = Math.Min(r, ceilingValue);
					}
				}
			}
		}

		/// <summary>
		/// Throws ArgumentException unless all three spans have the same length.
		/// </summary>
		[MethodImpl(MethodImplOptions.AggressiveInlining)]
		private static void AssertLengthsMatch<T>(Span<T> buf1, Span<T> buf2, Span<T> buf3)
		{
			if (buf1.Length != buf2.Length || buf1.Length != buf3.Length) { throw new ArgumentException(); }
		}

		//https://stackoverflow.com/a/8230923
		//Use nBitsPreserve to specify how many bits to preserve in mantissa during truncation
		public static void TruncateBinary(Span<float> bufferIO, int nBitsPreserve)
		{
			// With 23 or more bits the whole float mantissa is kept, so there is nothing to clear.
			if (nBitsPreserve >= 23)
			{
				//no-op
				return;
			}
			if (nBitsPreserve < 0)
			{
				throw new ArgumentException(nameof(nBitsPreserve));
			}
			if (!BitConverter.IsLittleEndian)
			{
				throw new Exception("Expected LE IEEEFP32");
			}

			//Mask out the least significant <= 23 bits in mantissa
			int andMask = ((-1) << (23 - nBitsPreserve));
			// For nBitsPreserve 10 the shift is 13, giving a mask whose low 13 bits are zero and
			// all higher bits one, so sign and exponent are kept. The bit pattern is
			// reinterpreted, not converted, as a float for AndConstant. At 0 bits, 1.75 becomes
			// 1.0.
			float maskFloat = System.Runtime.CompilerServices.Unsafe.As<int, float>(ref andMask);
			AndConstant(bufferIO, maskFloat);
		}
		//Use nBitsPreserve to specify how many bits to preserve in mantissa during truncation
		public static void TruncateBinary(Span<float> bufferIO, int nBitsPreserve, float noDataValue)
		{
			if (nBitsPreserve >= 23)
			{
				//no-op
				return;
			}
			if (nBitsPreserve < 0)
			{
				throw new ArgumentException(nameof(nBitsPreserve));
			}
			if (!BitConverter.IsLittleEndian)
			{
				throw new Exception("Expected LE IEEEFP32");
			}

			//Mask out the least significant <= 23 bits in mantissa
			int andMask = ((-1) << (23 - nBitsPreserve));
			float maskFloat = System.Runtime.CompilerServices.Unsafe.As<int, float>(ref andMask);
			// Same mask, but elements equal to noDataValue are skipped, so the sentinel's bits
			// survive.
			AndConstant(bufferIO, maskFloat, noDataValue);
		}

		/// <summary>Applies binary and with value, operates on float buffers which are floating point only
		/// </summary>
		public static unsafe void AndConstant(Span<float> bufferIO, float andMask, float noDataValue)
		{
			int vectoredLength = 0;
			int length = bufferIO.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<float>.Count;
				if (length >= size)
				{
					var vNoData = Vector256.Create(noDataValue);
					//Maskbuffer is constructed only of andMask
					var vMask = Vector256.Create(andMask);
					fixed (float* pBuffer = &bufferIO.GetPinnableReference())
					{
						for (int i = 0; i <= length - size; i += size)
						{
							var ptr = pBuffer + i;
							//read a vector
							var data = Vector256.Load(ptr);
							//do nodata compare
							var overwriteMask = Avx.CompareNotEqual(data, vNoData);
							//mask out elements we are not overwritting i.e. are nodata
							var result = data & vMask;
							Avx.MaskStore(ptr, overwriteMask, result);
						}
					}
				}
				vectoredLength = length - (length % size);
			}

			//Managed method.
			var andInt = System.Runtime.CompilerServices.Unsafe.As<float, int>(ref andMask);

			for (var i = vectoredLength; i < length; i++)
			{
				var orig = bufferIO[i];
				if (orig != noDataValue)
				{
					// The scalar tail views each float's bits as an int, ANDs them with the mask's
					// int bits and stores the result back as a float.
					var bits = System.Runtime.CompilerServices.Unsafe.As<float, int>(ref bufferIO[i]);
					var maskedbits = bits & andInt;
					var maskedOrig = System.Runtime.CompilerServices.Unsafe.As<int, float>(ref maskedbits);
					bufferIO[i] = maskedOrig;
				}
			}
		}

		/// <summary>
		/// Writes a + (b - a) * ratio into bufferOut, so ratio 0 gives a and 1 gives b; for
		/// example, a 2, b 6 and ratio 0.25 give 3. The length comes from bufferA, so bufferB and
		/// bufferOut must be at least as long.
		/// </summary>
		public static unsafe void LinearInterpolate(Span<float> bufferA, Span<float> bufferB, Span<float> bufferOut, float ratio)
		{
			int vectoredLength = 0;
			int length = bufferA.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<float>.Count;
				if (length >= size)
				{
					fixed (float* pA = &bufferA.GetPinnableReference())
					fixed (float* pB = &bufferB.GetPinnableReference())
					fixed (float* pOut = &bufferOut.GetPinnableReference())
					{
						for (int i = 0; i <= length - size; i += size)
						{
							var a = Vector256.Load(pA + i);
							var b = Vector256.Load(pB + i);
							var deriv = b - a;
							// Multiplying a Vector256 by a float scales every lane by ratio.
							var result = a + deriv * ratio;
							Avx.Store(pOut + i, result);
						}
					}
				}
				vectoredLength = length - (length % size);
			}

			//Managed method.
			for (var i = vectoredLength; i < length; i++)
			{
				float a = bufferA[i];
				float b = bufferB[i];
				float deriv = b - a;
				bufferOut[i] = a + (deriv * ratio);
			}
		}

		/// <summary>
		/// Same as LinearInterpolate, but preserves nodata values if either the a or b buffers have nodata
		/// </summary>
		public static unsafe void LinearInterpolate(Span<float> bufferA, Span<float> bufferB, Span<float> bufferOut, float ratio, float ndv)
		{
			int vectoredLength = 0;
			int length = bufferA.Length;
			if (Avx.IsSupported)
			{
				int size = Vector256<float>.Count;
				if (length >= size)
				{
					var ndvVect = Vector256.Create(ndv);
					fixed (float* pA = &bufferA.GetPinnableReference())
					fixed (float* pB = &bufferB.GetPinnableReference())
					fixed (float* pOut = &bufferOut.GetPinnableReference())
					{
						for (int i = 0; i <= length - size; i += size)
						{
							var a = Vector256.Load(pA + i);
							var b = Vector256.Load(pB + i);
							var ndA = Avx.CompareEqual(a, ndvVect);
							// ndA collects lanes where either input is no-data. BlendVariable then
							// takes ndv for those lanes and the interpolated value for the rest,
							// so every output lane is written.
							ndA |= Avx.CompareEqual(b, ndvVect);
							var deriv = b - a;
							var result = a + (deriv * ratio);
							var conditionalMask = Avx.BlendVariable(result, ndvVect, ndA);
							Avx.Store(pOut + i, conditionalMask);
						}
					}
				}
				vectoredLength = length - (length % size);
			}

			//Managed method.
			for (var i = vectoredLength; i < length; i++)
			{
				float a = bufferA[i];
				float b = bufferB[i];
				if (a == ndv || b == ndv)
				{
					bufferOut[i] = ndv;
				}
				else
				{
					float deriv = b - a;
					bufferOut[i] = a + (deriv * ratio);
				}
			}
		}

		public static void ArraySqrt(Memory<float> buf)
		{
			// An empty buffer returns at once without touching the AVX path.
			if (buf.IsEmpty)
			{
				return;
			}
			if (Avx.IsSupported)
			{
				ArraySqrtSIMD_AVX(buf);
			}
			else
			{
				Span<float> spBuffer = buf.Span;
				for (int i = 0; i < spBuffer.Length; i++)
				{
					// Math.Sqrt of a negative value gives NaN, which is stored as is.
					spBuffer[i] = (float)Math.Sqrt(spBuffer[i]);
				}
			}
		}
		/// <summary>
		/// Square roots in place, 8 floats per step through Avx.Sqrt; spans under 64 elements use a
		/// scalar loop instead.
		/// </summary>
		private static unsafe void ArraySqrtSIMD_AVX(Memory<float> buffer)
		{
			var spBuffer = buffer.Span;
			int length = spBuffer.Length;
			int byteCount = length * sizeof(float);
			if (length < 64)
			{
				for (int i = 0; i < length; i++)
				{
					spBuffer[i] = (float)Math.Sqrt(spBuffer[i]);
				}
				return;
			}
			int iterations = (byteCount / 32);//iterate in 32=float8

			fixed (float* pBuffer = &spBuffer.GetPinnableReference())
			{
				for (int i = 0; i < iterations; i++)
				{
					var localPointer = pBuffer + i * 8;
					var vTile = Avx.LoadVector256(localPointer);
					var vTileSqrt = Avx.Sqrt(vTile);
					Avx.Store(localPointer, vTileSqrt);
				}
				// Elements after the last full block of 8 are finished with Math.Sqrt.
				for (int i = iterations * 8; i < length; i++)
				{
					spBuffer[i] = (float)Math.Sqrt(spBuffer[i]);
				}
			}
		}
		/// <summary>
		/// Stores sqrt(x*x + y*y) for each index; for example, x 3 and y 4 give 5. The vector loop
		/// handles blocks of 8 and the scalar loop the last 0-7, and xValues sets the count, so the
		/// other two spans must be at least as long.
		/// </summary>
		public static unsafe void ComputeVelocity(Span<float> xValues, Span<float> yValues, Span<float> outMagnitudes)
		{
			var length = xValues.Length;
			fixed (float* pX = &xValues.GetPinnableReference())
			fixed (float* pY = &yValues.GetPinnableReference())
			fixed (float* pOut = &outMagnitudes.GetPinnableReference())
			{

				int iterations = length / 8;
				int offset = 0;
				for (int i = 0; i < iterations; i++)
				{
					var x = Avx.LoadVector256(pX + offset);
					var y = Avx.LoadVector256(pY + offset);
					var xSquare = Avx.Multiply(x, x);
					var ySquare = Avx.Multiply(y, y);
					var sum = Avx.Add(xSquare, ySquare);
					var result = Avx.Sqrt(sum);
					Avx.Store(pOut + offset, result);
					offset += 8;
				}
				for (int i = (iterations * 8); i < length; i++)
				{
					var x = xValues[i];
					var y = yValues[i];
					outMagnitudes[i] = MathF.Sqrt((x * x) + (y * y));
				}
			}
		}
		/// <summary>
		/// Same magnitude, but where x equals noData the output is noData; the no-data test looks
		/// only at xValues.
		/// </summary>
		public static unsafe void ComputeVelocity(Span<float> xValues, Span<float> yValues, Span<float> outMagnitudes, float noData)
		{
			var length = xValues.Length;
			fixed (float* pX = &xValues.GetPinnableReference())
			fixed (float* pY = &yValues.GetPinnableReference())
			fixed (float* pOut = &outMagnitudes.GetPinnableReference())
			{
				var vNoDataMask = Vector256.Create(noData);
				int iterations = length / 8;
				int offset = 0;
				for (int i = 0; i < iterations; i++)
				{
					var x = Avx.LoadVector256(pX + offset);
					var y = Avx.LoadVector256(pY + offset);
					var xnd = Avx.CompareEqual(x, vNoDataMask);//nd buffer

					var xSquare = Avx.Multiply(x, x);
					var ySquare = Avx.Multiply(y, y);
					var sum = Avx.Add(xSquare, ySquare);
					var result = Avx.Sqrt(sum);

					Avx.MaskStore(pOut + offset, xnd, vNoDataMask);//store nd where x=nd
					// Xor with all ones inverts the mask, so the two MaskStores together write
					// every lane exactly once: noData where x matched and the magnitude elsewhere.
					var notxnd = Avx.Xor(xnd, Vector256<float>.AllBitsSet);//get inverse of mask, ie get mask for not nd
					Avx.MaskStore(pOut + offset, notxnd, result);//conditional store v where the mask indicates not nd
					offset += 8;
				}
				//Vectorised store for 8+8n, serial store for 0-7
				for (int i = (iterations * 8); i < length; i++)
				{
					var x = xValues[i];
					var y = yValues[i];
					if (x == noData)
					{
						outMagnitudes[i] = noData;
					}
					else
					{
						outMagnitudes[i] = MathF.Sqrt((x * x) + (y * y));
					}
				}
			}
		}
		/// <summary>
		/// Counts elements that are not zero as the span length minus the result of CountZero.
		/// </summary>
		public static int CountNonZero<T>(Span<T> buffer)
			where T : unmanaged, INumber<T>
		{
			int zeros = CountZero(buffer);
			return buffer.Length - zeros;
		}

		//User must check input range (before vectorised clipping)
		public static void ClipToFloor(Span<float> inVector, Span<float> clipVector, float clipTolerance, float noData)
		{
			// Sets inVector[i] to noData where it is at or below clipVector[i] + clipTolerance, or
			// where clipVector[i] is no-data. A NaN noData could never be matched by the equality
			// tests, so it is rejected.
			if (inVector.Length != clipVector.Length)
			{
				throw new ArgumentException("inVector size mismatch with clipVector");
			}
			if (float.IsNaN(noData))
			{
				throw new ArgumentException($"{nameof(noData)} cannot be NaN.");
			}
			// AVX is used only for 256 or more elements; smaller spans go to ClipToFloorSerial.
			if (Avx.IsSupported && inVector.Length >= 256)
			{
				ClipToFloorAVX(inVector, clipVector, clipTolerance, noData);
				return;
			}

			//Serial May have better locality
			ClipToFloorSerial<float>(inVector, clipVector,clipTolerance, noData);
		}
		private static unsafe void ClipToFloorAVX(Span<float> inVector, Span<float> clipVector, float clipTolerance, float noData)
		{
			if (inVector.Length != clipVector.Length)
			{
				throw new ArgumentException("inVector size mismatch with clipVector");
			}
			// A tolerance of zero or NaN is handed to the tolerance-free AVX routine.
			if (clipTolerance == 0 || float.IsNaN(clipTolerance))
			{
				ClipToFloorAVX(inVector, clipVector, noData);
				return;
			}
			var length = inVector.Length;
			if (length < 256)
			{
				ClipToFloorSerial<float>(inVector, clipVector, clipTolerance, noData);
			}
			fixed (float* pIn = &inVector.GetPinnableReference())
			fixed (float* pClip = &clipVector.GetPinnableReference())
			{
				var vnodata = Avx.BroadcastScalarToVector256(&noData);
				var vClipTol = Avx.BroadcastScalarToVector256(&clipTolerance);
				int iterations = length / 8;
				int offset = 0;
				for (int i = 0; i < iterations; i++)
				{
					var inVect = Avx.LoadVector256(pIn + offset);
					var clipVect = Avx.LoadVector256(pClip + offset);

					// The no-data test on clipVector is taken before the tolerance is added, since
					// afterwards clip + tol would no longer equal noData. For example, with clip
					// 10 and tol 0.5, input 10.4 becomes noData and 11 stays.
					var ndatamask = Avx.CompareEqual(clipVect, vnodata);
					clipVect = Vector256.Add(clipVect, vClipTol);
					//lt,gt only false when nan
					var ltmask = Avx.CompareLessThanOrEqual(inVect, clipVect);
					var comparemask = Avx.Or(ltmask, ndatamask);
					Avx.MaskStore(pIn + offset, comparemask, vnodata);
					offset += 8;
				}
				// The tail starts one block early, so the last full block is checked again with
				// the scalar test before the leftover elements.
				for (int i = (iterations - 1) * 8; i < length; i++)
				{
					//This works by inverting all true/trues, then finds nan by checking equality...
					if (pIn[i] < pClip[i] + clipTolerance || pClip[i] == noData)
					{
						pIn[i] = noData;
					}
				}
			}
		}
		//User must check input range (before vectorised clipping). Preserves nodata in inVector
		public static void ClipToFloor(Span<float> inVector, Span<float> clipVector, float noData)
		{
			// Same validation as the tolerance overload; AVX handles spans of 256 or more elements
			// and ClipToFloorSerial handles the rest.
			if (inVector.Length != clipVector.Length)
			{
				throw new ArgumentException("inVector size mismatch with clipVector");
			}
			if (float.IsNaN(noData))
			{
				throw new ArgumentException($"{nameof(noData)} cannot be NaN.");
			}
			if (Avx.IsSupported && inVector.Length >= 256)
			{
				ClipToFloorAVX(inVector, clipVector, noData);
				return;
			}
			ClipToFloorSerial<float>(inVector, clipVector, noData);
		}
		private static unsafe void ClipToFloorAVX(Span<float> inVector, Span<float> clipVector, float noData)
		{
			var length = inVector.Length;
			fixed (float* pIn = &inVector.GetPinnableReference())
			fixed (float* pClip = &clipVector.GetPinnableReference())
			{
				var vnodata = Avx.BroadcastScalarToVector256(&noData);
				int iterations = length / 8;
				int offset = 0;
				for (int i = 0; i < iterations; i++)
				{
					var inVect = Avx.LoadVector256(pIn + offset);
					var clipVect = Avx.LoadVector256(pClip + offset);
					// A lane becomes noData when the input is at or below the clip or the clip is
					// no-data. An input already equal to noData either stays or is rewritten with
					// the same value, which keeps no-data in inVector.
					var ltmask = Avx.CompareLessThanOrEqual(inVect, clipVect);
					//lt,gt only false when nan
					//EQ defaults to nonsig to be quiet/cheaper
					var eqMask = Avx.CompareEqual(clipVect, vnodata);
					var comparemask = Avx.Or(ltmask, eqMask);
					Avx.MaskStore(pIn + offset, comparemask, vnodata);
					offset += 8;
				}
				for (int i = iterations * 8; i < length; i++)
				{
					//This works by inverting all true/trues, then finds nan by checking equality...
					if (pIn[i] < pClip[i] || pClip[i] == noData)
					{
						pIn[i] = noData;
					}
				}
			}
		}
		//user must check input
		public static void ClipToFloor(Span<float> inVector, float clipValue, float noData)
		{
			// Compares against one clip value for every element; a NaN noData is rejected because
			// it could never be matched.
			if (float.IsNaN(noData))
			{
				throw new ArgumentException($"{nameof(noData)} cannot be NaN.");
			}
			if (Avx.IsSupported && inVector.Length >= 256)
			{
				ClipToFloorAVX(inVector, clipValue, noData);
				return;
			}
			ClipToFloorSerial(inVector, clipValue, noData);
		}
		/// <summary>
		/// Scalar rule: an element below clipValue, or one already equal to noData, becomes noData.
		/// </summary>
		private static void ClipToFloorSerial(Span<float> inVector, float clipValue, float noData)
		{
			var length = inVector.Length;
			for (int i = 0; i < length; i++)
			{
				if (inVector[i] < clipValue || inVector[i] == noData)
				{
					inVector[i] = noData;
				}
			}
		}
		private static unsafe void ClipToFloorAVX(Span<float> inVector, float clipValue, float noData)
		{
			var length = inVector.Length;
			fixed (float* pIn = &inVector.GetPinnableReference())
			{
				var vnodata = Avx.BroadcastScalarToVector256(&noData);
				var vclip = Avx.BroadcastScalarToVector256(&clipValue);
				int iterations = length / 8;
				int offset = 0;
				// If noData <= clipValue, every no-data lane already passes the <= compare, so one
				// compare is enough; for example, noData -9999 with clip 0.
				if (noData <= clipValue)
				{
					for (int i = 0; i < iterations; i++)
					{
						var inVect = Avx.LoadVector256(pIn + offset);
						var ltmask = Avx.CompareLessThanOrEqual(inVect, vclip);
						//lt,gt only false when nan
						//EQ defaults to nonsig to be quiet/cheaper
						Avx.MaskStore(pIn + offset, ltmask, vnodata);
						offset += 8;
					}
				}
				else//separate loops to avoid always checking a condition inside
				{
					for (int i = 0; i < iterations; i++)
					{
						var inVect = Avx.LoadVector256(pIn + offset);
						var ltmask = Avx.CompareLessThanOrEqual(inVect, vclip);
						// With noData above clipValue, the equality compare also selects no-data
						// lanes.
						var eqMask = Avx.CompareEqual(inVect, vnodata);
						var comparemask = Avx.Or(ltmask, eqMask);
						Avx.MaskStore(pIn + offset, comparemask, vnodata);
						offset += 8;
					}
				}
				// The remaining 0-7 elements after the last full block use the scalar test.
				for (int i = (iterations) * 8; i < length; i++)
				{
					//This works by inverting all true/trues, then finds nan by checking equality...
					if (pIn[i] < clipValue || pIn[i] == noData)
					{
						pIn[i] = noData;
					}
				}
			}
		}
	}
}
