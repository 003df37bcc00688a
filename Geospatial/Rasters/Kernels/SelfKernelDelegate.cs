/*
 * Delegate that maps one input cell value to an output value.
 */
using System;

namespace Geospatial.Rasters.Kernels {
    public delegate TOut SelfKernel<TIn, TOut>(TIn from) where TIn : unmanaged, IEquatable<TIn>;
}
