/*
 * Carries projection, units and data type strings; Empty has all three null.
 */
namespace Geospatial.IO
{
    public struct RasterMetadata
    {
        public static readonly RasterMetadata Empty = new RasterMetadata() { };


        public string Projection { get; set; }
        public string Units { get; set; }

        public string DataType { get; set; }

    }
}
