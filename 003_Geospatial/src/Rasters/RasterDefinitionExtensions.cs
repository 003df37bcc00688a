namespace Geospatial.Rasters
{
    public static class RasterDefinitionExtensions
    {
        /// <summary>True for a missing raster (null, which is RasterDefinition.NullRaster).</summary>
        public static bool IsNull(this RasterDefinition raster) => raster is null;

        /// <summary>The number of blocks across the raster, counting a partial block at the edge.</summary>
        public static int GetBlocksWide(this RasterDefinition raster, BlockSize bs)
        {
            raster.GetBlockDimensions(bs, out int blocksWide, out _);
            return blocksWide;
        }

        /// <summary>The number of blocks down the raster, counting a partial block at the edge.</summary>
        public static int GetBlocksTall(this RasterDefinition raster, BlockSize bs)
        {
            raster.GetBlockDimensions(bs, out _, out int blocksTall);
            return blocksTall;
        }
    }
}
