using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    /// <summary>
    /// Represents the resample traits for a spatial entity. Supports resampling to either a single poly
    /// (via Resample(ResampleSettingsBase, out T) or a list of polygons (via Resample(ResampleSettingsBase, out T[]).
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public interface IResample<T> : ISurface<T> where T : struct
    {
        /// <summary>
        /// outData is by ref, so an implementation may allocate or resize it.
        /// </summary>
        void Resample(ResampleArgs args, ref T[] outData);
        /// <summary>
        /// The result has one value per point, in input order.
        /// </summary>
        T[] SamplePoints(IList<Point> points);
    }
}
