/*
 * Process-wide settings kept in static properties: the unit system, a debug flag and the face
 * water-surface mode. The unit label strings are worked out from Units on every read.
 */
namespace Geospatial
{
    public static class SharedData
    {
        public static UnitSystem Units { get; set; }

        public static bool DebugMode { get; set; } = false;

        public static string ShortLengthUnits
        {
            get
            {
                if (Units == UnitSystem.SI)
                    return "m";
                if (Units == UnitSystem.USCustomary)
                    return "ft";
                return "";
            }
        }

        public static string SuperShortLengthUnits
        {
            get
            {
                if (Units == UnitSystem.SI)
                    return "mm";
                if (Units == UnitSystem.USCustomary)
                    return "in";
                return "";
            }
        }

        public static string SuperShortLengthHourlyUnits
        {
            get
            {
                // Any unit system other than SI or USCustomary yields an empty label, so this
                // becomes just "/hr".
                return SuperShortLengthUnits + "/hr";
            }
        }

        public static FaceWaterSurfaceMode FaceWSMode = FaceWaterSurfaceMode.Adjusted;
    }
}
