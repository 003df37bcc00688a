/*
 * One product record from the USGS product service's JSON reply, bound by the service's property
 * names; USGSProduct wraps it for display.
 */
using System.Diagnostics;
using System.Text.Json.Serialization;

namespace Geospatial.IO.Network.USGS
{
    [DebuggerDisplay("{Title}")]
    public class USGSItem
    {
        [JsonPropertyName("title")]
        public string Title { get; set; }
        [JsonPropertyName("downloadURL")]
        public string DownloadURL { get; set; }
        [JsonPropertyName("sizeInBytes")]
        public long SizeInBytes { get; set; }
        [JsonPropertyName("publicationDate")]
        public string PublicationDate { get; set; }
        /// <summary>
        /// Extent arrives only as text; the numeric box is in BoundingBox.
        /// </summary>
        [JsonPropertyName("extent")]
        public string Extent { get; set; }
        [JsonPropertyName("metaUrl")]
        public string MetaURL { get; set; }
        [JsonPropertyName("boundingBox")]
        public BoundingBoxJson BoundingBox { get; set; }
    }
}
