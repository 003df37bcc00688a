/*
 * Reads, writes and converts single-precision tiled TIFF rasters. Static helpers stream tiles from
 * a source (another TIFF, a raw float grid with a text header, or an in-memory 2D array) into a
 * FloatTiffWriter, or bin a file's level-0 values into a histogram. The bin range comes from the
 * min and max already embedded in the file, and the counts are written back into its GDAL metadata
 * XML. Each writer instance picks one value transform (ROUND) in its constructor. Every WriteTile
 * call applies it in place to the tile's valid region, optionally collecting per-tile statistics,
 * and Dispose merges those statistics into GDAL tags before the base class is disposed.
 */
using BitMiracle.LibTiff.Classic;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using Geospatial.Rasters;
using System.IO;
using System.Xml.Linq;

namespace TiffAssist
{
    /// <summary>
    /// Float writer that keeps one optional rounding and range-cutoff transform per instance and
    /// accumulates per-tile statistics for Dispose when statistics tracking is on.
    /// </summary>
    public class FloatTiffWriter : TiffWriter<float>
    {
        /// <summary>
        /// Transform applied to each non-nodata value of a tile's valid region. It is null only
        /// when no rounding and no cutoff were requested, and then rounding is skipped entirely. It
        /// is set once by the constructor and only read afterwards, including from parallel row
        /// loops.
        /// </summary>
        private Func<float, float> ROUND;

        #region Constants related to Binary File Conversion

        /// <summary>
        /// Header keys for the raw float grid conversion in CreateFromFLT. Each one is matched
        /// case-sensitively against the start of a header line, and the rest of the line is trimmed
        /// and parsed.
        /// </summary>
        private const string NColsHDRTag = @"ncols";
        private const string NRowsHDRTag = @"nrows";
        private const string ByteOrderHDRTag = @"byteorder";
        private const string NoDataHDRTag = @"NODATA_value";

        #endregion

        /// <summary>
        /// Root element name used when the file has no GDAL XML yet, so the histogram Item still
        /// has a parent to live in.
        /// </summary>
        private const string GdalMetadataTagName = "GDALMetadata";

        /// <summary>
        /// Copies level 0 of a float TIFF tile by tile into a new file. Source nodata, NaN and
        /// infinity become the destination nodata, and every other value is multiplied by
        /// verticalStretchFactor. Both the reader and the writer are using-declarations, so an
        /// early return on cancellation still disposes them, and the writer's Dispose still writes
        /// the statistics gathered so far.
        /// </summary>
        public static void CopyData(string srcFilename, string destFilename, TiffMetadata<float> destMetadata, float verticalStretchFactor, Utility.Progress.ProgressReporter reporter, string appendArgs = "")
        {
            // Clears any previous output before the writer is created; File.Delete does not throw
            // when the file is absent.
            File.Delete(destFilename);

            if (reporter == null)
                reporter = Utility.Progress.ProgressReporter.None();

            using FloatTiffReader srcReader = new FloatTiffReader(srcFilename);
            int numTilesTall = srcReader.GetNumTilesTall(0);
            int numTilesWide = srcReader.GetNumTilesWide(0);
            int tileHeight = srcReader.GetTileHeight(0);
            int tileWidth = srcReader.GetTileWidth(0);
            int imageWidth = srcReader.GetImageWidth(0);
            int imageHeight = srcReader.GetImageHeight(0);

            float nodata = srcReader.GetNoData(0);

            // Tiles are copied one-to-one by index, so source and destination must share the same
            // tile grid.
            if (destMetadata.TileWidth != tileWidth || destMetadata.TileHeight != tileHeight)
                throw new NotImplementedException("Converting to a file with a different tile size is not currently supported.");

            using FloatTiffWriter tiffWriter = new FloatTiffWriter(destFilename, imageWidth, imageHeight, true, destMetadata, appendArgs);

            // One buffer is reused for every tile; GetTile fills it through the ref parameter.
            float[] tile = new float[srcReader.GetTileHeight(0) * srcReader.GetTileWidth(0)];
            for (int tileRow = 0; tileRow < numTilesTall; tileRow++)
            {
                for (int tileCol = 0; tileCol < numTilesWide; tileCol++)
                {
                    // Tiles are numbered row-major; for example, with 4 tiles across, row 2 column
                    // 1 is tile 9.
                    int tileNum = tileRow * numTilesWide + tileCol;
                    srcReader.GetTile(0, tileNum, ref tile);

                    for (int i = 0; i < tile.Length; i++)
                    {
                        float val = tile[i];
                        // Nodata replacement runs before stretching, so the stretch loop can
                        // recognise and skip those cells.
                        if (val == nodata || float.IsNaN(val) || float.IsInfinity(val))
                            tile[i] = destMetadata.NoDataValue;
                    }

                    // Any value equal to the destination nodata is left unscaled, including a
                    // genuine source value that happens to equal it.
                    if (verticalStretchFactor != 1)
                    {
                        for (int i = 0; i < tile.Length; i++)
                        {
                            if (tile[i] != destMetadata.NoDataValue)
                                tile[i] = tile[i] * verticalStretchFactor;
                        }
                    }

                    tiffWriter.WriteTile(tileNum, tile);

                    // Cancellation and progress are checked only on every 50th tile index,
                    // starting with tile 0. On a 10x10 grid, tile 50 reports (51*100)/100 = 51
                    // percent.
                    if (tileNum % 50 == 0)
                    {
                        if (reporter.CancelRequested)
                            return;

                        // Same value as tileNum, because tiles are visited in row-major order.
                        int completedTiles = tileRow * numTilesWide + tileCol;
                        int progPercentage = (int)(100f * (completedTiles + 1) / (numTilesTall * numTilesWide));
                        reporter.ReportProgress(progPercentage);
                    }
                }
            }
        }

        /// <summary>
        /// Converts a raw float grid (row-major, 4 bytes per value) into a tiled TIFF, using the
        /// sibling .hdr file for width, height and nodata. Cells outside the image in edge tiles
        /// are filled with the metadata nodata value.
        /// </summary>
        public static void CreateFromFLT(string FLTFileName, string TiffFileName, TiffMetadata<float> Metadata)
        {
            string hdrpath = Path.ChangeExtension(FLTFileName, "hdr");
            if (!File.Exists(hdrpath))
                throw new Exception($"No HDR File detected for {FLTFileName}, expected file {hdrpath}");

            string[] header = File.ReadAllLines(hdrpath);
            int imagewidth = -1, imageheight = -1;
            string byteorder = null;
            // Target nodata written to the TIFF; the constructor below rejects NaN, so it is never
            // NaN once the tiles are processed.
            float nodata = Metadata.NoDataValue;
            // Stays NaN when the header has no NODATA_value line; the remapping further down
            // depends on that.
            float readerNodataValue = float.NaN;
            for (int i = 0; i < header.Length; i++)
            {
                string line = header[i];
                // Header lines are matched by prefix only. Convert.ToInt32 and Convert.ToSingle
                // parse with the current culture.
                if (line.Length >= NColsHDRTag.Length && line.Substring(0, NColsHDRTag.Length) == NColsHDRTag)
                {
                    line = line.Substring(NColsHDRTag.Length).Trim();
                    imagewidth = Convert.ToInt32(line);
                }
                else if (line.Length >= NRowsHDRTag.Length && line.Substring(0, NRowsHDRTag.Length) == NRowsHDRTag)
                {
                    line = line.Substring(NRowsHDRTag.Length).Trim();
                    imageheight = Convert.ToInt32(line);
                }
                else if (line.Length >= ByteOrderHDRTag.Length && line.Substring(0, ByteOrderHDRTag.Length) == ByteOrderHDRTag)
                {
                    line = line.Substring(ByteOrderHDRTag.Length).Trim();
                    byteorder = line;
                }
                else if (line.Length >= NoDataHDRTag.Length && line.Substring(0, NoDataHDRTag.Length) == NoDataHDRTag)
                {
                    line = line.Substring(NoDataHDRTag.Length).Trim();
                    readerNodataValue = Convert.ToSingle(line);
                }
            }

            // Any failure while deleting the old output is rethrown as a generic exception, and
            // the original exception is dropped.
            try { if (File.Exists(TiffFileName)) File.Delete(TiffFileName); }
            catch { throw new Exception($"Could not delete file {TiffFileName}"); }

            // This writer is not in a using block; the explicit Dispose at the end is what writes
            // the statistics and tags.
            FloatTiffWriter writer = new FloatTiffWriter(TiffFileName, imagewidth, imageheight, true, Metadata);
            int tilescross = writer.GetNumTilesWide(0);
            int tilesrows = writer.GetNumTilesTall(0);
            using (FileStream filestream = new FileStream(FLTFileName, FileMode.Open))
            {
                for (int rowstile = 0; rowstile < tilesrows; rowstile++)
                {
                    for (int colstile = 0; colstile < tilescross; colstile++)
                    {
                        // The tile is prefilled with nodata so that columns and rows past the
                        // image edge keep nodata after the partial reads.
                        float[] tile = new float[Metadata.TileWidth * Metadata.TileHeight];
                        for (int i = 0; i < tile.Length; i++)
                        {
                            tile[i] = nodata;
                        }
                        byte[] buffer = new byte[Metadata.TileWidth * Metadata.TileHeight * 4];
                        // Copies the nodata fill into the byte buffer, so any part of the buffer
                        // that is never read still decodes to nodata.
                        Buffer.BlockCopy(tile, 0, buffer, 0, buffer.Length);

                        for (int i = 0; i < Metadata.TileHeight; i++)
                        {
                            // Stops at the image bottom in the last tile row; the remaining rows
                            // keep the nodata fill.
                            if (rowstile * Metadata.TileHeight + i >= imageheight)
                                break;
                            int readLength = 4 * Metadata.TileWidth;
                            // Trims the read for the last tile column. For example, width 1000
                            // with tile width 256 at colstile 3 gives 768+256 = 1024 > 1000, so
                            // readLength is 4*(1000-768) = 928 bytes, which is 232 values.
                            if (colstile * Metadata.TileWidth + Metadata.TileWidth > imagewidth)
                                readLength = 4 * (imagewidth - colstile * Metadata.TileWidth);
                            // Byte offset of the first value of this tile row segment; the row
                            // product is done in long. For example, row 5 with colstile 1, tile
                            // width 256 and width 1000 gives 4*(5*1000+256) = 21024.
                            filestream.Position = 4L * ((long)(rowstile * Metadata.TileHeight + i) * imagewidth + colstile * Metadata.TileWidth);
                            // Each image row lands at its own stride in the buffer, i*TileWidth*4
                            // bytes; a short read is treated as end of file.
                            int numbytesread = filestream.Read(buffer, i * Metadata.TileWidth * 4, readLength);
                            if (numbytesread != readLength)
                                throw new Exception("Unexpected EOF.");
                        }
                        // Reinterprets the filled bytes as floats in the machine's byte order.
                        Buffer.BlockCopy(buffer, 0, tile, 0, buffer.Length);

                        // Remaps the header's nodata marker to the metadata nodata, but only when
                        // the header supplied one and it differs.
                        if (!float.IsNaN(readerNodataValue) && readerNodataValue != nodata)
                        {
                            for (int i = 0; i < tile.Length; i++)
                            {
                                if (tile[i] == readerNodataValue)
                                    tile[i] = nodata;
                            }
                        }
                        else if (float.IsNaN(readerNodataValue) && !float.IsNaN(nodata))
                        {
                            for (int i = 0; i < tile.Length; i++)
                            {
                                if (float.IsNaN(tile[i]))
                                    tile[i] = nodata;
                            }
                        }

                        writer.WriteTile(rowstile * tilescross + colstile, tile);
                    }
                }
            }
            // Dispose flushes the GDAL statistics and tags for the new file.
            writer.Dispose();
        }

        /// <summary>
        /// Writes a [row, col] array as a tiled TIFF. It defaults to nodata -9999 with no rounding,
        /// and pads partial edge tiles with nodata.
        /// </summary>
        public static void Write(string tiffFilename, float[,] data, TiffMetadata<float> metadata = null)
        {
            if (metadata == null)
                metadata = new TiffMetadata<float>(-9999, RoundTo.NoRounding);

            int ncols = data.GetLength(1);
            int nrows = data.GetLength(0);

            // Template of nodata values, copied over the working tile before each tile so stale
            // values from the previous tile never leak into padding.
            var noDataTile = new float[metadata.TileHeight, metadata.TileWidth];
            for (int row = 0; row < metadata.TileHeight; row++)
                for (int col = 0; col < metadata.TileWidth; col++)
                    noDataTile[row, col] = metadata.NoDataValue;

            float[,] tile = new float[metadata.TileHeight, metadata.TileWidth];
            using (FloatTiffWriter writer = new FloatTiffWriter(tiffFilename, ncols, nrows, true, metadata))
            {
                int tilescols = writer.GetNumTilesWide(0);
                int tilesrows = writer.GetNumTilesTall(0);

                for (int r = 0; r < tilesrows; r++)
                {
                    for (int c = 0; c < tilescols; c++)
                    {
                        // Buffer.BlockCopy accepts multidimensional primitive arrays;
                        // tile.Length*4 bytes covers the whole tile.
                        Buffer.BlockCopy(noDataTile, 0, tile, 0, tile.Length * 4);

                        var rowOffset = r * metadata.TileHeight;
                        for (int row = 0; row < metadata.TileHeight; row++)
                        {
                            var srcRow = rowOffset + row;
                            // Past the data's last row, the rest of the tile keeps the nodata
                            // template.
                            if (srcRow >= nrows)
                                break;

                            var colOffset = c * metadata.TileWidth;
                            for (int col = 0; col < metadata.TileWidth; col++)
                            {
                                var srcCol = colOffset + col;
                                if (srcCol >= ncols)
                                    break;
                                tile[row, col] = data[srcRow, srcCol];
                            }
                        }

                        // WriteTile may round the reused tile in place, which is harmless because
                        // the template overwrites it on the next iteration.
                        writer.WriteTile(r * tilescols + c, tile);
                    }
                }
            }
        }

        #region Histogram

        /// <summary>
        /// Builds a histogram of all valid level-0 cells, excluding nodata, across NumBuckets equal
        /// bins between the file's embedded min and max. It then replaces any existing histogram
        /// Item in the GDAL XML and rewrites the tag. On cancellation it returns with partial
        /// Buckets and the file unchanged. It throws when the file has no embedded min or max.
        /// </summary>
        public static void ComputeSetHistogram(string TiffFilename, int NumBuckets, out int[] Buckets, Utility.Progress.ProgressReporter reporter)
        {
            if (reporter == null)
                reporter = Utility.Progress.ProgressReporter.None();

            Buckets = new int[NumBuckets];

            System.Xml.Linq.XElement GDALXML;
            using (FloatTiffReader tiffreader = new FloatTiffReader(TiffFilename))
            {
                tiffreader.ReadGDALStats(0, out var datamin, out var datamax, out var datamean, out var datastdev, out var datafracnd);

                if (Double.IsNaN(datamin) || Double.IsNaN(datamax))
                    throw new Exception("Target file: " + TiffFilename + " does not have embedded statistics.");

                var brange = datamax - datamin;
                var bincrement = brange / NumBuckets;

                // Maps a value to a bin, clamping out-of-range values to the end bins. For
                // example, with min 0, max 100 and 10 buckets, 37.5 goes to floor(3.75) = 3, 100
                // goes to 9, and -5 goes to 0. When min equals max, values at or below min go to
                // bin 0 and values above go to the last bin.
                Func<double, int> binindex = (double val) =>
                {
                    double actval = val - datamin;
                    if (actval <= 0)
                        return 0;
                    if (actval >= brange)
                        return NumBuckets - 1;
                    return (int)Math.Floor(actval / bincrement);
                };

                // sequential version
                int level = 0;
                int numTiles = tiffreader.GetNumTiles(level);
                int tileWidth = tiffreader.GetTileWidth(level);
                int tileHeight = tiffreader.GetTileHeight(level);
                float noData = tiffreader.GetNoData(level);
                float[,] tile = new float[tileHeight, tileWidth];
                for (int tileNum = 0; tileNum < numTiles; tileNum++)
                {
                    if (reporter.CancelRequested)
                        return;

                    // Edge tiles contain padding beyond the image, so only the valid width and
                    // height are counted.
                    tiffreader.GetValidRegion(level, tileNum, out var validWidth, out var validHeight);

                    tiffreader.GetTile(level, tileNum, ref tile);
                    for (int yind = 0; yind < validHeight; yind++)
                    {
                        for (int xind = 0; xind < validWidth; xind++)
                        {
                            if (tile[yind, xind] != noData) Buckets[binindex(tile[yind, xind])]++;
                        }
                    }
                    reporter.ReportProgress((int)((float)((tileNum + 1) * 100) / numTiles));
                }

                // The XML is read while the reader is open, and the new tag is written only after
                // the reader's using block has ended.
                GDALXML = tiffreader.GetGDALXML(0);
                if (GDALXML == null)
                    GDALXML = new System.Xml.Linq.XElement(FloatTiffWriter.GdalMetadataTagName);
            }

            // Serialises the counts as pipe-separated integers, for example "12|40|7".
            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < Buckets.Length; i++)
            {
                sb.Append(Buckets[i].ToString());
                if (i != Buckets.Length - 1)
                    sb.Append("|");
            }

            // Removing every existing Item with the histogram name keeps a single histogram entry
            // after repeated runs.
            var histElements = GDALXML.Elements("Item").Where(el => (string)el.Attribute("name") == TiffBase.HISTOGRAM_NAME);
            histElements.Remove();
            System.Xml.Linq.XElement xEl = new System.Xml.Linq.XElement("Item");
            xEl.SetAttributeValue("name", TiffBase.HISTOGRAM_NAME);
            xEl.Value = sb.ToString();
            GDALXML.Add(xEl);

            TiffWriterBase.SetCustomTag(TiffFilename, 0, CustomTags.GDAL_METADATA, GDALXML.ToString());
        }

        /// <summary>
        /// Same histogram as ComputeSetHistogram, but only over the listed tile numbers; a tile
        /// listed twice is counted twice. Progress is computed from the tile number rather than
        /// from the position in the list, so it can jump around or end below 100.
        /// </summary>
        public static void ComputeSetHistogramPartial(string TiffFilename, int NumBuckets, out int[] Buckets, List<int> tilesToCount, Utility.Progress.ProgressReporter reporter)
        {
            if (reporter == null)
                reporter = Utility.Progress.ProgressReporter.None();

            Buckets = new int[NumBuckets];

            System.Xml.Linq.XElement GDALXML;
            using (FloatTiffReader tiffreader = new FloatTiffReader(TiffFilename))
            {
                tiffreader.ReadGDALStats(0, out var datamin, out var datamax, out var datamean, out var datastdev, out var datafracnd);

                if (Double.IsNaN(datamin) || Double.IsNaN(datamax))
                    throw new Exception("Target file: " + TiffFilename + " does not have embedded statistics.");

                var brange = datamax - datamin;
                var bincrement = brange / NumBuckets;

                Func<double, int> binindex = (double val) =>
                {
                    double actval = val - datamin;
                    if (actval <= 0)
                        return 0;
                    if (actval >= brange)
                        return NumBuckets - 1;
                    return (int)Math.Floor(actval / bincrement);
                };

                // sequential version
                int level = 0;
                int numTiles = tiffreader.GetNumTiles(level);
                int tileWidth = tiffreader.GetTileWidth(level);
                int tileHeight = tiffreader.GetTileHeight(level);
                float noData = tiffreader.GetNoData(level);
                float[,] tile = new float[tileHeight, tileWidth];
                foreach (int tileNum in tilesToCount )
                {
                    if (reporter.CancelRequested)
                        return;

                    tiffreader.GetValidRegion(level, tileNum, out var validWidth, out var validHeight);

                    tiffreader.GetTile(level, tileNum, ref tile);
                    for (int yind = 0; yind < validHeight; yind++)
                    {
                        for (int xind = 0; xind < validWidth; xind++)
                        {
                            if (tile[yind, xind] != noData) Buckets[binindex(tile[yind, xind])]++;
                        }
                    }
                    reporter.ReportProgress((int)((float)((tileNum + 1) * 100) / numTiles));
                }

                GDALXML = tiffreader.GetGDALXML(0);
                if (GDALXML == null)
                    GDALXML = new System.Xml.Linq.XElement(FloatTiffWriter.GdalMetadataTagName);
            }

            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < Buckets.Length; i++)
            {
                sb.Append(Buckets[i].ToString());
                if (i != Buckets.Length - 1)
                    sb.Append("|");
            }

            var histElements = GDALXML.Elements("Item").Where(el => (string)el.Attribute("name") == TiffBase.HISTOGRAM_NAME);
            histElements.Remove();
            System.Xml.Linq.XElement xEl = new System.Xml.Linq.XElement("Item");
            xEl.SetAttributeValue("name", TiffBase.HISTOGRAM_NAME);
            xEl.Value = sb.ToString();
            GDALXML.Add(xEl);

            TiffWriterBase.SetCustomTag(TiffFilename, 0, CustomTags.GDAL_METADATA, GDALXML.ToString());
        }

        /// <summary>
        /// Same result as ComputeSetHistogram, but each tile's rows are binned in parallel. Every
        /// row gets its own count array, and the arrays are summed into Buckets on the calling
        /// thread after each tile, so no two threads increment the same array.
        /// </summary>
        public static void ComputeSetHistogramParallelSimple(string TiffFilename, int NumBuckets, out int[] Buckets, Utility.Progress.ProgressReporter reporter)
        {
            if (reporter == null)
                reporter = Utility.Progress.ProgressReporter.None();

            Buckets = new int[NumBuckets];

            System.Xml.Linq.XElement GDALXML;
            using (FloatTiffReader tiffreader = new FloatTiffReader(TiffFilename))
            {
                tiffreader.ReadGDALStats(0, out var datamin, out var datamax, out var datamean, out var datastdev, out var datafracnd);

                if (Double.IsNaN(datamin) || Double.IsNaN(datamax))
                    throw new Exception("Target file: " + TiffFilename + " does not have embedded statistics.");

                var brange = datamax - datamin;
                var bincrement = brange / NumBuckets;

                Func<double, int> binindex = (double val) =>
                {
                    double actval = val - datamin;
                    if (actval <= 0)
                        return 0;
                    if (actval >= brange)
                        return NumBuckets - 1;
                    return (int)Math.Floor(actval / bincrement);
                };

                // parallel simple version
                int level = 0;
                int numTiles = tiffreader.GetNumTiles(level);
                int tileWidth = tiffreader.GetTileWidth(level);
                int tileHeight = tiffreader.GetTileHeight(level);
                float noData = tiffreader.GetNoData(level);
                float[,] tile = new float[tileHeight, tileWidth];
                for (int tileNum = 0; tileNum < numTiles; tileNum++)
                {
                    if (reporter.CancelRequested)
                        return;

                    tiffreader.GetValidRegion(level, tileNum, out var validWidth, out var validHeight);

                    tiffreader.GetTile(level, tileNum, ref tile);

                    // A fresh bag per tile holds one row histogram per valid row; it is merged
                    // right after Parallel.For returns.
                    var bucketList = new ConcurrentBag<int[]>();
                    Parallel.For(0, validHeight, i =>
                    {
                        int[] rowBucket = new int[NumBuckets];
                        for (int x = 0; x < validWidth; x++)
                            if (tile[i, x] != noData) rowBucket[binindex(tile[i, x])]++;

                        bucketList.Add(rowBucket);
                    });

                    foreach (int[] bucket in bucketList)
                        for (int i = 0; i < bucket.Length; i++)
                            Buckets[i] += bucket[i];

                    reporter.ReportProgress((int)((float)((tileNum + 1) * 100) / numTiles));
                }
                
                GDALXML = tiffreader.GetGDALXML(0);
                if (GDALXML == null)
                    GDALXML = new System.Xml.Linq.XElement(FloatTiffWriter.GdalMetadataTagName);
            }

            StringBuilder sb = new StringBuilder();
            for (int i = 0; i < Buckets.Length; i++)
            {
                sb.Append(Buckets[i].ToString());
                if (i != Buckets.Length - 1)
                    sb.Append("|");
            }

            var histElements = GDALXML.Elements("Item").Where(el => (string)el.Attribute("name") == TiffBase.HISTOGRAM_NAME);
            histElements.Remove();
            System.Xml.Linq.XElement xEl = new System.Xml.Linq.XElement("Item");
            xEl.SetAttributeValue("name", TiffBase.HISTOGRAM_NAME);
            xEl.Value = sb.ToString();
            GDALXML.Add(xEl);

            TiffWriterBase.SetCustomTag(TiffFilename, 0, CustomTags.GDAL_METADATA, GDALXML.ToString());
        }

        #endregion

        #region Construction

        /// <summary>
        /// Rejects NaN nodata. If either reasonable-value bound is set, a missing side defaults to
        /// float.MaxValue or float.MinValue and the cutoff variant of ROUND is installed. Otherwise
        /// only rounding is configured.
        /// </summary>
        public FloatTiffWriter(string tiffFilename, int imageWidth, int imageHeight, bool ComputeStats, TiffMetadata<float> metadata, string appendArg = "", bool deleteExistingFile = true)
            : base(tiffFilename, imageWidth, imageHeight, SampleFormat.IEEEFP, ComputeStats, metadata, appendArg, deleteExistingFile)
        {
            if (float.IsNaN(metadata.NoDataValue))
                throw new ArgumentException("Cannot have input value NaN for NoData.");

            if (metadata.MaxReasonableValue != null || metadata.MinReasonableValue != null)
            {
                float highcutoff = float.MaxValue;
                float lowcutoff = float.MinValue;

                if (metadata.MaxReasonableValue != null)
                    highcutoff = metadata.MaxReasonableValue.Value;
                if (metadata.MinReasonableValue != null)
                    lowcutoff = metadata.MinReasonableValue.Value;

                InitializeRounding(metadata.Rounding, highcutoff, lowcutoff, metadata.NoDataValue);
            }
            else
            {
                InitializeRounding(metadata.Rounding);
            }
        }

        /// <summary>
        /// Stream-based constructor. Unlike the file-based one, it installs the cutoff only when
        /// both bounds are set; with just one bound, values are rounded but never cut off.
        /// </summary>
        public FloatTiffWriter(Stream stream, int imageWidth, int imageHeight, bool computeStats, TiffMetadata<float> metadata)
            : base(stream, imageWidth, imageHeight, SampleFormat.IEEEFP, computeStats, metadata)
        {
            if (float.IsNaN(metadata.NoDataValue))
                throw new ArgumentException("Cannot have input value NaN for NoData.");

            if (metadata.MaxReasonableValue != null && metadata.MinReasonableValue != null)
                InitializeRounding(metadata.Rounding, metadata.MaxReasonableValue.Value, metadata.MinReasonableValue.Value, metadata.NoDataValue);
            else
                InitializeRounding(metadata.Rounding);
        }

        #endregion

        #region Rounding

        /// <summary>
        /// Installs a rounding-only transform. Math.Round defaults to round-half-to-even: with
        /// Sixteenths, 2.53125*16 = 40.5 rounds to 40, giving 2.5.
        /// </summary>
        private void InitializeRounding(RoundTo rounding)
        {
            switch (rounding)
            {
                case RoundTo.NoRounding:
                    ROUND = null;
                    break;
                case RoundTo.OneDecimal:
                    ROUND = (float f) => (float)Math.Round(f, 1);
                    break;
                case RoundTo.TwoDecimals:
                    ROUND = (float f) => (float)Math.Round(f, 2);
                    break;
                case RoundTo.ThreeDecimals:
                    ROUND = (float f) => (float)Math.Round(f, 3);
                    break;
                case RoundTo.Sixteenths:
                    ROUND = (float f) => (float)(Math.Round(f * 16) / 16);
                    break;
                case RoundTo.ThirtySeconds:
                    ROUND = (float f) => (float)(Math.Round(f * 32) / 32);
                    break;
                case RoundTo.SixtyFourths:
                    ROUND = (float f) => (float)(Math.Round(f * 64) / 64);
                    break;
                case RoundTo.OneTwentyEighths:
                    ROUND = (float f) => (float)(Math.Round(f * 128) / 128);
                    break;
                case RoundTo.OneThousandTwentyFourths:
                    ROUND = (float f) => (float)(Math.Round(f * 1024) / 1024);
                    break;
                default:
                    throw new Exception("Round Type not supported.");
            }
        }

        /// <summary>
        /// Installs rounding followed by a range cutoff: values outside [replaceMin, replaceMax]
        /// become noDataValue. The check runs on the rounded value, so with max 10 and TwoDecimals,
        /// 10.004 rounds to 10.0 and is kept, while 10.006 rounds to 10.01 and becomes nodata.
        /// </summary>
        private void InitializeRounding(RoundTo rounding, float replaceMax, float replaceMin, float noDataValue)
        {
            switch (rounding)
            {
                case RoundTo.NoRounding:
                    // Without rounding, the raw value is compared against the bounds.
                    ROUND = (f) => { if (f > replaceMax || f < replaceMin) return noDataValue; else return f; };
                    break;
                case RoundTo.OneDecimal:
                    ROUND = (float f) => { var val = (float)Math.Round(f, 1); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                case RoundTo.TwoDecimals:
                    ROUND = (float f) => { var val = (float)Math.Round(f, 2); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                case RoundTo.ThreeDecimals:
                    ROUND = (float f) => { var val = (float)Math.Round(f, 3); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                case RoundTo.Sixteenths:
                    ROUND = (float f) => { var val = (float)(Math.Round(f * 16) / 16); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                case RoundTo.ThirtySeconds:
                    ROUND = (float f) => { var val = (float)(Math.Round(f * 32) / 32); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                case RoundTo.SixtyFourths:
                    ROUND = (float f) => { var val = (float)(Math.Round(f * 64) / 64); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                case RoundTo.OneTwentyEighths:
                    ROUND = (float f) => { var val = (float)(Math.Round(f * 128) / 128); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                case RoundTo.OneThousandTwentyFourths:
                    ROUND = (float f) => { var val = (float)(Math.Round(f * 1024) / 1024); if (val > replaceMax || val < replaceMin) return noDataValue; else return val; };
                    break;
                default:
                    throw new Exception("Round Type not supported.");
            }
        }
        #endregion

        /// <summary>
        /// Rounds the caller's array in place, so the caller sees the transformed values. When
        /// tracking, it stores that tile's statistics under its number, replacing any earlier
        /// entry, and then serialises SizeOfT bytes per element.
        /// </summary>
        public override void WriteTile(int TileNumber, float[] data)
        {
            if (TrackStats)
            {
                Utility.Stats tileStats = RoundTileWithStats(data, TileNumber);
                TileStats[TileNumber] = tileStats;
            }
            else
            {
                RoundTileNoStats(data, TileNumber);
            }

            var rawData = new byte[data.Length * SizeOfT];
            Buffer.BlockCopy(data, 0, rawData, 0, rawData.Length);
            WriteTileInternal(TileNumber, rawData);
        }

        /// <summary>
        /// Two-dimensional overload with the same behaviour; the array is treated as [row, col] in
        /// row-major memory order.
        /// </summary>
        public override void WriteTile(int TileNumber, float[,] data)
        {
            if (TrackStats)
            {
                Utility.Stats tileStats = RoundTileWithStats(data, TileNumber);
                TileStats[TileNumber] = tileStats;
            }
            else
            {
                RoundTileNoStats(data, TileNumber);
            }

            var rawData = new byte[data.Length * SizeOfT];
            Buffer.BlockCopy(data, 0, rawData, 0, rawData.Length);
            WriteTileInternal(TileNumber, rawData);
        }

        /// <summary>
        /// Rounds only the valid region, indexing the flat tile with the full tile width as row
        /// stride. For example, with width 256, row 3 column 5 is index 773. Rows run in parallel
        /// and touch disjoint indices.
        /// </summary>
        private void RoundTileNoStats(float[] tile, int TileNumber)
        {
            GetValidRegion(CurrentDir, TileNumber, out var validWidth, out var validHeight);
            int actualWidth = Metadata.TileWidth;

            // The valid region is fetched before the null check, but with no transform the tile is
            // left exactly as given.
            if (ROUND == null)
                return;

            float noDataValue = Metadata.NoDataValue;
            Action<int> theloop = (i) =>
                {
                    for (int j = 0; j < validWidth; j++)
                    {
                        var index = i * actualWidth + j;
                        if (tile[index] != noDataValue)
                            tile[index] = ROUND(tile[index]);
                    }
                };
            Parallel.For(0, validHeight, theloop);
        }

        private void RoundTileNoStats(float[,] tile, int TileNumber)
        {
            GetValidRegion(CurrentDir, TileNumber, out var validWidth, out var validHeight);

            if (ROUND == null)
                return;

            float noDataValue = Metadata.NoDataValue;
            Action<int> theloop = (i) =>
                {
                    for (int j = 0; j < validWidth; j++)
                    {
                        if (tile[i, j] != noDataValue)
                            tile[i, j] = ROUND(tile[i, j]);
                    }
                };
            Parallel.For(0, validHeight, theloop);
        }

        /// <summary>
        /// Rounds each valid row, then inserts that row's values into a per-row Stats. The
        /// statistics therefore describe the values actually written, and the per-row Stats are
        /// combined into one per-tile result.
        /// </summary>
        private Utility.Stats RoundTileWithStats(float[] tile, int TileNumber)
        {
            GetValidRegion(CurrentDir, TileNumber, out var validWidth, out var validHeight);
            int actualWidth = Metadata.TileWidth;
            var rows = new ConcurrentBag<Utility.Stats>();

            Action<int> theloop = (i) =>
                {
                    float noDataValue = Metadata.NoDataValue;
                    var rowStats = new Utility.Stats(noDataValue, 0);
                    for (int j = 0; j < validWidth; j++)
                    {
                        int linearIndex = i * actualWidth + j;
                        if (ROUND != null && tile[linearIndex] != noDataValue)
                            tile[linearIndex] = ROUND(tile[linearIndex]);
                    }
                    // Inserts the row slice starting at i*actualWidth with length validWidth,
                    // after rounding, which excludes padding columns.
                    rowStats.InsertRange(tile, i * actualWidth, validWidth);
                    rows.Add(rowStats);
                };
            Parallel.For(0, validHeight, theloop);

            return Utility.Stats.Combine(rows.ToArray());
        }

        /// <summary>
        /// Two-dimensional counterpart that inserts each cell into the row's Stats right after
        /// rounding it.
        /// </summary>
        private Utility.Stats RoundTileWithStats(float[,] tile, int TileNumber)
        {
            GetValidRegion(CurrentDir, TileNumber, out var validWidth, out var validHeight);
            var rows = new ConcurrentBag<Utility.Stats>();

            float noDataValue = Metadata.NoDataValue;
            Action<int> theloop = (i) =>
            {
                var rowStats = new Utility.Stats(Metadata.NoDataValue, 0);
                for (int j = 0; j < validWidth; j++)
                {
                    if (ROUND != null && tile[i, j] != noDataValue)
                        tile[i, j] = ROUND(tile[i, j]);

                    rowStats.Insert(tile[i, j]);
                }
                rows.Add(rowStats);
            };
            Parallel.For(0, validHeight, theloop);
            return Utility.Stats.Combine(rows.ToArray());
        }

        /// <summary>
        /// Reports whether any tile written so far recorded a valid count above zero. It needs
        /// statistics tracking; tiles never written contribute nothing.
        /// </summary>
        public bool RasterHasData()
        {
            if (!TrackStats)
                throw new NotImplementedException();

            Utility.Stats statsAll = Utility.Stats.Combine(TileStats.Values.ToArray());
            if (statsAll.CountValid == 0)
                return false;
            else
                return true;
        }

        #region Dispose

        /// <summary>
        /// Before base disposal, combines all per-tile statistics into GDAL min, max, mean,
        /// standard deviation and nodata-fraction tags, plus type, units and rounding. It then
        /// stores the accumulated GDAL XML in the custom TIFF tag. It returns at once if already
        /// disposed.
        /// </summary>
        protected override void Dispose(bool isDisposing)
        {
            if (_isDisposed)
                return;

            //There is an issue with MissingMember for this value, GDAL appears to write it as -3.40282346638529E+38 and LibTiff interprets this as a string.
            if (Metadata.NoDataValue == float.MinValue)
                Metadata.NoDataValueStringOverride = "-3.40282347E+38";

            if (TrackStats)
            {
                var indexStats = Utility.Stats.Combine(TileStats.Values.ToArray());
                // Invariant culture keeps '.' as the decimal separator whatever the machine locale
                // is.
                SetGDALTagMin(indexStats.Min.ToString(CultureInfo.InvariantCulture));
                SetGDALTagMax(indexStats.Max.ToString(CultureInfo.InvariantCulture));
                SetGDALTagMean(indexStats.Mean.ToString(CultureInfo.InvariantCulture));
                SetGDALTagStdDev(indexStats.StdDev.ToString(CultureInfo.InvariantCulture));
                SetGDALTagFracNodata(indexStats.FractionNoData.ToString(CultureInfo.InvariantCulture));
                SetGDALTagDataType(Metadata.DataType);
                SetGDALTagDataUnits(Metadata.DataUnits);
                SetGDALTagRounding(Metadata.Rounding.ToString());
            }

            // The tag is written only when the accumulated GDAL XML string is non-empty.
            var GDALTagString = GdalTag.ToString();
            if (!String.IsNullOrEmpty(GDALTagString))
                _tiffImage.SetField((TiffTag)CustomTags.GDAL_METADATA, new object[] { GDALTagString });

            base.Dispose(isDisposing);
        }

        #endregion
    }
    /// <summary>
    /// Reader for 32-bit integer rasters that only passes the file name to the generic reader.
    /// </summary>
    public class IntTiffReader : TiffReader<int>
    {
        public IntTiffReader(string TiffFileName)
            : base(TiffFileName)
        {
        }
    }
}
