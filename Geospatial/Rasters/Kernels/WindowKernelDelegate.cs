/*
 * Delegate that reduces a span of window values to one output value.
 */
using System;

namespace Geospatial.Rasters.Kernels
{
    public delegate TOut WindowKernel<TIn, TOut>(Span<TIn> data) where TIn : unmanaged, IEquatable<TIn> where TOut : unmanaged;
}
