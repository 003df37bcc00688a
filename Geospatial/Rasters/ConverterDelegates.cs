/*
 * Delegate shapes for converting Memory buffers, either in place or from input to output. The NDV
 * variants take nullable no-data values, which is why they require unmanaged element types.
 * ConvertToNDV and ConvertTo also change the element type.
 */
using System;

namespace Geospatial.Rasters {
    public static class ConverterDelegates {
        public delegate void ConvertInPlaceNDV<T>(Memory<T> inputOutput, T? NDV) where T : unmanaged;
        public delegate void ConvertInPlace<T>(Memory<T> inputOutput);
        public delegate void ConvertNDV<T>(Memory<T> input, Memory<T> output, T? inputNDV, T? outputNDV) where T : unmanaged;
        public delegate void ConvertToNDV<TIn, TOut>(Memory<TIn> input, Memory<TOut> output, TIn? inputNDV, TOut? outputNDV) where TIn : unmanaged where TOut : unmanaged;
        public delegate void ConvertTo<TIn, TOut>(Memory<TIn> input, Memory<TOut> output);
        public delegate void Convert<T>(Memory<T> input, Memory<T> output);
    }
}
