/*
 * Holds one floodwall record as plain settable auto-properties with no behaviour; unset numbers
 * read as 0 and unset strings as null.
 */
namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Data model for LEVEE_FLOODWALL_SYSTEM_VIEW table within the NLD.
    /// </summary>
    public class LeveeFloodwall
    {
        public int FLOODWALL_ID { get; set; }
        public int FC_SEGMENT_ID { get; set; }
        public string FEATURE_NAME { get; set; }
        public float FEATURE_LENGTH { get; set; }
        public string GAGE_CODE { get; set; }
        /// <summary>
        /// Single-precision float, so measurements keep roughly seven significant digits.
        /// </summary>
        public float WALL_HEIGHT { get; set; }
        public float FOUNDATION_WIDTH { get; set; }
        public float WALL_WIDTH { get; set; }
        public float WALL_DEPTH { get; set; }
        public string FLOOD_SOURCE { get; set; }
        public float HORIZ_ACCURACY { get; set; }
        public float VERT_ACCURACY { get; set; }
        public string WALLTYPE { get; set; }
        public string TYPE_CUT { get; set; }
        /// <summary>
        /// Held as text, unlike the integer COORDCAP_ID in LeveeCenterline.
        /// </summary>
        public string COORDCAP { get; set; }
        public string SYSTEM_NAME { get; set; }
        public float FLOOD_RECORD_FLOW { get; set; }
        public string FLOOD_RECORD_DATE { get; set; }
        public string SYSTEM_COMMENTS { get; set; }
        public string SEGMENT_NAME { get; set; }
        /// <summary>
        /// A float here, whereas LeveeCenterline keeps DESIGN_FREQUENCY as int, so code that uses
        /// both must convert.
        /// </summary>
        public float DESIGN_FREQUENCY { get; set; }
        public float FREEBOARD { get; set; }
    }
}
