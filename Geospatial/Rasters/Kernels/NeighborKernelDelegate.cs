/*
 * Delegate that computes one output value from a from and to cell pair.
 */
using System;

namespace Geospatial.Rasters.Kernels {
    public delegate TOut NeighborKernel<TIn, TOut>(TIn from, TIn to) where TIn : unmanaged, IEquatable<TIn> where TOut : unmanaged;
}
