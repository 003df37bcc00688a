/*
 * Reads georeferencing and other tag values from a TIFF opened read-only, one directory at a time.
 * Every tag lookup first selects the requested directory and then asks the LibTiff image for the
 * tag. The typed TryGetTag overloads share one pattern: they take the first field element's array
 * and fall back to the second. The cell-size, corner, geolocation and string readers are built on
 * top of these overloads. The remaining members forward size and tile queries for a given
 * directory to the base class.
 */
using BitMiracle.LibTiff.Classic;
using System.Text;

namespace TiffAssist
{
    public class TiffReaderBase : TiffBase
    {
        /// <summary>
        /// Opens in read mode and passes false for deleteExistingFile.
        /// </summary>
        public TiffReaderBase(string filename) : base(filename, "r", false) { }
        /// <summary>
        /// Lets subclasses choose another mode; unlike the public constructor, deleteExistingFile
        /// defaults to true here.
        /// </summary>
        protected TiffReaderBase(string filename, string mode, bool deleteExistingFile = true) : base(filename, mode, deleteExistingFile) { }

        /// <summary>
        /// Reads the model pixel scale tag and returns its first element, the X scale.
        /// SetGeoLocation in TiffWriterBase writes {cellSize, cellSize, 0}, so reading that back
        /// gives cellSize. A missing tag or an empty array yields false with cellSize 0.
        /// </summary>
        public bool TryGetCellSize(int directory, out double cellSize)
        {
            if (!TryGetTag(directory, TiffTag.GEOTIFF_MODELPIXELSCALETAG, out double[] cellSizeArray))
            {
                cellSize = 0;
                return false;
            }

            if (cellSizeArray == null || cellSizeArray.Length == 0)
            {
                cellSize = 0;
                return false;
            }

            cellSize = cellSizeArray[0];
            return true;
        }

        /// <summary>
        /// The tie point is read as (I, J, K, X, Y, Z), so elements 3 and 4 are the model X and Y.
        /// For a file written by SetGeoLocation with {0, 0, 0, minX, maxY, 0}, this returns minX
        /// and maxY. Fewer than five elements gives false with both outputs 0.
        /// </summary>
        public bool TryGetUpperLeftCorner(int directory, out double leftX, out double topY)
        {
            if (!TryGetTag(directory, TiffTag.GEOTIFF_MODELTIEPOINTTAG, out double[] tiePointArray))
            {
                leftX = 0;
                topY = 0;
                return false;
            }

            if (tiePointArray == null || tiePointArray.Length < 5)
            {
                leftX = 0;
                topY = 0;
                return false;
            }

            leftX = tiePointArray[3];
            topY = tiePointArray[4];
            return true;
        }

        public bool TryGetGeoLocation(int directory, out double minX, out double maxY, out double cellSize)
        {
            // Both lookups run even when the first fails, so all three outputs are assigned, with
            // 0 for a failed part; the result is true only if both succeeded.
            bool resultA = TryGetUpperLeftCorner(directory, out minX, out maxY);
            bool resultB = TryGetCellSize(directory, out cellSize);

            if (resultA && resultB)
                return true;

            return false;
        }

        public bool TryGetTag(int directory, TiffTag tag, out double[] tagValue)
        {
            // SetDirectory and GetField sit outside the try, so exceptions from them propagate;
            // only failures while converting the field turn into false.
            SetDirectory((short)directory);

            FieldValue[] fieldValue = _tiffImage.GetField(tag);

            try
            {
                if (fieldValue == null || fieldValue.Length == 0)
                {
                    tagValue = null;
                    return false;
                }

                tagValue = fieldValue[0].ToDoubleArray();

                if (tagValue == null && fieldValue.Length >= 2)
                {
                    tagValue = fieldValue[1].ToDoubleArray();
                }

                // A non-null but empty array still counts as success here, unlike in the byte
                // overload.
                return tagValue != null;
            }
            catch
            {
                tagValue = null;
                return false;
            }
        }

        /// <summary>
        /// Same steps as the double overload, but converting with ToIntArray.
        /// </summary>
        public bool TryGetTag(int directory, TiffTag tag, out int[] tagValue)
        {
            SetDirectory((short)directory);

            FieldValue[] fieldValue = _tiffImage.GetField(tag);

            try
            {
                if (fieldValue == null || fieldValue.Length == 0)
                {
                    tagValue = null;
                    return false;
                }

                tagValue = fieldValue[0].ToIntArray();

                if (tagValue == null && fieldValue.Length >= 2)
                {
                    tagValue = fieldValue[1].ToIntArray();
                }

                return tagValue != null;
            }
            catch
            {
                tagValue = null;
                return false;
            }
        }

        /// <summary>
        /// Same steps as the double overload, but converting with ToFloatArray.
        /// </summary>
        public bool TryGetTag(int directory, TiffTag tag, out float[] tagValue)
        {
            SetDirectory((short)directory);

            FieldValue[] fieldValue = _tiffImage.GetField(tag);

            try
            {
                if (fieldValue == null || fieldValue.Length == 0)
                {
                    tagValue = null;
                    return false;
                }

                tagValue = fieldValue[0].ToFloatArray();

                if (tagValue == null && fieldValue.Length >= 2)
                {
                    tagValue = fieldValue[1].ToFloatArray();
                }

                return tagValue != null;
            }
            catch
            {
                tagValue = null;
                return false;
            }
        }

        /// <summary>
        /// Same steps as the double overload, but converting with ToShortArray.
        /// </summary>
        public bool TryGetTag(int directory, TiffTag tag, out short[] tagValue)
        {
            SetDirectory((short)directory);

            FieldValue[] fieldValue = _tiffImage.GetField(tag);

            try
            {
                if (fieldValue == null || fieldValue.Length == 0)
                {
                    tagValue = null;
                    return false;
                }

                tagValue = fieldValue[0].ToShortArray();

                if (tagValue == null && fieldValue.Length >= 2)
                {
                    tagValue = fieldValue[1].ToShortArray();
                }

                return tagValue != null;
            }
            catch
            {
                tagValue = null;
                return false;
            }
        }

        public bool TryGetTag(int directory, CustomTags tag, out byte[] tagValue)
        {
            // The CustomTags value is cast straight to TiffTag, so the enum's number is used as
            // the raw tag ID.
            return TryGetTag(directory, (TiffTag)tag, out tagValue);
        }

        public bool TryGetTag(int directory, TiffTag tag, out byte[] tagValue)
        {
            SetDirectory((short)directory);

            FieldValue[] fieldValue = _tiffImage.GetField(tag);

            try
            {
                if (fieldValue == null || fieldValue.Length == 0)
                {
                    tagValue = null;
                    return false;
                }

                tagValue = fieldValue[0].ToByteArray();

                // An empty array is also treated as a miss here, both for falling back to the
                // second element and for the result.
                if ((tagValue == null || tagValue.Length == 0) && fieldValue.Length >= 2)
                {
                    tagValue = fieldValue[1].ToByteArray();
                }

                return tagValue != null && tagValue.Length > 0;
            }
            catch
            {
                tagValue = null;
                return false;
            }
        }

        public bool TryGetTag(int directory, CustomTags tag, out string tagValue)
        {
            return TryGetTag(directory, (TiffTag)tag, out tagValue);
        }

        /// <summary>
        /// Decodes the tag's bytes as ASCII: bytes above 127 come out as '?', and zero bytes stay
        /// in the string as '\0' characters. A failed byte lookup gives "" and false.
        /// </summary>
        public bool TryGetTag(int directory, TiffTag tag, out string tagValue)
        {
            bool parse = TryGetTag(directory, tag, out byte[] buffer);

            if (!parse)
            {
                tagValue = "";
                return false;
            }

            ASCIIEncoding asciiEncoding = new ASCIIEncoding();
            tagValue = asciiEncoding.GetString(buffer);

            return !string.IsNullOrEmpty(tagValue);
        }


        /// <summary>
        /// Selects the directory before asking LibTiff; the directory defaults to 0.
        /// </summary>
        public bool IsTiled(int DirectoryNumber = 0)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.IsTiled();
        }

        /// <summary>
        /// These wrappers hide the base methods with new and pass the directory number through
        /// unchanged.
        /// </summary>
        public new int GetImageHeight(int DirectoryNumber)
        {
            return base.GetImageHeight(DirectoryNumber);
        }

        public new int GetImageWidth(int DirectoryNumber)
        {
            return base.GetImageWidth(DirectoryNumber);
        }

        public new int GetNumBitsPerSample(int DirectoryNumber = 0)
        {
            return base.GetNumBitsPerSample(DirectoryNumber);
        }

        public new int GetNumSamplesPerPixel(int DirectoryNumber)
        {
            return base.GetNumSamplesPerPixel(DirectoryNumber);
        }

        public new int GetNumTiles(int DirectoryNumber)
        {
            return base.GetNumTiles(DirectoryNumber);
        }

        public new int GetNumTilesTall(int DirectoryNumber)
        {
            return base.GetNumTilesTall(DirectoryNumber);
        }

        public new int GetNumTilesWide(int DirectoryNumber)
        {
            return base.GetNumTilesWide(DirectoryNumber);
        }

        public new int GetTileHeight(int DirectoryNumber = 0)
        {
            return base.GetTileHeight(DirectoryNumber);
        }

        public new int GetTileWidth(int DirectoryNumber = 0)
        {
            return base.GetTileWidth(DirectoryNumber);
        }

        public new void GetValidRegion(int DirectoryNumber, int TileNumber, out int ValidWidth, out int ValidHeight)
        {
            base.GetValidRegion(DirectoryNumber, TileNumber, out ValidWidth, out ValidHeight);
        }
    }
}
