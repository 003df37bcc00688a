/*
 * Holds per-image settings that writers take and TiffReader.GetTiffMetadata returns: tile size,
 * descriptive tags, nodata value, rounding and optional value bounds.
 */
using Geospatial.Rasters;

namespace TiffAssist
{
        public class TiffMetadata<T> where T : struct
        {
            public int TileWidth = 256;
            public int TileHeight = 256;
            public bool IsLowResOverlay  = false;
            public string CompressionUsed;
            public string Artist = "";
            public string Software = "";
            public T NoDataValue;
            public string NoDataValueStringOverride;
            public string DataType = "";
            public string DataUnits = "";
            public string ImageDescription = "";
            public float? HistogramBinSize;
            public RoundTo Rounding;
            public T? MaxReasonableValue;
            public T? MinReasonableValue;

            /// <summary>
            /// Only NoDataValue and Rounding are set here, so every other field keeps its
            /// initializer or default, and the nullable fields stay null, until a caller sets them.
            /// </summary>
            public TiffMetadata(T noDataValue, RoundTo rounding)
            {
                NoDataValue = noDataValue;
                Rounding = rounding;
                return;
            }
        }
}
