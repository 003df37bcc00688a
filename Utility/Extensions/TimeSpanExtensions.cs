/*
 * Formats a TimeSpan as short unit-tagged parts and adds a quantity in a chosen Time unit to a
 * DateTime.
 */
using System.Diagnostics.CodeAnalysis;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Units;

namespace Utility.Extensions;

public static class TimeSpanExtensions {
    public static string ToPrettyString(this TimeSpan ts) {
        // Only an exact zero gives "No Time"; a non-zero span below one millisecond passes and,
        // having no non-zero part, returns an empty string.
        if (ts.TotalMilliseconds == 0) {
            return "No Time";
        }
        // Zero parts are skipped and each part keeps its own sign: 1 day 5 minutes 3 ms gives "1d
        // 5m 3ms", and -90 seconds gives "-1m -30s".
        List<string> items = [];
        if (Math.Abs(ts.Days) > 0) {
            items.Add($"{ts.Days}d");
        }

        if (Math.Abs(ts.Hours) > 0) {
            items.Add($"{ts.Hours}h");
        }

        if (Math.Abs(ts.Minutes) > 0) {
            items.Add($"{ts.Minutes}m");
        }

        if (Math.Abs(ts.Seconds) > 0) {
            items.Add($"{ts.Seconds}s");
        }

        if (Math.Abs(ts.Milliseconds) > 0) {
            items.Add($"{ts.Milliseconds}ms");
        }

        return String.Join(" ", items);
    }

    public static DateTime AddUnits(this DateTime input, Time timeUnits, double timeValue) {
        if (timeUnits == Time.Seconds) {
            return input.AddSeconds(timeValue);
        }

        if (timeUnits == Time.Minutes) {
            return input.AddMinutes(timeValue);
        }

        if (timeUnits == Time.Hours) {
            return input.AddHours(timeValue);
        }

        if (timeUnits == Time.Days) {
            return input.AddDays(timeValue);
        }

        // Units other than seconds, minutes, hours and days are rejected.
        throw new ArgumentOutOfRangeException(nameof(timeUnits));
    }
}
