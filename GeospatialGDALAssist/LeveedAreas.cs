/*
 * Holds one leveed area record as settable auto-properties with no behaviour; unlike the other two
 * models it carries FC_SYSTEM_ID rather than FC_SEGMENT_ID.
 */
namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Data model for LEVEED_AREA_SYSTEM_VIEW table within the NLD.
    /// </summary>
    public class LeveedAreas
    {
        public int LEVEED_ID { get; set; }
        public int FC_SYSTEM_ID { get; set; }
        public string FEATURE_NAME { get; set; }
        public string LEVEE_COMMENTS { get; set; }
        public string SYSTEM_NAME { get; set; }
        public float FLOOD_RECORD_FLOW { get; set; }
        public string FLOOD_RECORD_DATE { get; set; }
        public string SYSTEM_COMMENTS { get; set; }
    }
}
