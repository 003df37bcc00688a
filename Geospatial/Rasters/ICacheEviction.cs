/*
 * A single call that drops whatever a raster implementation holds cached.
 */
namespace Geospatial.Rasters {
    public interface ICacheEviction {
        void EvictCache();
    }
}
