using System;
using System.Collections.Generic;

namespace Geospatial.Rasters
{
    /// <summary>
    /// A time-series resampler bound to a raster definition: band n holds timestep n.
    /// </summary>
    public interface ITimeSeriesRaster<T> : ITimeSeriesResampler<T>, IBandedRaster<T>, ISurface<T>, IRasterDefinition where T : struct
    { }

    /// <summary>
    /// An accumulated resampler bound to a raster definition.
    /// </summary>
    public interface IAccumulatedRasterizer<T> : IAccumulatedResampler<T>, ISurface<T>, IRasterDefinition where T : struct
    { }

    /// <summary>
    /// A velocity resampler bound to a raster definition.
    /// </summary>
    public interface IVelocityRasterizer<T> : IVelocityResampler<T>, ISurface<T>, IRasterDefinition where T : struct
    { }

    /// <summary>
    /// A banded data source whose band n was recorded at Times[n].
    /// </summary>
    public interface ITimeSeriesRasterDataSource<T> : IBandedRasterDataSource<T> where T : struct, IEquatable<T>
    {
        IReadOnlyList<DateTime> Times { get; }
    }

    /// <summary>
    /// A multi-band raster provider whose band n was recorded at Times[n].
    /// </summary>
    public interface ITimeSeriesRasterProvider<T> : IMultiBandRasterProvider<T> where T : unmanaged, IEquatable<T>
    {
        IReadOnlyList<DateTime> Times { get; }
    }
}
