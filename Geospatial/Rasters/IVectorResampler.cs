/*
 * Resampling surface that also reports an independence flag and its perimeter as complex polygons.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;

namespace Geospatial.Rasters {
    public interface IVectorResampler<T> : IResample<T>, ISurface<T> where T : unmanaged, IEquatable<T> {
        bool IsIndependent { get; }
        IReadOnlyList<ComplexPolygon> PerimeterRing { get; }
    }
}
