/*
 * Provides the writing side: opening a TIFF to write or append, writing tiles either encoded or
 * raw, collecting GDAL metadata items in an XML element and setting georeferencing tags. The
 * parameterless getters forward to the base class with the current directory. A static helper
 * reopens an existing file to change one tag in place and then repairs the header. Another static
 * helper builds a plain-text grid header.
 */
using BitMiracle.LibTiff.Classic;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using Utility;

namespace TiffAssist
{
    /// <summary>
    /// Values are TIFF tag numbers; members are cast to TiffTag wherever they are passed to
    /// LibTiff.
    /// </summary>
    public enum CustomTags
    {
        ModelPixelScale = 33550,
        ModelTiepoint = 33922,
        GeoKeyDirectory = 34735,
        GeoDoubleParams = 34736,
        GeoAsciiParams = 34737,
        GDAL_METADATA = 42112,
        NODATA = 42113,
        NULL_TILE = 44444
    }

    public class TiffWriterBase : TiffBase
    {
        /// <summary>
        /// Root of the GDAL metadata XML; each SetGDALTag* call adds one Item child to it or
        /// replaces an existing one.
        /// </summary>
        protected XElement GdalTag { get; private set; } = new XElement("GDALMetadata");

        public TiffWriterBase(string tiffFilename, string appendArg = "", bool deleteExistingFile = true) : 
            base(tiffFilename, System.IO.File.Exists(tiffFilename) && !deleteExistingFile ? "a" + appendArg : "w" + appendArg, deleteExistingFile)
        {
        }

        public TiffWriterBase(System.IO.Stream stream) : base(stream)
        {
            
        }


        protected void WriteTileInternal(int TileNumber, byte[] data)
        {
            // LibTiff encodes (compresses) the bytes as it writes them; data.Length is passed as
            // the size.
            _tiffImage.WriteEncodedTile(TileNumber, data, data.Length);
        }

        /// <summary>
        /// Writes data as an encoded tile, then reads back that tile's stored bytes at the size
        /// from RawTileSize, which gives the compressed form. The tile stays written in the file,
        /// and the returned array is new rather than the one passed in.
        /// </summary>
        public byte[] GetRawTile(int writableTileNumber, byte[] data)
        {
            _tiffImage.WriteEncodedTile(writableTileNumber, data, data.Length);

            long actualSize = _tiffImage.RawTileSize(writableTileNumber);
            data = new byte[actualSize];

            _tiffImage.ReadRawTile(writableTileNumber, data, 0, (int)actualSize);

            return data;
        }

        public void WriteRawTile(int tileNumber, byte[] data)
        {
            // Stores bytes that are already encoded, such as those from GetRawTile, without
            // compressing them again.
            _tiffImage.WriteRawTile(tileNumber, data, data.Length);
        }

        public new int GetImageHeight()
        {
            return base.GetImageHeight(_currentDirectory);
        }

        public new int GetImageWidth()
        {
            return base.GetImageWidth(_currentDirectory);
        }

        public new int GetNumBitsPerSample()
        {
            return base.GetNumBitsPerSample(_currentDirectory);
        }

        public new int GetNumSamplesPerPixel()
        {
            return base.GetNumSamplesPerPixel(_currentDirectory);
        }

        public new int GetNumTiles()
        {
            return base.GetNumTiles(_currentDirectory);
        }

        public new int GetNumTilesTall()
        {
            return GetNumTilesTall(_currentDirectory);
        }

        public new int GetNumTilesWide()
        {
            return base.GetNumTilesWide((int)_currentDirectory);
        }

        public new int GetTileHeight()
        {
            return GetTileHeight(_currentDirectory);
        }

        public new int GetTileWidth()
        {
            return base.GetTileWidth(_currentDirectory);
        }

        public new void GetValidRegion(int TileNumber, out int ValidWidth, out int ValidHeight)
        {
            base.GetValidRegion(_currentDirectory, TileNumber, out ValidWidth, out ValidHeight);
        }

        public void SetGDALTagRounding(string value)
        {
            SetGDALTag(PRECISION_NAME, value);
        }

        public void SetGDALTagQuantiles(string value)
        {
            SetGDALTag(QUANTILES_NAME, value);
        }

        public void SetGDALTagDataType(string value)
        {
            SetGDALTag(TYPE_NAME, value);
        }

        public void SetGDALTagDataUnits(string value)
        {
            SetGDALTag(UNITS_NAME, value);
        }

        public void SetGDALTagMin(string value)
        {
            SetGDALTag(MINIMUM_NAME, value);
        }

        public void SetGDALTagMax(string value)
        {
            SetGDALTag(MAXIMUM_NAME, value);
        }

        public void SetGDALTagFracNodata(string value)
        {
            SetGDALTag(FRACTION_NODATA_NAME, value);
        }

        public void SetGDALTagMean(string value)
        {
            SetGDALTag(MEAN_NAME, value);
        }

        public void SetGDALTagStdDev(string value)
        {
            SetGDALTag(STANDARD_DEVIATION_NAME, value);
        }

        public void SetGDALTagHisto(string value)
        {
            SetGDALTag(HISTOGRAM_NAME, value);
        }

        /// <summary>
        /// Any earlier item with the same name is removed first, so each name appears once. For
        /// example, SetGDALTagMin("3") followed by SetGDALTagMin("5") leaves one Item with name
        /// from MINIMUM_NAME, sample 0 and text 5.
        /// </summary>
        private void SetGDALTag(string name, string value)
        {
            ClearGDALXml(name);

            XElement element = new XElement("Item");
            element.SetAttributeValue("name", name);
            element.SetAttributeValue("sample", "0");
            element.Value = value;

            GdalTag.Add(element);
        }

        private void ClearGDALXml(string key)
        {
            // The query is lazy: Count enumerates it, and Remove then detaches every matching
            // item.
            IEnumerable<XElement> hits = GdalTag.Elements("Item").Where(el => (string)el.Attribute("name") == key);

            if (hits != null && hits.Count() > 0)
            {
                hits.Remove();
            }
        }


        /// <summary>
        /// The pixel scale is cellSize in X and Y and 0 in Z; the tie point ties pixel (0,0,0) to
        /// model (minX, maxY, 0), the upper-left corner. For example, minX 500000, maxY 4200000 and
        /// cellSize 10 put pixel column 3, row 2 at X 500030, Y 4199980.
        /// </summary>
        public void SetGeoLocation(double minX, double maxY, double cellSize)
        {
            _tiffImage.SetField(TiffTag.GEOTIFF_MODELPIXELSCALETAG, new double[] { cellSize, cellSize, 0 });
            _tiffImage.SetField(TiffTag.GEOTIFF_MODELTIEPOINTTAG, new double[] { 0, 0, 0, minX, maxY, 0 });
        }

        /// <summary>
        /// Opens an existing file in append mode without deleting it and sets a single tag in the
        /// given directory, which is then rewritten with the change.
        /// </summary>
        public static void SetCustomTag(string tiffFilename, int directoryNumber, CustomTags tag, object value)
        {
            using (TiffWriterBase writer = new TiffWriterBase(tiffFilename, "", false))
            {
                writer.SetDirectory((short)directoryNumber);
                // The value is wrapped in a one-element object array for SetField, and
                // RewriteDirectory then writes out the changed directory.
                writer._tiffImage.SetField((TiffTag)tag, new object[] { value });
                writer._tiffImage.RewriteDirectory();
            }
            // LibTiff.NET's RewriteDirectory writes a 4-byte zero over a BigTIFF header's offset size (bytes 4-7): it is put back.
            using var fs = System.IO.File.Open(tiffFilename, System.IO.FileMode.Open, System.IO.FileAccess.ReadWrite);
            var head = new byte[4];
            // Bytes 2-3 hold the version and are checked in either byte order. After the read the
            // stream is at position 4, so the write covers bytes 4-7. A first byte of 'I' means
            // little-endian order, so 8 goes in the low byte; otherwise it goes in big-endian
            // position.
            if (fs.Read(head, 0, 4) == 4 && (head[2] == 0x2B || head[3] == 0x2B))
                fs.Write(head[0] == (byte)'I' ? new byte[] { 8, 0, 0, 0 } : new byte[] { 0, 8, 0, 0 }, 0, 4);
        }

        public static string GetHDR(int NumCols, int NumRows, double XLLCorner, double YLLCorner, int CellSize, float NoData)
        {
            // Builds tab-separated key/value lines joined by \n, with no trailing newline; numbers
            // are formatted with ToString under the current culture. For example, NumCols 100
            // gives a first line of "ncols\t100".
            return ("ncols\t" + NumCols.ToString() +
                    "\nnrows\t" + NumRows.ToString() +
                    "\nxllcorner\t" + XLLCorner.ToString() +
                    "\nyllcorner\t" + YLLCorner.ToString() +
                    "\ncellsize\t" + CellSize.ToString() +
                    "\nNODATA_value\t" + NoData.ToString() +
                    "\nbyteorder\tLSBFIRST");
        }
    }
}
