/*
 * Reads tiled TIFF images with LibTiff.Classic and turns their tiles, tags and GDAL metadata into
 * values of the sample type T. Most methods call SetDirectory before reading, so calls can come in
 * any order but leave the image on the last directory used. Decoded and raw tiles are read into
 * one shared _buffer, which is reused across calls and reallocated only when the needed size
 * changes. The typed overloads copy that buffer into caller arrays, and can overwrite the part of
 * an edge tile outside the image with a fill value. The GDAL XML tag supplies data type, units,
 * rounding, statistics and the histogram.
 */
using BitMiracle.LibTiff.Classic;

using Geospatial.Rasters;

using System;
using System.IO;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Xml.Linq;

using Utility;

namespace TiffAssist
{
    public class TiffReader<T> : TiffReaderBase, IDisposable
        where T : unmanaged, IEquatable<T>
    {
        /// <summary>
        /// Bytes per sample, for example 4 for int or float and 8 for long or double; used to
        /// convert between byte counts and element counts.
        /// </summary>
        protected static int SizeOfT = Marshal.SizeOf<T>();

        /// <summary>
        /// Shared by GetTile and GetTileRaw; each read overwrites it, so an array they return holds
        /// its data only until the next tile read.
        /// </summary>
        protected byte[] _buffer;

        public TiffReader(string TiffFileName) :
            base(TiffFileName, "r", false) { return; }

        /// <summary>
        /// Falls back to NaN for float and double, or to default(T) for other types, both when the
        /// tag is missing and when reading it throws.
        /// </summary>
        public T GetNoData(int directory = 0)
        {
            T nodata = default(T);
            try
            {
                if (TryGetNoData(directory, ref nodata))
                    return nodata;
                else
                    return GetNaNOrDefault();
            }
            catch 
            {
                return GetNaNOrDefault();
            }
        }

        public bool TryGetNoData(int directory, ref T nodata)
        {
            try
            {
                // The nodata tag is stored as text and must be converted to T; when the tag is
                // missing, nodata is left as passed in.
                if (!TryGetTag(directory, CustomTags.NODATA, out string nodataString))
                    return false;

                // Convert.ChangeType throws on text that does not convert to T, and the catch
                // turns that into false.
                nodata = (T)Convert.ChangeType(nodataString, typeof(T));
                return true;
            }
            catch
            {
                return false;
            }
        }

        private T GetNaNOrDefault()
        {
            // The casts through object let this generic method return a concrete float or double
            // NaN as T.
            var type = typeof(T);

            if (type == typeof(float))
                return (T)(object)float.NaN;

            if (type == typeof(double))
                return (T)(object)double.NaN;

            return default(T);
        }

        public TiffMetadata<T> GetTiffMetadata(int DirectoryNumber)
        {
            // Must come first, because the GetField calls below read whichever directory is
            // current.
            this.SetDirectory((short)DirectoryNumber);

            // Starts from the constructor defaults (256×256 tiles, empty strings), which stay in
            // place for any tag the file lacks.
            TiffMetadata<T> results = new TiffMetadata<T>(noDataValue: default(T), rounding: RoundTo.UNDEFINED);

            var xml = GetGDALXML(DirectoryNumber);

            if (xml is not null)
            {
                results.DataType = ParseGdalXMLString(xml, TYPE_NAME);
                results.DataUnits = ParseGdalXMLString(xml, UNITS_NAME);

                var roundingString = ParseGdalXMLString(xml, PRECISION_NAME);
                // An empty or missing precision item keeps RoundTo.UNDEFINED; a present but
                // unparseable one makes Enum.TryParse write default(RoundTo) into Rounding.
                if (!string.IsNullOrEmpty(roundingString))
                    Enum.TryParse(roundingString, ignoreCase: true, out results.Rounding);
            }

            // GetField returns null for a tag that is not set; only the first value of each tag is
            // used.
            var artist = _tiffImage.GetField(TiffTag.ARTIST);
            if (artist != null && artist.Length > 0)
                results.Artist = artist[0].ToString();

            // Software
            var software = _tiffImage.GetField(TiffTag.SOFTWARE);
            if (software != null && software.Length > 0)
                results.Software = software[0].ToString();

            var imageDesc = _tiffImage.GetField(TiffTag.IMAGEDESCRIPTION);
            if (imageDesc != null && imageDesc.Length > 0) 
                results.ImageDescription = imageDesc[0].ToString();

            var tileHeight = _tiffImage.GetField(TiffTag.TILELENGTH);
            if (tileHeight != null && tileHeight.Length > 0)
                results.TileHeight = tileHeight[0].ToInt();

            var tileWidth = _tiffImage.GetField(TiffTag.TILEWIDTH);
            if (tileWidth != null && tileWidth.Length > 0)
                results.TileWidth = tileWidth[0].ToInt();

            var compressionUsed = _tiffImage.GetField(TiffTag.COMPRESSION);
            if (compressionUsed != null && compressionUsed.Length > 0)
                results.CompressionUsed = compressionUsed[0].ToString();

            // Goes through GetNoData, so a missing or malformed nodata tag yields NaN or
            // default(T) instead of an exception.
            results.NoDataValue = GetNoData(DirectoryNumber);

            return results;
        }

        /// <summary>
        /// Returns raw bytes
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <param name="TileNumber"></param>
        /// <returns></returns>
        protected byte[] GetTile(int DirectoryNumber, int TileNumber)
        {
            this.SetDirectory((short)DirectoryNumber);

            // Tile numbers run across the whole directory, so NumberOfTiles is the exclusive upper
            // bound.
            var numTilesPerRow  = _tiffImage.NumberOfTiles();
            if (TileNumber >= numTilesPerRow)
                throw new Exception("Requested tile doesn't exist in this directory.");

            // TileSize is the decoded size of a full tile, edge tiles included, for example 262144
            // bytes for 256×256 four-byte samples.
            var tileSize = _tiffImage.TileSize();

            if (_buffer is null || _buffer.Length != tileSize)
                _buffer = new byte[tileSize];

            // ReadEncodedTile decompresses into _buffer and returns -1 on failure, which becomes
            // an exception naming the file.
            int bytesRead = _tiffImage.ReadEncodedTile(TileNumber, _buffer, 0, (int)tileSize);

            if (bytesRead == -1)
                throw new Exception($"Tile not read correctly: {_tiffFileName}");

            return _buffer;
        }

        /// <summary>
        /// Returns the tile's bytes as stored in the file, without decoding, in the same shared
        /// buffer that GetTile uses.
        /// </summary>
        public byte[] GetTileRaw(int DirectoryNumber, int TileNumber)
        {
            this.SetDirectory((short)DirectoryNumber);

            var numTilesPerRow = _tiffImage.NumberOfTiles();
            if (TileNumber >= numTilesPerRow)
                throw new Exception("Requested tile doesn't exist in this directory.");

            // Raw sizes vary from tile to tile, so the buffer may be reallocated whenever
            // consecutive tiles differ in stored size.
            var tileRawSize = _tiffImage.RawTileSize(TileNumber);

            if (_buffer is null || _buffer.Length != tileRawSize)
                _buffer = new byte[tileRawSize];

            int bytesRead = _tiffImage.ReadRawTile(TileNumber, _buffer, 0, (int)tileRawSize);

            if (bytesRead == -1)
                throw new Exception($"Tile not read correctly: {_tiffFileName}");

            return _buffer;
        }

        public void GetTile(int DirectoryNumber, int TileNumber, ref T[] arr)
        {
            var data = GetTile(DirectoryNumber, TileNumber);

            // Turns the byte count into an element count, e.g. 262144 / 4 = 65536; the caller's
            // array is reused only if it already has that length.
            int numValues = (int)Math.Ceiling((float)data.Length / (float)SizeOfT);

            if (arr is null || arr.Length != numValues)
                arr = new T[numValues];

            // Copying into the caller's array detaches the result from _buffer, which the next
            // tile read overwrites.
            Buffer.BlockCopy(data, 0, arr, 0, data.Length);

            return;
        }

        public void GetTile(int DirectoryNumber, int TileNumber, ref T[,] arr)
        {
            var tileHeight = this.GetTileHeight(DirectoryNumber);
            var tileWidth = this.GetTileWidth(DirectoryNumber);

            var data = GetTile(DirectoryNumber, TileNumber);

            // The array is shaped [tileHeight, tileWidth], so the row-major tile bytes fill it one
            // row after another.
            if (arr is null || arr.GetLength(0) != tileHeight || arr.GetLength(1) != tileWidth)
                arr = new T[tileHeight, tileWidth];

            Buffer.BlockCopy(data, 0, arr, 0, data.Length);

            return;
        }

        /// <summary>
        /// Unlike the ref overloads, the caller supplies the memory, and it must hold exactly one
        /// tile's element count or ArgumentException is thrown.
        /// </summary>
        public void GetTileFillOOB(int DirectoryNumber, int TileNumber, T fillValue, Memory<T> arr)
        {
            var data = GetTile(DirectoryNumber, TileNumber);

            int numValues = (int)Math.Ceiling((float)data.Length / (float)SizeOfT);

            if (arr.Length != numValues)
                throw new ArgumentException();

            Buffers.ArrayCopyUnsafe<byte, T>(data, arr);

            // GetValidRegion gives how many columns and rows of this tile lie inside the image; a
            // tile that is fully inside returns with nothing filled.
            GetValidRegion(DirectoryNumber, TileNumber, out var validWidth, out var validHeight);
            var tileHeight = this.GetTileHeight(DirectoryNumber);
            var tileWidth = this.GetTileWidth(DirectoryNumber);

            if (validWidth == tileWidth && validHeight == tileHeight)
                return;

            // Example: a 256×256 tile with validWidth 100 and validHeight 40 gets rows 40 to 255
            // filled across all columns, then columns 100 to 255 on every row; i * tileWidth + j
            // maps row and column into the flat span.
            var span = arr.Span;

            // Always start at validHeight to avoid redundant spot on the 2D plane
            for (int i = validHeight; i < tileHeight; i++)
            {
                for (int j = 0; j < tileWidth; j++)
                {
                    span[i * tileWidth + j] = fillValue;
                }
            }

            // Fill to the right of the tile
            for (var i = 0; i < tileHeight; i++)
            {
                // This pass covers every row, including those below validHeight that the first
                // pass has already set to fillValue.
                for (var j = validWidth; j < tileWidth; j++)
                {
                    span[i * tileWidth + j] = fillValue;
                }
            }
        }

        /// <summary>
        /// Same fill as the Memory overload, but the array is allocated or reshaped here instead of
        /// its length being checked.
        /// </summary>
        public void GetTileFillOOB(int DirectoryNumber, int TileNumber, T fillValue, ref T[,] arr)
        {
            var tileHeight = this.GetTileHeight(DirectoryNumber);
            var tileWidth = this.GetTileWidth(DirectoryNumber);

            var data = GetTile(DirectoryNumber, TileNumber);

            if (arr is null || arr.GetLength(0) != tileHeight || arr.GetLength(1) != tileWidth)
                arr = new T[tileHeight, tileWidth];

            Buffer.BlockCopy(data, 0, arr, 0, data.Length);

            GetValidRegion(DirectoryNumber, TileNumber, out var validWidth, out var validHeight);

            if (validWidth == tileWidth && validHeight == tileHeight)
                return;

            // Always start at validHeight to avoid redundant spot on the 2D plane
            for (int i = validHeight; i < tileHeight; i++)
            {
                for (int j = 0; j < tileWidth; j++)
                {
                    arr[i, j] = fillValue;
                }
            }

            // Fill to the right of the tile
            for (var i = 0; i < tileHeight; i++)
            {
                for (var j = validWidth; j < tileWidth; j++)
                {
                    arr[i, j] = fillValue;
                }
            }
        }

        public XElement? GetGDALXML(int directory)
        {
            // GDAL keeps its metadata as XML text in a custom tag; a missing tag gives null.
            if (!TryGetTag(directory, CustomTags.GDAL_METADATA, out byte[] gdalBytes))
                return null;

            byte[] v;

            // A trailing NUL terminator is dropped before parsing, since XElement.Load rejects
            // characters after the root element.
            if (gdalBytes[^1] == 0)
            {
                v = new byte[gdalBytes.Length - 1];
                Buffer.BlockCopy(gdalBytes, 0, v, 0, gdalBytes.Length - 1);
            }
            else
            {
                v = gdalBytes;
            }

            XElement? element = null;

            using (MemoryStream stream = new MemoryStream(v))
            {
                // Malformed XML makes XElement.Load throw, and the exception reaches the caller.
                element = XElement.Load(stream);
            }

            return element;
        }

        protected static double ParseGdalXMLDouble(XElement root, string matchingName)
        {
            // Matches only direct child Item elements of the root, by their name attribute.
            var options = root.Elements("Item").Where<XElement>(el => (string?)el.Attribute("name") == matchingName);

            // No match or more than one match gives NaN, as does text that is not a number in
            // invariant-culture form.
            if (options.Count() != 1)
                return double.NaN;

            if (double.TryParse(options.ElementAt(0).Value, NumberStyles.Float, CultureInfo.InvariantCulture, out var value))
                return value;
            else
                return double.NaN;
        }

        protected static string ParseGdalXMLString(XElement root, string matchingName)
        {
            var options = root.Elements("Item").Where<XElement>(el => (string?)el.Attribute("name") == matchingName);

            // Unlike the double variant, several matches are allowed and the first one wins; no
            // match yields an empty string.
            if (options.Count() == 0)
                return string.Empty;

            return Convert.ToString(options.ElementAt(0).Value) ?? string.Empty;
        }

        public static void ReadGDALStats(string TiffFilename, int DirectoryNumber, out double Min, out double Max, out double Mean, out double StdDev, out double FractionNodata)
        {
            // Opens the file as a FloatTiffReader whatever T is; only the GDAL XML is read, not
            // the samples.
            using (var reader = new FloatTiffReader(TiffFilename))
            {
                reader.ReadGDALStats(DirectoryNumber, out Min, out Max, out Mean, out StdDev, out FractionNodata);
            }
        }

        public void ReadGDALStats(int DirectoryNumber, out double Minimum, out double Maximum, out double Mean, out double StandardDeviation, out double FractionNodata)
        {
            // Every output starts as NaN, so a missing GDAL block, or a missing or duplicated
            // item, shows as NaN for that statistic alone.
            Minimum = Maximum = Mean = StandardDeviation = FractionNodata = double.NaN;

            var xml = GetGDALXML(DirectoryNumber);

            if (xml is not null)
            {
                Mean = TiffReader<T>.ParseGdalXMLDouble(xml, MEAN_NAME);
                Minimum = TiffReader<T>.ParseGdalXMLDouble(xml, MINIMUM_NAME);
                Maximum = TiffReader<T>.ParseGdalXMLDouble(xml, MAXIMUM_NAME);
                StandardDeviation = TiffReader<T>.ParseGdalXMLDouble(xml, STANDARD_DEVIATION_NAME);
                FractionNodata = TiffReader<T>.ParseGdalXMLDouble(xml, FRACTION_NODATA_NAME);
            }

            return;
        }

        public static int[] GetHistogram(string tiffFilename)
        {
            // Always reads directory 0.
            using (var reader = new FloatTiffReader(tiffFilename))
            {
                var xml = reader.GetGDALXML(0);
                if (xml is null)
                    return Array.Empty<int>();
                var histogramString = TiffReader<T>.ParseGdalXMLString(xml, TiffBase.HISTOGRAM_NAME);
                // Example: "3|0|12" yields [3, 0, 12]; a missing histogram item gives an empty
                // string and so an empty array, and Convert.ToInt32 throws on any non-integer
                // entry.
                var histogramStringValues = histogramString.Split(new char[] { '|' },
                    StringSplitOptions.RemoveEmptyEntries);

                List<int> values = new List<int>();

                for (int i = 0; i < histogramStringValues.Length; i++)
                {
                    values.Add(Convert.ToInt32(histogramStringValues[i]));
                }

                return values.ToArray();
            }
        }

        public void PrintDebugInfo(string FileNameOut)
        {
            // Any existing output file is replaced.
            File.Delete(FileNameOut);

            using (StreamWriter writer = new StreamWriter(FileNameOut))
            {
                var numDirectories = _tiffImage.NumberOfDirectories();

                for (var dir = 0; dir < numDirectories; dir++)
                {
                    if (dir != 0)
                        writer.WriteLine("---------------------------------");

                    // Leaves the image on the last directory once the loop ends.
                    SetDirectory((short)dir);
                    writer.WriteLine("Image {0}, page {1} has following tags set:\n", _tiffFileName, dir);

                    // Probes every tag number from 0 to 65534; GetField returns null for tags that
                    // are not set, and those are skipped.
                    for (ushort tag = 0; tag < ushort.MaxValue; tag++)
                    {
                        TiffTag tiffTag = (TiffTag)tag;
                        FieldValue[] value = _tiffImage.GetField(tiffTag);

                        if (value != null)
                        {
                            for (int i = 0; i < value.Length; ++i)
                            {
                                writer.WriteLine("{0}", tiffTag.ToString());
                                writer.WriteLine("{0} : {1}", value[i].Value.GetType().ToString(), value[i].ToString());
                            }

                            writer.WriteLine();
                        }
                    }
                }
            }

            return;
        }

        protected override void Dispose(bool isDisposing)
        {
            // Repeat calls return at once.
            if (_isDisposed) return;

            base.Dispose(isDisposing);

            // The shared buffer is released only when disposing explicitly, not when isDisposing
            // is false.
            if (isDisposing)
            {
                _buffer = null!;
            }
        }

    }
}
