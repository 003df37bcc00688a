/*
 * Top-level JSON reply of a USGS product query: the total count, the returned items and any error
 * message from the service.
 */
using System.Collections.Generic;
using System.Diagnostics;
using System.Text.Json.Serialization;

namespace Geospatial.IO.Network.USGS
{
    [DebuggerDisplay("{Total} items")]
    public class USGSProductQuery
    {
        [JsonPropertyName("total")]
        public int Total { get; set; }
        [JsonPropertyName("items")]
        public List<USGSItem> Items { get; set; }
        [JsonPropertyName("errorMessage")]
        public string ErrorMessage { get; set; }
    }
}
