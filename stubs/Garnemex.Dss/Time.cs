// Stand-in for the DSS library (not to be had): DSS date-time text ("01JAN2000", "01JAN2000 0130", "01JAN2000:2400").
using System;
using System.Globalization;

namespace Garnemex.Dss
{
    public static class Time
    {
        private static readonly string[] _timeFormats = { "HHmm", "HH:mm", "HH:mm:ss", "HHmmss" };

        public static bool TryConvertFromGarnemexDateTime(string text, out DateTime dt)
        {
            dt = default;
            if (string.IsNullOrWhiteSpace(text)) return false;
            text = text.Trim();
            if (text.Length < 9) return false;
            if (!DateTime.TryParseExact(text.Substring(0, 9), "ddMMMyyyy", CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime date))
                return false;
            string time = text.Substring(9).TrimStart(' ', ':');
            if (time.Length == 0)
            {
                dt = date;
                return true;
            }
            // 2400 is the end of the day, the same instant as 0000 of the next one.
            if (time == "2400" || time == "24:00" || time == "24:00:00")
            {
                dt = date.AddDays(1);
                return true;
            }
            if (!DateTime.TryParseExact(time, _timeFormats, CultureInfo.InvariantCulture, DateTimeStyles.None, out DateTime tod))
                return false;
            dt = date + tod.TimeOfDay;
            return true;
        }

        public static void DateTimeToGarnemexDateTime(DateTime dt, out string date, out string time)
        {
            date = dt.ToString("ddMMMyyyy", CultureInfo.InvariantCulture).ToUpperInvariant();
            time = dt.ToString("HHmm", CultureInfo.InvariantCulture);
        }
    }
}
