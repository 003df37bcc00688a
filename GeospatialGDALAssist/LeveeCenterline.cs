/*
 * Holds one levee centerline record as settable auto-properties with no logic or validation; unset
 * int and float fields read as 0 and unset strings as null, so a zero cannot be told apart from a
 * missing value.
 */
namespace Geospatial.GDALAssist
{
    /// <summary>
    /// Data model for LEVEE_CENTERLINE_SYSTEM_VIEW table within the NLD.
    /// </summary>
    public class LeveeCenterline
    {
        public int LEVEE_ID { get; set; }
        public int FC_SEGMENT_ID { get; set; }
        public string FEATURE_NAME { get; set; }
        public float FEATURE_LENGTH { get; set; }
        public string GAGE_CODE { get; set; }
        public string GAGE_OWNER { get; set; }
        public string CREST_ACCESS { get; set; }
        public string FLOOD_SOURCE { get; set; }
        public string COMMENTS { get; set; }
        public int SUBMISSION_ID { get; set; }
        public int COORDCAP_ID { get; set; }
        public int BANKSIDE_ID { get; set; }
        public int STRMAT_ID { get; set; }
        public int LEVTYPE_ID { get; set; }
        public string SYSTEM_NAME { get; set; }
        public float FLOOD_RECORD_FLOW { get; set; }
        /// <summary>
        /// Kept as a string, so no date parsing or culture rules apply here.
        /// </summary>
        public string FLOOD_RECORD_DATE { get; set; }
        public string SYSTEM_COMMENTS { get; set; }
        public string SEGMENT_NAME { get; set; }
        /// <summary>
        /// An int here, while LeveeFloodwall keeps DESIGN_FREQUENCY as float.
        /// </summary>
        public int DESIGN_FREQUENCY { get; set; }
        public float FREEBOARD { get; set; }
    }
}
