/*
 * Loads GeoTIFF rasters with the TiffBinaryReader, always from the first directory, and takes the
 * georeferencing from its ModelTiePoint and ModelPixelScale tags. TryReadTiff copies every tile
 * into one float array, TryReadTiffTiles keeps the tiles as separate buffers in a
 * MemoryTileProvider, and TryReadTiffFiles collects whole-file reads into a
 * PrioritizedRasterCollection. TryGetBestRasterizer opens a file with GDAL and switches to the
 * native TIFF reader when the file is a float GeoTIFF that reader can read.
 */
using Geospatial.GDALAssist;
using Geospatial.Rasters;
using Geospatial.Vectors;
using System;
using System.IO;
using System.Linq;
using TiffBinaryReader;
using Utility;

namespace Geospatial.IO
{
    public static class RasterReader
    {
        /// <summary>
        /// Gives null if the file does not exist or lacks the georeferencing tags; errors raised
        /// while reading the TIFF are not caught.
        /// </summary>
        public static MemoryRaster<float> TryReadTiff(string filename)
        {
            if (!File.Exists(filename))
                return null;

            using (var tif = new TiffFile(filename))
            {
                var dir = tif.Directories[0];
                var rd = TryReadRasterInfo(dir);
                if (rd == null)
                    return null;

                var rows = rd.Rows;
                var cols = rd.Cols;
                var cellsize = rd.CellSize;
                var pixels = new float[rows * cols];
                // Cells that no tile copy reaches keep -9999.
                Utility.Buffers.ArraySetAll(pixels, -9999f);

                var cellsPerTile = dir.Metadata.NumberCellsPerTile;
                var tileBuf = new float[cellsPerTile];

                // The tile side is the square root of the cells per tile, so the tiles are taken
                // as square: 65536 cells gives a side of 256.
                var tileCols = (int)System.Math.Sqrt(cellsPerTile);
                // A grid with one cell per tile that shares the raster's upper-left corner: with
                // cellsize 2 and 256-cell tiles, each cell spans 512 units.
                var wrld = new RasterDefinition(rd.Extent.UpperLeft, cellsize * tileCols, dir.Metadata.TilesTall, dir.Metadata.TilesWide);

                for (int tileRow = 0; tileRow < dir.Metadata.TilesTall; tileRow++)
                {
                    for (int tileCol = 0; tileCol < dir.Metadata.TilesWide; tileCol++)
                    {
                        // Row-major tile index: with 4 tiles across, row 1, column 2 gives index
                        // 6.
                        int tileIdx = tileRow * dir.Metadata.TilesWide + tileCol;
                        dir.GetTile(tileIdx, ref tileBuf);

                        var tileRd = wrld.GetCellRasterDefinition(tileIdx, tileCols);

                        // The tile's definition and buffer are the source, and rd with pixels is
                        // the target; tileBuf is reused for the next tile once the copy is done.
                        RasterOperations.CopyTo(tileRd, tileBuf, rd, pixels);
                    }
                }

                return new MemoryRaster<float>(rd, pixels);
            }
        }

        public static MemoryTileProvider TryReadTiffTiles(string filename)
        {
            if (!File.Exists(filename))
                return null;

            using (var tif = new TiffFile(filename))
            {
                var dir = tif.Directories[0];
                var rd = TryReadRasterInfo(dir);
                if (rd == null)
                    return null;

                var rows = rd.Rows;
                var cols = rd.Cols;
                var cellsize = rd.CellSize;
                var tileSide = (int)System.Math.Sqrt(dir.Metadata.NumberCellsPerTile);

                var wrld = new RasterDefinition(rd.Extent.UpperLeft, cellsize * tileSide, dir.Metadata.TilesTall, dir.Metadata.TilesWide);
                var tileProvider = new MemoryTileProvider(rd, wrld, tileSide);

                for (int tileRow = 0; tileRow < dir.Metadata.TilesTall; tileRow++)
                {
                    for (int tileCol = 0; tileCol < dir.Metadata.TilesWide; tileCol++)
                    {
                        int tileIdx = tileRow * dir.Metadata.TilesWide + tileCol;
                        // Starts as a new null reference for each tile, so the buffer handed to
                        // SetTile is not reused for the next tile.
                        float[] tileBuf = null;
                        dir.GetTile(tileIdx, ref tileBuf);

                        tileProvider.SetTile(tileRow, tileCol, tileBuf);
                    }
                }

                return tileProvider;
            }
        }

        public static RasterDefinition TryReadRasterInfo(string filename)
        {
            using (var tif = new TiffFile(filename))
            {
                return TryReadRasterInfo(tif.Directories[0]);
            }
        }

        /// <summary>
        /// Left and top come from elements 3 and 4 of ModelTiePoint, and rows and cols from the
        /// image height and width; null if either tag is missing.
        /// </summary>
        public static RasterDefinition TryReadRasterInfo(TiffDirectory dir)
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

            // Only the first ModelPixelScale value is used, so the same cellsize applies along
            // both axes.
            var cellsize = tag.ValuesAs<double>()[0];

            int rows = (int)dir.Metadata.ImageHeight;
            int cols = (int)dir.Metadata.ImageWidth;

            return new RasterDefinition(new Point(left, top), cellsize, rows, cols);
        }

        /// <summary>
        /// Opens band 1 of a raster file as T, or gives null when GDAL cannot open it. A float GeoTIFF
        /// that the native TIFF reader can read is read by it (tiles in parallel: canFit is true) unless
        /// the GDAL driver is suggested; anything else is read through GDAL, one call at a time.
        /// cleanup holds what must stay open while the raster is read.
        /// </summary>
        public static IRaster<T> TryGetBestRasterizer<T>(string filename, out bool canFit, out IDisposable cleanup, string suggestedDriver = null)
            where T : unmanaged, IEquatable<T>
        {
            // cleanup keeps whatever GDALRaster.TryOpen returned, and the method gives null when
            // that is not a GDALRaster.
            canFit = false;
            cleanup = GDALRaster.TryOpen(filename);
            if (cleanup is not GDALRaster gdr)
                return null;

            bool native = false;
            // The native path requires all of these: the GDAL driver not suggested, T and the band
            // type both float, the GTiff driver, and a first directory that TiffFile can read. The
            // TiffFile is opened only for that check and is closed straight away.
            if (suggestedDriver != RasterFileConverterConfig.GDALDriver && typeof(T) == typeof(float)
                && gdr.DriverShortName == "GTiff" && gdr.GetDataType() == typeof(float))
                using (var tif = new TiffFile(filename))
                    native = tif.Directories[0].CanReadData;
            if (native)
            {
                // GDAL is closed and cleanup is replaced, so the caller disposes only the data
                // source the returned raster reads from.
                gdr.Dispose();
                var tds = new FloatTiffDataSource(filename);
                cleanup = tds;
                canFit = true;
                // This cast is valid because the condition above admits only T equal to float.
                return (IRaster<T>)tds.PyramidLevel[0].AsRasterizer();
            }

            var bands = new GdalBandedRaster<T>(gdr);
            return bands.AsResampler(0).AsRaster(bands.RasterDefinition);
        }

        /// <summary>
        /// Each file is read whole into memory and added in argument order; files that TryReadTiff
        /// cannot read are skipped without an error.
        /// </summary>
        public static PrioritizedRasterCollection TryReadTiffFiles(params string[] files)
        {
            var prioritizedSurface = new PrioritizedRasterCollection();

            foreach (var file in files)
            {
                var rf = TryReadTiff(file);
                if (rf != null)
                    prioritizedSurface.Add(rf);
            }

            return prioritizedSurface;
        }

    }
}
