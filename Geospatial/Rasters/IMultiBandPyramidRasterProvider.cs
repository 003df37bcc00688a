/*
 * Exposes one multi-band raster provider per pyramid level, as an array.
 */
namespace Geospatial.Rasters {
    public interface IMultiBandPyramidRasterProvider<T> where T : unmanaged, System.IEquatable<T> {
        IMultiBandRasterProvider<T>[] PyramidLevel { get; }
    }
}
