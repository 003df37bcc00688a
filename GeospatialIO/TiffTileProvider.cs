using System;
using System.Runtime.InteropServices;
using Utility;
using Utility.Memory;
using Geospatial.Rasters;
using Geospatial.Vectors;
using TiffBinaryReader;
using System.Linq;

namespace Geospatial.IO
{
    /// <summary>
    /// An abstract type for working with Tiffs in a pyramid with an internal cache.
    /// </summary>
    /// <typeparam name="T"></typeparam>
    internal abstract class TiffTileProvider<T> : ITileProvider<T>, ISurface<T> where T : unmanaged
    {
        /// <summary>
        /// Cache keys are row-major tile indexes within this one pyramid level.
        /// </summary>
        private readonly ICacheManager<int, T[]> _tileCache;
        /// <summary>
        /// The byte size of T, used to turn element counts into byte counts for Buffer.BlockCopy.
        /// </summary>
        private readonly int _sizeofT; //Cache the value, because we need it a lot.
        private readonly int _pyramidLevel;

        protected abstract void ReadTileInternal(int pyramidLevel, int tileIdx, ref T[] buffer);

        /// <summary>
        /// Error message if something went wrong.
        /// </summary>
        public string ErrorMessage { get; private set; }

        /// <summary>
        /// If there is no location information found in the file, this will be set to false,
        /// and the .RasterDefinition will have a Top equal to the number of rows and a cellsize of 1.
        /// </summary>
        public bool IsGeoReferenced { get; private set; }

        /// <summary>
        /// The raster definition of the grid of tiles.
        /// </summary>
        public RasterDefinition TiledRasterDefinition { get; private set; }

        /// <summary>
        /// Gets the underlying raster definition in native projection units.
        /// </summary>
        public RasterDefinition RasterDefinition { get; private set; }

        /// <summary>
        /// Gets the underlying raster extent.
        /// </summary>
        public Extent ValidExtent => RasterDefinition.Extent;

        /// <summary>
        /// Gets or sets the no data value.
        /// </summary>
        /// <value>The no data value.</value>
        public T? NoDataValue { get; set; }

        /// <summary>
        /// The number of tiles
        /// </summary>
        public int TileCount => TiledRasterDefinition.CellCount;

        /// <summary>
        /// The number of cells along each side of a tile
        /// </summary>
        public int TileSize { get; private set; }

        /// <summary>
        /// Is it possible to read the tiles in parallel, or do we need to
        /// synchronize threads due to underling read issues?
        /// </summary>
        public abstract bool CanReadTilesInParallel { get; }

        /// <summary>
        /// An abstract type for working with Tiffs in a pyramid with an internal cache.
        /// </summary>
        /// <param name="td"></param>
        /// <param name="cache"></param>
        public TiffTileProvider(TiffDirectory td, ICacheManager<int, T[]> cache)
        {
            // Initialize must run first, because it sets TileSize and TiledRasterDefinition, which
            // ReadTile depends on.
            Initialize(td);
            // The directory index doubles as the pyramid level passed to ReadTileInternal.
            _pyramidLevel = (int)td.DirectoryIndex;
            _sizeofT = Marshal.SizeOf<T>();
            _tileCache = cache;
        }

        private void Initialize(TiffDirectory dir)
        {
            RasterDefinition = TryReadRasterInfo(dir);
            IsGeoReferenced = true;
            if (RasterDefinition == null)
            {
                IsGeoReferenced = false;

                // If the geotiff file is not referenced then make sure it still has a valid rasterdefinition.
                int nRows = (int)dir.Metadata.ImageHeight;
                int nCols = (int)dir.Metadata.ImageWidth;
                // A fallback grid with cellsize 1 and origin at (0, rows). A 100-row image spans Y
                // from 0 to 100.
                RasterDefinition = new RasterDefinition(new Point(0, nRows), 1, nRows, nCols);
            }

            // Each Directory here is a 'level' in the Tiff Pyramid
            int tr = dir.Metadata.TileWidth;
            int tc = dir.Metadata.TileHeight;
            // TileWidth is stored in tr and TileHeight in tc. Only square tiles get past this
            // check, so the swap does no harm.
            if (tr != tc)
            {
                throw new NotSupportedException("TileWidth must match TileHeight currently.");
            }

            TileSize = tr;

            // Check for tiles
            TiledRasterDefinition = RasterDefinition.TiledRaster(TileSize);

            // Check for reading
            if (!dir.CanReadData)
            {
                // A directory that cannot be read still builds the provider. The failure is only
                // recorded in ErrorMessage.
                ErrorMessage = dir.ErrorStatus;
            }
        }

        /// <summary>
        /// Given the supplied TiffDirectory, attempt to Try to read the basic location and cellsize info.
        /// </summary>
        /// <param name="dir"></param>
        /// <returns></returns>
        public static RasterDefinition TryReadRasterInfo(TiffDirectory dir)
        {
            // Pyramid Level 0 Has that info, but the other directories have to get it from the level 0 directory.
            if (dir.DirectoryIndex == 0)
            {
                // The model raster position information is stored in a tag with .TagType.Name of "ModelTiePoint"
                var tag = dir.Metadata.Tags.FirstOrDefault(t => t.TagType.Name == "ModelTiePoint");
                if (tag == null)
                    return null;

                var vals = tag.ValuesAs<double>();
                double left = vals[3];
                double top = vals[4];

                // The model raster cellsize information is stored in a tag with .TagType.Name of "ModelPixelScale"
                tag = dir.Metadata.Tags.FirstOrDefault(t => t.TagType.Name == "ModelPixelScale");
                if (tag == null)
                    return null;

                var cellsize = tag.ValuesAs<double>()[0];

                int rows = (int)dir.Metadata.ImageHeight;
                int cols = (int)dir.Metadata.ImageWidth;

                return new RasterDefinition(new Point(left, top), cellsize, rows, cols);
            }

            // Level 0 is appropriate *except* for row/cols
            var defLevel0 = TryReadRasterInfo(dir.Tiff.Directories[0]);
            if (defLevel0 == null)
                return null;

            int nr = (int)dir.Metadata.ImageHeight;
            int nc = (int)dir.Metadata.ImageWidth;

            // Same extent with fewer rows and cols, so the cellsize grows. A 1000-column level 0
            // at cellsize 1 gives a 500-column level with cellsize 2.
            return new RasterDefinition(defLevel0.Extent, nr, nc);
        }

        /// <summary>
        /// Get the tile specified by the tileIndex.
        /// </summary>
        /// <param name="tileIdx"></param>
        /// <param name="data"></param>
        public virtual void ReadTile(Pixel tileIdx, ref T[] data)
        {
            var idx1D = tileIdx.To1D(TiledRasterDefinition.Cols);

            // The caller's buffer is resized to one full tile of TileSize squared cells.
            Utility.Buffers.EnsureArraySize(ref data, TileSize * TileSize);

            // A tile is read from the file only on a cache miss. Later calls reuse the cached
            // array, so callers get a copy and must not expect a shared reference.
            T[] tileBuf = _tileCache.GetOrMake(idx1D, () =>
            {
                // If the file is truncated and can't be read, we will
                // report some fraction of the array as uninitialized.
                // The calling code should account for limited user errors like this.
                T[] tmp = null;
                ReadTileInternal(_pyramidLevel, idx1D, ref tmp);
                return tmp;
            });

            // Copies the cached tile's own length in bytes. A shorter tile from a truncated file
            // leaves the rest of data untouched.
            Buffer.BlockCopy(tileBuf, 0, data, 0, tileBuf.Length * _sizeofT);
        }
    }
}
