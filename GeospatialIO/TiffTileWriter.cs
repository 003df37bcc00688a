using Geospatial.Rasters;

namespace Geospatial.IO
{
    public partial class TiffTileWriter<T> : ITileWriter<T> where T : unmanaged, IEquatable<T>
    {
        /// <summary>
        /// Every writer uses fixed 256x256 tiles.
        /// </summary>
        public const int TileSize = 256;

        /// <summary>
        /// Can the WriteTile method parallelize efficiently?
        /// Depends on the implementation.
        /// </summary>
        public bool CanWriteTilesInParallel => true;

        /// <summary>
        /// Write the tile data to the file....
        /// </summary>
        /// <param name="tileIdx"></param>
        /// <param name="data"></param>
        public void WriteTile(Pixel tileIdx, T[] data) => _file.WriteTile(_directory, tileIdx.To1D(TiledRasterDefinition.Cols), data);

        /// <summary>
        /// Gets the location where the tiff file will be written.
        /// </summary>
        public string Filename { get; }

        public RasterDefinition TiledRasterDefinition { get; }

        public RasterDefinition WorldRasterDefinition { get; }

        public TiffTileWriter(string filename, RasterDefinition worldRaster)
        {
            Filename = filename;
            WorldRasterDefinition = worldRaster;
            // One cell of this grid is one tile. A 600x600 world raster gives 3x3 tiles, with the
            // last row and column only partly covered.
            TiledRasterDefinition = WorldRasterDefinition.TiledRaster(TileSize);
        }

        /// <summary>
        /// Write the tile at position described by 
        /// comlumn first order..
        /// like 0 1 2
        ///      3 4 5
        ///      6 7 8
        /// Note:
        /// This overload is a convienence to WriteTile(int tileRow, int tileCol, T[] data)
        /// based on a call to this.TiledRasterDefinition.CellIndex2D(tileIdx)
        /// </summary>
        /// <param name="tileIdx"></param>
        /// <param name="data"></param>
        public void WriteTile(int tileIdx, T[] data)
        {
            // The flat index is converted to row and column through the tile grid's CellIndex2D.
            WriteTile(TiledRasterDefinition.CellIndex2D(tileIdx), data);
        }

        /// <summary>
        /// Write the tile at position (tileRow, tileCol) assuming 
        /// comlumn first order..
        /// like 0 1 2
        ///      3 4 5
        ///      6 7 8
        /// Note:
        /// This overload is a convienence to WriteTile(Pixel tileIdx, T[] data)
        /// based on a call to new Pixel(tileRow, tileCol)
        /// </summary>
        /// <param name="tileRow"></param>
        /// <param name="tileCol"></param>
        /// <param name="data"></param>
        public void WriteTile(int tileRow, int tileCol, T[] data)
        {
            WriteTile(new Pixel(tileRow, tileCol), data);
        }

        /// <summary>
        /// Gets the RasterDefinition for a tile at the specified tileIdx from this.TileProvider
        /// </summary>
        /// <param name="tileIdx"></param>
        /// <returns></returns>
        public RasterDefinition GetTileRasterDefinition(Pixel tileIdx)
        {
            // One tile's extent split into TileSize by TileSize cells. Edge tiles can reach past
            // the world raster.
            return new RasterDefinition(TiledRasterDefinition.CellExtent(tileIdx), TileSize, TileSize);
        }
    }
}
