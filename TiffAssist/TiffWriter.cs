/*
 * Creates a single-band tiled TIFF whose elements are of value type T and fixes its layout tags at
 * construction. Both constructors open the output through the base class and then run the same
 * initialization. That initialization takes the bit depth from the size of T, applies the
 * metadata's text, tile size and overview flag, and records the directory index and tile grid for
 * subclasses. Subclasses supply the tile writing. On disposal, the NODATA tag is set from the
 * metadata before the base disposal runs.
 */
using BitMiracle.LibTiff.Classic;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using Utility;


namespace TiffAssist
{
    public abstract class TiffWriter<T> : TiffWriterBase where T : struct
    {
        protected int CurrentDir { get; private set; } //output geotiff vars
        protected int Width { get; private set; }
        protected int Height { get; private set; }
        protected int TilesWide { get; private set; }
        protected int TilesTall { get; private set; }
        protected int SizeOfT { get; private set; }
        protected bool TrackStats { get; private set; }
        protected TiffMetadata<T> Metadata { get; private set; }
        public Dictionary<int, Stats> TileStats { get; private set; }

        /// <summary>
        /// Opens with "a" plus appendArg when the file exists and deleteExistingFile is false,
        /// otherwise with "w" plus appendArg; appendArg is added to the mode string unchanged.
        /// </summary>
        public TiffWriter(string tiffFilename, int imageWidth, int imageHeight, SampleFormat dataFormat, bool trackStats, TiffMetadata<T> metadata, string appendArg = "",
            bool deleteExistingFile = true)
                : base(tiffFilename, System.IO.File.Exists(tiffFilename) && !deleteExistingFile ? "a" + appendArg : "w" + appendArg, deleteExistingFile)
        {
            Initialize(imageWidth, imageHeight, dataFormat, trackStats, metadata);
        }

        public TiffWriter(System.IO.Stream stream, int imageWidth, int imageHeight, SampleFormat dataFormat, bool trackStats, TiffMetadata<T> metadata)
                : base(stream)
        {
            Initialize(imageWidth, imageHeight, dataFormat, trackStats, metadata);
        }

        private void Initialize(int imageWidth, int imageHeight, SampleFormat dataFormat, bool trackStats, TiffMetadata<T> metadata)
        {
            // Bits per sample comes from the marshalled size of T: a float is 4 bytes, so
            // BITSPERSAMPLE becomes 32, and a double gives 64.
            SizeOfT = Marshal.SizeOf(default(T));

            //set output instance vars
            Width = imageWidth;
            Height = imageHeight;
            Metadata = metadata;
            TrackStats = trackStats;
            TileStats = new Dictionary<int, Stats>();

            // Text tags are set only when the metadata string is non-empty, so null or "" leaves
            // the tag absent.
            if (!string.IsNullOrEmpty(Metadata.Artist))
            {
                _tiffImage.SetField(TiffTag.ARTIST, Metadata.Artist);
            }
            if (!string.IsNullOrEmpty(Metadata.Software))
            {
                _tiffImage.SetField(TiffTag.SOFTWARE, Metadata.Software);
            }
            if (!string.IsNullOrEmpty(Metadata.ImageDescription))
            {
                _tiffImage.SetField(TiffTag.IMAGEDESCRIPTION, Metadata.ImageDescription);
            }

            _tiffImage.SetField(TiffTag.IMAGEWIDTH, Width);
            _tiffImage.SetField(TiffTag.IMAGELENGTH, Height);
            _tiffImage.SetField(TiffTag.TILEWIDTH, Metadata.TileWidth);
            _tiffImage.SetField(TiffTag.TILELENGTH, Metadata.TileHeight);
            // Fixed layout: one sample per pixel, contiguous planes, top-left origin,
            // minimum-is-black grey and deflate compression.
            _tiffImage.SetField(TiffTag.SAMPLESPERPIXEL, 1);
            _tiffImage.SetField(TiffTag.BITSPERSAMPLE, SizeOfT * 8);
            _tiffImage.SetField(TiffTag.PLANARCONFIG, PlanarConfig.CONTIG);
            _tiffImage.SetField(TiffTag.ORIENTATION, Orientation.TOPLEFT);
            _tiffImage.SetField(TiffTag.SAMPLEFORMAT, dataFormat);
            _tiffImage.SetField(TiffTag.PHOTOMETRIC, Photometric.MINISBLACK);
            _tiffImage.SetField(TiffTag.COMPRESSION, Compression.ADOBE_DEFLATE);
            _tiffImage.SetField(TiffTag.ZIPQUALITY, 1);
            // SUBFILETYPE is set to a reduced image only when the metadata asks for an overlay;
            // otherwise it is left unset.
            if (Metadata.IsLowResOverlay)
                _tiffImage.SetField(TiffTag.SUBFILETYPE, FileType.REDUCEDIMAGE);
            _tiffImage.SetField(TiffTag.FILLORDER, FillOrder.MSB2LSB);

            // CurrentDir and the tile grid are read only after the size and tile tags above have
            // been set.
            CurrentDir = GetNumDirectories();
            TilesWide = GetNumTilesWide(CurrentDir);
            TilesTall = GetNumTilesTall(CurrentDir);
        }

        public abstract void WriteTile(int tileNumber, T[] data);

        public abstract void WriteTile(int tileNumber, T[,] data);

        protected override void Dispose(bool isDisposing)
        {
            // Skips the NODATA step when _isDisposed is already set.
            if (_isDisposed)
                return;

            // The no-data value is stored as text: a non-empty override is written as is,
            // otherwise NoDataValue.ToString() is used. Both paths set the tag before base.Dispose
            // is called.
            if (string.IsNullOrEmpty(Metadata.NoDataValueStringOverride))
                _tiffImage.SetField((TiffTag)CustomTags.NODATA, Metadata.NoDataValue.ToString());
            else
                _tiffImage.SetField((TiffTag)CustomTags.NODATA, Metadata.NoDataValueStringOverride);

            base.Dispose(isDisposing);
        }
    }
}
