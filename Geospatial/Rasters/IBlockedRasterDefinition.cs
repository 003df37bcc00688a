/*
 * Adds a BlockSize to the raster definition contract.
 */
namespace Geospatial.Rasters {
    public interface IBlockedRasterDefinition : IRasterDefinition {
        BlockSize BlockSize { get; }
    }
}
