/*
 * Wraps one USGS item for display, deriving a text cell size and a data type from the item's
 * title. The constructor lowercases the title and tests it against a fixed series of phrases in
 * order, and the first match sets CellSize and the data type. With no match, CellSize stays null
 * and the type stays Unknown. The getters return values from the wrapped item, so any change the
 * constructor makes to that item is seen through them.
 */
using System;
using System.Linq;
using Utility;

namespace Geospatial.IO.Network.USGS
{
    public class USGSProduct
    {
        private USGSItem _item;
        private USGSDataType _dataType;

        public string CellSize { get; set; }
        public string Description { get; set; }
        public string Date { get; set; }
        public string FileSize { get; set; }

        /// <summary>
        /// Title must be non-null, since its lowercase copy is searched.
        /// </summary>
        public USGSProduct(USGSItem item)
        {
            _item = item;
            Description = item.Title;
            Date = item.PublicationDate;
            // A zero size is shown as Unknown rather than formatted.
            if(item.SizeInBytes == 0)
                FileSize = "Unknown";
            else
                FileSize = StringHelpers.FormatBytes(item.SizeInBytes);

            string loweredDesc = Description.ToLowerInvariant();

            // The order of these tests settles titles that hold several phrases: the first phrase
            // listed here wins.
            if(loweredDesc.Contains("1 arc second") || loweredDesc.Contains("1 arc-second"))
            {
                CellSize = "30m";
                _dataType = USGSDataType.ElevationModel;
            }
            else if(loweredDesc.Contains("1 meter") || loweredDesc.Contains("one meter"))
            {
                CellSize = "1m";
                _dataType = USGSDataType.ElevationModel;
            }
            else if (loweredDesc.Contains("1/3 arc second") || loweredDesc.Contains("1/3 arc-second") ||
                loweredDesc.Contains("13 arc second") || loweredDesc.Contains("13 arc-second"))
            {
                CellSize = "10m";
                _dataType = USGSDataType.ElevationModel;
                if(loweredDesc.Contains("13 arc second") || loweredDesc.Contains("13 arc-second"))
                {
                    // Only the 13 arc-second spellings reach this. The multiplied size is written
                    // back to the shared item, so GetFileSizeBytes returns it too, and FileSize is
                    // rebuilt from it.
                    item.SizeInBytes *= 1000;

                    if (item.SizeInBytes == 0)
                        FileSize = "Unknown";
                    else
                        FileSize = StringHelpers.FormatBytes(item.SizeInBytes);
                }
            }
            else if(loweredDesc.Contains("-scale"))
            {
                // Collect the characters just before "-scale" back to the previous whitespace,
                // then reverse them: "usgs 1:24000-scale map" yields "1:24000-scale". If no
                // whitespace precedes the token, nothing is set and the type stays Unknown.
                int i = loweredDesc.IndexOf("-scale");
                System.Text.StringBuilder sb = new System.Text.StringBuilder();
                for(int idx = i - 1; idx >= 0; --idx)
                {
                    if(char.IsWhiteSpace(loweredDesc[idx]))
                    {
                        string actualScale = new string(sb.ToString().Reverse().ToArray()) + "-scale";
                        CellSize = actualScale;
                        _dataType = USGSDataType.TopoMap;
                        break;
                    }

                    sb.Append(loweredDesc[idx]);
                }
            }
            else if (loweredDesc.Contains("1/9 arc second") || loweredDesc.Contains("1/9 arc-second"))
            {
                CellSize = "3m";
                _dataType = USGSDataType.ElevationModel;
            }
            else if (loweredDesc.Contains("5 meter") || loweredDesc.Contains("five meter"))
            {
                CellSize = "5m";
                _dataType = USGSDataType.ElevationModel;
            }
            else if (loweredDesc.Contains("2 arc second") || loweredDesc.Contains("2 arc-second"))
            {
                CellSize = "60m";
                _dataType = USGSDataType.ElevationModel;
            }
            else if(loweredDesc.Contains("original"))
            {
                CellSize = "Original";
                _dataType = USGSDataType.ElevationModel;
            }
        }

        /// <summary>
        /// Treats a missing box, or one whose four bounds are all zero, as absent.
        /// </summary>
        private static bool ItemBoundingBoxValid(USGSItem item)
        {
            if (item.BoundingBox == null)
                return false;

            if (item.BoundingBox.MinX == 0 && item.BoundingBox.MaxX == 0 && item.BoundingBox.MinY == 0 && item.BoundingBox.MaxY == 0)
                return false;

            return true;
        }

        /// <summary>
        /// Returns the wrapped item's size, including any scaling done in the constructor.
        /// </summary>
        public long GetFileSizeBytes()
        {
            return _item.SizeInBytes;
        }

        public string GetMetaDataURL()
        {
            return _item.MetaURL;
        }

        public string GetProductDownloadURL()
        {
            return _item.DownloadURL;
        }

        public USGSDataType GetDataType()
        {
            return _dataType;
        }
    }
}
