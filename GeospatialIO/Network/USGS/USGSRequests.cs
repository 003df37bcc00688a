/*
 * Static helpers for the USGS product access service. GetProductsFromExtent reprojects an extent
 * to WGS84 and builds a products query URL with a bounding box and a result limit. For each data
 * type it also adds the GeoTIFF format and dataset names from two lookup tables. It then sends the
 * query through one shared HttpClient and parses the JSON reply into a USGSProductQuery.
 * CompareCellSizesElevationModel orders cell-size strings such as those USGSProduct produces,
 * numerically where it can, and ServerAvailable pings the same host.
 */
using Geospatial.GDALAssist;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.Json.Serialization;
using System.Threading.Tasks;
using Utility;

namespace Geospatial.IO.Network.USGS
{
    public static class USGSRequests
    {
        private static readonly HttpClient _client = new HttpClient();
        /// <summary>
        /// Dataset names sent for TopoMap queries; only the values reach the URL, joined with
        /// commas.
        /// </summary>
        private static readonly Dictionary<USGSDataset, string> _topoMapDatasetToDatasetName = new Dictionary<USGSDataset, string>()
        {
            { USGSDataset.NEDThirdArcSecondContours, "National Elevation Dataset (NED) 1/3 arc-second - Contours" },
            { USGSDataset.HistoricalTopoMaps, "Historical Topographic Maps" },
            { USGSDataset.USTopoCurrent, "US Topo Current" },
            { USGSDataset.USTopoHistorical, "US Topo Historical" }
        };

        /// <summary>
        /// Dataset names sent for ElevationModel queries, joined the same way.
        /// </summary>
        private static readonly Dictionary<USGSDataset, string> _elevationModelDatasetToDatasetName = new Dictionary<USGSDataset, string>()
        {
            { USGSDataset.NED1ArcSecond, "National Elevation Dataset (NED) 1 arc-second" },
            { USGSDataset.NED1ThirdArcSecond, "National Elevation Dataset (NED) 1/3 arc-second" },
            { USGSDataset.DEM1Meter, "Digital Elevation Model (DEM) 1 meter" },
            { USGSDataset.NED1NinthArcSecond, "National Elevation Dataset (NED) 1/9 arc-second" },
            { USGSDataset.NEDAlaska2ArcSecond, "National Elevation Dataset (NED) Alaska 2 arc-second" },
            { USGSDataset.IfsarDEMAlaska5Meter, "Alaska IFSAR 5 meter DEM" },
            { USGSDataset.DEMOriginalProductResolution, "Original Product Resolution (OPR) Digital Elevation Model (DEM)" },
            { USGSDataset.IfsarDSM, "Ifsar Digital Surface Model (DSM)" }
        };

        /// <summary>
        /// Host name used both in the request URL and for the availability ping.
        /// </summary>
        private static string _domain = "tnmaccess.nationalmap.gov";
        private static string _baseURL = "https://" + _domain + "/api/v1/";
        private static string _productsUrlString = "products?";
        /// <summary>
        /// Upper limit on items asked for in one query, sent as the max parameter.
        /// </summary>
        private static int _numberFilesToQuery = 1000;

        /// <summary>
        /// Orders cell-size strings by the number formed from their digits and dots, so "10m" comes
        /// before "30m". A string with a number sorts before one without, such as "Original", and
        /// two strings without numbers are compared as strings. A null first argument returns 1
        /// even when both are null, and a null second argument returns -1, so nulls go last.
        /// </summary>
        public static int CompareCellSizesElevationModel(string cellSize1, string cellSize2)
        {
            bool c1Valid = false;
            bool c2Valid = false;
            double c1Val = 0;
            double c2Val = 0;

            string c1Numeric = "";
            if(cellSize1 == null)
                return 1;

            for (int i = 0; i < cellSize1.Length; ++i)
            {
                // Every other character is dropped, so "1:24000-scale" reads as 124000 and "3m" as
                // 3.
                if (char.IsNumber(cellSize1[i]) || cellSize1[i] == '.')
                {
                    c1Numeric += cellSize1[i];
                }
            }

            // An empty string fails to parse, which marks the value as non-numeric.
            c1Valid = double.TryParse(c1Numeric, out c1Val);
  
            string c2Numeric = "";
            if (cellSize2 == null)
                return -1;

            for (int i = 0; i < cellSize2.Length; ++i)
            {
                if (char.IsNumber(cellSize2[i]) || cellSize2[i] == '.')
                {
                    c2Numeric += cellSize2[i];
                }
            }

            c2Valid = double.TryParse(c2Numeric, out c2Val);

            if(c1Valid && c2Valid)
                return c1Val.CompareTo(c2Val);

            if (c1Valid && !c2Valid)
                return -1;

            if (!c1Valid && c2Valid)
                return 1;

            return cellSize1.CompareTo(cellSize2);
        }

        /// <summary>
        /// Case-sensitive substring test; cellSize must be non-null.
        /// </summary>
        public static bool FilterMatchText(string textToMatch, string cellSize)
        {
            return cellSize.Contains(textToMatch);
        }

        public static async Task<bool> GetProductsFromExtent(Extent extent, Projection projection, USGSDataType dataType)
        {
            // This is a process-wide static setting, not one scoped to this request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            string queryUrlString = _baseURL + _productsUrlString;
            // The bbox is always sent in WGS84 coordinates, whatever the caller's projection.
            Extent wgsExtent = Projector.GetBoundingBox(extent, projection, WellKnownProjections.WGS84, 6);
            // The order is lower-left X, lower-left Y, upper-right X, upper-right Y. The invariant
            // culture keeps a dot as the decimal separator whatever the machine's locale.
            queryUrlString += "&bbox=" + wgsExtent.LowerLeft.X.ToString(CultureInfo.InvariantCulture) + "," + wgsExtent.LowerLeft.Y.ToString(CultureInfo.InvariantCulture) + "," + wgsExtent.UpperRight.X.ToString(CultureInfo.InvariantCulture) + "," + wgsExtent.UpperRight.Y.ToString(CultureInfo.InvariantCulture);
            queryUrlString += "&max=" + _numberFilesToQuery;

            // Unknown adds no format or dataset filter, so the query is limited only by box and
            // count.
            switch (dataType)
            {
                case USGSDataType.ElevationModel:
                    queryUrlString += "&prodFormats=GeoTIFF";   // We could actually specify a bunch formats for multi-options.
                    queryUrlString += "&datasets=";
                    queryUrlString += string.Join(",", _elevationModelDatasetToDatasetName.Values);
                    break;
                case USGSDataType.TopoMap:
                    queryUrlString += "&prodFormats=GeoTIFF";   // We could actually specify a bunch formats for multi-options.
                    queryUrlString += "&datasets=";
                    queryUrlString += string.Join(",", _topoMapDatasetToDatasetName.Values);
                    break;
                default:
                    break;
            }

            // Any exception from the request or from parsing the reply makes the result false.
            // True means a success status and a body that deserialized without throwing.
            try
            {
                using HttpResponseMessage response = await _client.GetAsync(queryUrlString);

                if (response.IsSuccessStatusCode)
                {
                    string ret = await response.Content.ReadAsStringAsync();
                    JsonSerializerOptions opt = new JsonSerializerOptions();
                    USGSProductQuery query = JsonSerializer.Deserialize<USGSProductQuery>(ret, opt);

                    return true;
                }

                return false;
            }
            catch
            {
                return false;
            }
        }

        public static void DownloadProducts()
        {

        }

        /// <summary>
        /// A null product counts as an empty cell size, which fails to parse and so sorts after
        /// numeric sizes. A product whose CellSize is null sorts after that.
        /// </summary>
        private static int CompareProductsElevationModel(USGSProduct product1, USGSProduct product2)
        {
            string product1cellSize = "";
            string product2cellSize = "";

            if(product1 != null)
                product1cellSize = product1.CellSize;

            if(product2 != null)
                product2cellSize = product2.CellSize;

            return CompareCellSizesElevationModel(product1cellSize, product2cellSize);
        }

        /// <summary>
        /// Sends one ICMP echo to the service host with a 5000 ms timeout. A non-success status or
        /// any exception gives false.
        /// </summary>
        public static async Task<bool> ServerAvailable()
        {
            bool retVal = false;
            System.Net.NetworkInformation.Ping pingSender = new System.Net.NetworkInformation.Ping();

            try
            {
                var reply = await pingSender.SendPingAsync(_domain, 5000);
                if (reply.Status == System.Net.NetworkInformation.IPStatus.Success)
                    retVal = true;
            }
            catch
            {
                return false;
            }
            return retVal;
        }
    }
}
