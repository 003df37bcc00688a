namespace Geospatial.Rasters
{
    public static class RasterDefinitionExtensions
    {
        /// <summary>True for a missing raster (null, which is RasterDefinition.NullRaster).</summary>
        public static bool IsNull(this RasterDefinition raster) => raster is null;

        /// <summary>
        /// The world-to-pixel transform of the raster: world (x, y) goes to (column, row) in cells,
        /// measured from the upper-left corner, rows counting down.
        /// </summary>
        public static Geospatial.Rasters.Convolution.Matrix3x3D AsTransformationMatrix3x3D(this RasterDefinition raster)
        {
            double inv = 1.0 / raster.CellSize;
            return new Geospatial.Rasters.Convolution.Matrix3x3D(
                inv, 0, -raster.MinX * inv,
                0, -inv, raster.MaxY * inv,
                0, 0, 1);
        }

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
