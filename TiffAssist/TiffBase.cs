using System;
using System.Linq;
using System.Text;
using System.IO;
using System.ComponentModel;
using System.Reflection;
using Geospatial.Rasters;

using BitMiracle.LibTiff.Classic;

namespace TiffAssist
{
    public abstract class TiffBase : IDisposable
    {
        protected const string StreamName = "InMemory";
        protected Tiff _tiffImage;
        protected string _tiffFileName;
        protected static CustomErrorHandler CEH = null;
        protected short _currentDirectory;

        public static readonly string MINIMUM_NAME = "STATISTICS_MINIMUM";
        public static readonly string MAXIMUM_NAME = "STATISTICS_MAXIMUM";
        public static readonly string MEAN_NAME = "STATISTICS_MEAN";
        public static readonly string STANDARD_DEVIATION_NAME = "STATISTICS_STDDEV";
        public static readonly string HISTOGRAM_NAME = "HISTOGRAM";
        public static readonly string PRECISION_NAME = "DECIMAL_PRECISION";
        public static readonly string QUANTILES_NAME = "QUANTILES";
        public static readonly string FRACTION_NODATA_NAME = "FRACTION_NODATA";
        public static readonly string UNITS_NAME = "UNITS";
        public static readonly string TYPE_NAME = "TYPE";             

        protected static Tiff.TiffExtendProc _parentExtender;

        /// <summary>
        /// The extender is set once per process, before any Tiff is opened through this type.
        /// </summary>
        static TiffBase()
        {
            // Set up custom tags (with default field writing info from http://www.libtiff.org/man/tiffset.3tiff.html)
            _parentExtender = Tiff.SetTagExtender(TagExtender);
        }

        /// <summary>
        /// Registers the geo-referencing and GDAL metadata tags so libtiff reads and writes them as
        /// known fields. The pixel scale holds exactly 3 doubles and the tie point exactly 6; the
        /// two ASCII tags have variable length.
        /// </summary>
        public static void TagExtender(Tiff tif)
        {
            TiffFieldInfo[] fieldInfos =
                {
                new TiffFieldInfo((TiffTag)33550, 3, 3, TiffType.DOUBLE, FieldBit.Custom, true, false, "ModelPixelScaleTag"),
                new TiffFieldInfo((TiffTag)33922, 6, 6, TiffType.DOUBLE, FieldBit.Custom, true, false, "ModelTiePointTag"),
                new TiffFieldInfo((TiffTag)42112, -1, -1, TiffType.ASCII, FieldBit.Custom, true, false, "GDALMetadata"),
                new TiffFieldInfo((TiffTag)42113, -1, -1, TiffType.ASCII, FieldBit.Custom, true, false, "NoData")
            };

            tif.MergeFieldInfo(fieldInfos, fieldInfos.Length);

            // Chains to whatever extender was installed before, so tags registered elsewhere stay
            // known.
            if (_parentExtender != null)
                _parentExtender(tif);
        }


        protected bool _isDisposed;

        #region Init/Deinit
        // Allow only creation of derived classes. 
        protected TiffBase(string filename, string mode, bool deleteExistingFile = true)
        {
            //BigTiff + append mode doesn't work for whatever reason.
            if (deleteExistingFile && File.Exists(filename))
            {
                File.Delete(filename);
            }

            //Create directory path
            string directory = Path.GetDirectoryName(filename);
            if (!string.IsNullOrEmpty(directory) && !Directory.Exists(directory))
                Directory.CreateDirectory(directory);

            // Ensure that error messages go to the debugger if a debugger is running.
            // If no debugger is running, do nothing.
            if (CEH == null)
            {
                CEH = new CustomErrorHandler();
                Tiff.SetErrorHandler(CEH);
            }

            _tiffFileName = filename;
            _tiffImage = TiffOpenCheckMode(filename, ref mode);
            _currentDirectory = -1;
            if (_tiffImage == null)
                throw new Exception("Could not open " + filename);
        }

        //Work-around Tiff.Open() bugginess
        protected static Tiff TiffOpenCheckMode(string filename, ref string mode)
        {
            //bigtiff opening will break an ordinary write mode, means the image files are destroyed on writing. Dumb bug in libtiff or BitMiracle opening.
            if (File.Exists(filename))
            {
                if (IsBigTiff(filename) && mode.Contains('a') && !mode.Contains('8'))
                    mode = mode + "8";
                else if (mode.Contains('w'))
                    File.Delete(filename);               
            }
            return Tiff.Open(filename, mode);
        }

        /// <summary>
        /// A stream is always opened for writing. The placeholder name stands in as the filename.
        /// </summary>
        protected TiffBase(Stream stream)
        {
            // Ensure that error messages go to the debugger if a debugger is running.
            // If no debugger is running, do nothing.
            if (CEH == null)
            {
                CEH = new CustomErrorHandler();
                Tiff.SetErrorHandler(CEH);
            }

            _tiffFileName = StreamName;
            _tiffImage = Tiff.ClientOpen(StreamName, "w", stream, new TiffStream());
            _currentDirectory = -1;
            if (_tiffImage == null)
                throw new Exception("Could not open source stream.");
        }

        #endregion Init/Deinit

        /// <summary>
        /// Returns the tiff filename/path.
        /// </summary>
        public string Filename
        {
            get { return _tiffFileName; }
        }

        #region GetAndTest
        /// <summary>
        /// Get the description of the enumeration for improved text descriptions that can contain spaces
        /// </summary>
        /// <param name="Rounding"></param>
        /// <returns></returns>
        public static string GetDescription(RoundTo Rounding)
        {
            FieldInfo fi = Rounding.GetType().GetField(Rounding.ToString());

            DescriptionAttribute[] attributes = (DescriptionAttribute[])fi.GetCustomAttributes(
                typeof(DescriptionAttribute), false);

            if (attributes.Length == 0)
                return Rounding.ToString();
            else
                return attributes[0].Description;
        }

        public static bool IsIEEFPData(string Filename)
        {
            // Opens a separate reader, so the file is opened and closed on every call.
            using (TiffReader<byte> reader = new TiffReader<byte>(Filename))
            {
                var value = reader._tiffImage.GetField(TiffTag.SAMPLEFORMAT);
                try
                {
                    if (value == null)
                        return false;

                    if (value.Length == 0)
                        return false;

                    // Only the first sample's format is checked. A missing or unreadable tag
                    // counts as not floating point.
                    if ((SampleFormat)value[0].Value == SampleFormat.IEEEFP)
                        return true;

                    return false;
                }
                catch { return false; }
            }
        }

        internal static SampleFormat GetFormat(string filename)
        {
            using (TiffReader<byte> reader = new TiffReader<byte>(filename))
            {
                return reader.GetFormat();
            }
        }

        /// <summary>
        /// Returns VOID when the tag is absent, empty or not convertible.
        /// </summary>
        public SampleFormat GetFormat()
        {
            var value = _tiffImage.GetField(TiffTag.SAMPLEFORMAT);
            try
            {
                if (value == null)
                    return SampleFormat.VOID;

                if (value.Length == 0)
                    return SampleFormat.VOID;

                return (SampleFormat)value[0].Value;
            }
            catch { return SampleFormat.VOID; }
        }

        public static int BitsPerSample(string filename)
        {
            using (TiffReader<byte> reader = new TiffReader<byte>(filename))
            {
                return reader.BitsPerSample();
            }
        }

        /// <summary>
        /// In a single channel image (eg. floating-point), all samples are the same type.
        /// </summary>
        /// <returns></returns>
        public int BitsPerSample()
        {
            // Returns 0 when the tag is absent or cannot be read as a short.
            var value = _tiffImage.GetField(TiffTag.BITSPERSAMPLE);
            try
            {
                if (value == null)
                    return 0;

                if (value.Length == 0)
                    return 0;

                return (short)value[0].Value;
            }
            catch { return 0; }
        }

        /// <summary>
        /// Returns true if the tiff is a bigtiff, false if not.
        /// </summary>
        /// <param name="filename">The path filename to check.</param>
        /// <returns>True if bigtiff, false if not.</returns>
        /// <exception cref="Exception">The byte order is incorrect or the file does not have a correct tiff header.</exception>
        public static bool IsBigTiff(string filename)
        {
            using (StreamReader reader = new StreamReader(filename, Encoding.UTF8))
            {
                // Find the tiff magic number:
                // big endian - MM - 77an (uppercase m)
                // little endian - II - 73dec (uppercase I)
                bool isBigEndian;
                int val = reader.Read();
                if (val == 'M')
                    isBigEndian = true;
                else if (val == 'I')
                    isBigEndian = false;
                else
                    throw new Exception("Bad tiff format.");

                //Same as checking the bom in text files.
                val = reader.Read();
                if ((!isBigEndian && val != 'I') || (isBigEndian && val != 'M'))
                    throw new Exception("Bad tiff format.");

                //42 for a normal tiff, 43 for a bigTiff
                val = reader.Read();
                if (isBigEndian) //Skip extra byte of TIFF header in big-endian.
                    val = reader.Read();

                if (val == 43)
                    return true;
                else if (val == 42)
                    return false;
                else
                    throw new Exception("Bad tiff format.");
            }
        }

        /// <summary>
        /// Returns whether the file passed in is a tiff file according to the header.
        /// </summary>
        /// <param name="filename">The filename to check.</param>
        /// <returns>Whether the file passed in is a tiff file according to the header.</returns>
        public static bool IsTiffFile(string filename)
        {
            using (StreamReader reader = new StreamReader(filename, Encoding.UTF8))
            {
                // Find the tiff magic number:
                // big endian - MM - 77an (uppercase m)
                // little endian - II - 73dec (uppercase I)
                bool isBigEndian;
                int val = reader.Read();
                if (val == 'M')
                    isBigEndian = true;
                else if (val == 'I')
                    isBigEndian = false;
                else
                    return false;

                //Same as checking the bom in text files.
                val = reader.Read();
                if ((!isBigEndian && val != 'I') || (isBigEndian && val != 'M'))
                    return false;

                //42 for a normal tiff, 43 for a bigTiff
                val = reader.Read();
                if (isBigEndian)
                    val = reader.Read();

                // Both the classic (42) and BigTIFF (43) versions count as TIFF.
                if (val == 43)
                    return true;
                if (val == 42)
                    return true;
                else
                    return false;
            }
        }
        #endregion GetAndTest

        #region Directory/DimInfo
        /// <summary>
        /// Skips the libtiff directory switch when the directory is already current. This only
        /// holds if nothing else calls SetDirectory on _tiffImage directly. The constructors set
        /// -1, so the first call always switches.
        /// </summary>
        protected void SetDirectory(short directoryNumber)
        {
            if (_currentDirectory != directoryNumber)
            {
                _tiffImage.SetDirectory(directoryNumber);
                _currentDirectory = directoryNumber;
            }
        }
        /// <summary>
        /// The number is narrowed to short, so it must not exceed short.MaxValue.
        /// </summary>
        protected void SetDirectory(int directoryNumber)
        {
            SetDirectory((short)directoryNumber);
        }

        public int GetNumDirectories()
        {
            return _tiffImage.NumberOfDirectories();
        }

        /// <summary>
        /// Get number of samples per pixel in tiff directory. For instance, RGB tiff would be 3.
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <returns></returns>
        protected int GetNumSamplesPerPixel(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.SAMPLESPERPIXEL)[0].ToInt();
        }

        protected int GetNumBitsPerSample(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.BITSPERSAMPLE)[0].ToInt();
        }

        protected int GetNumTilesWide(int DirectoryNumber)
        {
            int imgWidth = GetImageWidth(DirectoryNumber);
            int tileWidth = GetTileWidth(DirectoryNumber);
            return GetNumTilesWide(imgWidth, tileWidth);
        }
        protected static int GetNumTilesWide(int imgWidth, int tileWidth)
        {
            // Ceiling division counts a partial edge tile as a whole tile. For example, 1000 / 256
            // = 3.9, which gives 4.
            double wide = imgWidth / (double)tileWidth;
            return Convert.ToInt32(Math.Ceiling(wide));
        }

        protected int GetNumTilesTall(int DirectoryNumber)
        {
            int imgHeight = GetImageHeight(DirectoryNumber);
            int tileHeight = GetTileHeight(DirectoryNumber);

            double high = imgHeight / (double)tileHeight;
            return Convert.ToInt32(Math.Ceiling(high));
        }

        /// <summary>
        /// Get the total number of tiles in a directory
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <returns></returns>
        protected int GetNumTiles(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.NumberOfTiles();
        }


        /// <summary>
        /// Get the total pixel width of a tiff directory
        /// </summary>
        /// <param name="DirectoryNumber"></param>
        /// <returns></returns>
        protected int GetImageWidth(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.IMAGEWIDTH)[0].ToInt();
        }
        protected int GetImageHeight(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.IMAGELENGTH)[0].ToInt();
        }

        protected int GetTileWidth(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.TILEWIDTH)[0].ToInt();
        }
        protected int GetTileHeight(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            return _tiffImage.GetField(TiffTag.TILELENGTH)[0].ToInt();
        }

        /// <summary>
        /// For example, a 232 by 256 edge tile holds 59392 valid cells.
        /// </summary>
        protected int GetNumValidCells(int DirectoryNumber, int tileIdx)
        {
            GetValidRegion(DirectoryNumber, tileIdx, out int validWidth, out int validHeight);
            return validWidth * validHeight;
        }

        /// <summary>
        /// Each getter may switch the current directory, so later reads on this instance see
        /// directoryNumber.
        /// </summary>
        public void GetValidRegion(int directoryNumber, int tileNumber, out int validWidth, out int validHeight)
        {
            int width = this.GetTileWidth(directoryNumber);
            int height = this.GetTileHeight(directoryNumber);
            int imgWidth = this.GetImageWidth(directoryNumber);
            int imgHeight = this.GetImageHeight(directoryNumber);
            GetValidRegionThreadsafe(width, height, imgWidth, imgHeight, tileNumber, out validWidth, out validHeight);
        }

        /// <summary>
        /// Finds how much of a tile lies inside the image. Tiles are numbered row by row, so the
        /// column is tileNumber modulo the tile columns and the row is tileNumber divided by them.
        /// The far edge of the tile, minus the image size, is how much it overhangs. For example, a
        /// 1000-pixel-wide image with 256-pixel tiles has 4 tile columns. Tile 3 ends at 1024 and
        /// overhangs by 24, so 232 pixels are valid. It reads no directory state, only its
        /// arguments, so it can run in parallel.
        /// </summary>
        public static void GetValidRegionThreadsafe(int tileWidth, int tileHeight, int imgWidth, int imgHeight, int tileNumber, out int validWidth, out int validHeight)
        {
            //For each piece/tile. Does the tile complete exist within the makeup of the image? If not, calculate 
            int tRemainder;
            int tWidth;
            int tHeight;
            int tXOffset;
            int tYOffset;

            // A zero tile width or image width makes this conversion or the modulo below throw.
            int numTilesWide = GetNumTilesWide(imgWidth, tileWidth);

            //Calculate x and y tile               
            int xTile = tileNumber % numTilesWide;
            int yTile = tileNumber / numTilesWide;

            //Calculate offset (in pixels)
            tXOffset = (xTile + 1) * tileWidth;
            tYOffset = (yTile + 1) * tileHeight;

            //Check
            tRemainder = tXOffset - imgWidth;
            int tYRemainder = tYOffset - imgHeight;

            if (tRemainder > 0)
                tWidth = tileWidth - tRemainder;
            else
                tWidth = tileWidth;

            if (tYRemainder > 0)
                tHeight = tileHeight - tYRemainder;
            else
                tHeight = tileHeight;


            validWidth = tWidth;
            validHeight = tHeight;
        }
        #endregion Directory/DimInfo

        #region ColormapAndDebug

        /// <summary>
        /// Returns null unless all three channels are present as short arrays of equal length.
        /// </summary>
        public Tuple<byte, byte, byte>[] GetColorMap(int DirectoryNumber)
        {
            SetDirectory((short)DirectoryNumber);
            FieldValue[] values = _tiffImage.GetField(TiffTag.COLORMAP);

            if (values == null || values.Length != 3)
                return null;

            short[] resultsr = values[0].Value as short[];
            if (resultsr == null)
                return null;

            short[] resultsg = values[1].Value as short[];
            if (resultsg == null)
                return null;

            short[] resultsb = values[2].Value as short[];
            if (resultsb == null)
                return null;

            if (resultsr.Length != resultsb.Length || resultsr.Length != resultsg.Length)
                return null;

            float max = 65535;

            int size = resultsr.Length;
            Tuple<byte, byte, byte>[] retVal = new Tuple<byte, byte, byte>[size];
            for (int idx = 0; idx < size; idx++)
            {
                // Entries are 16-bit unsigned values held in shorts. The UInt16 cast restores
                // 0..65535 before scaling to 0..255. For example, 65535 gives 255 and 32768 gives
                // 128.
                byte val1 = (byte)Math.Round(255 * (UInt16)resultsr[idx] / max);
                byte val2 = (byte)Math.Round(255 * (UInt16)resultsg[idx] / max);
                byte val3 = (byte)Math.Round(255 * (UInt16)resultsb[idx] / max);

                retVal[idx] = new Tuple<byte, byte, byte>(val1, val2, val3);
            }

            return retVal;
        }

        public static void PrintDebugInfo(string tiffFilename, string debugInfoFilename)
        {
            using (TiffReader<byte> reader = new TiffReader<byte>(tiffFilename))
            {
                reader.PrintDebugInfo(debugInfoFilename);
            }
        }
        #endregion ColormapAndDebug

        #region MSDisposer
        /// <summary>
        /// Safe to call repeatedly, because _isDisposed stops a second Dispose of _tiffImage.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (_isDisposed)
                return;

            //Used by implementing classes to close opened streams and manage other resources.
            _tiffImage?.Dispose();
            _isDisposed = true;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        ~TiffBase()
        {
            // The finalizer runs the same cleanup, with disposing false.
            Dispose(false);
        }


        #endregion MSDisposer
    }

}
