/*
 * Defines time units as fixed singletons on the shared unit base and adds date helpers: format
 * strings, Unix-time conversion, parsing of step strings such as "24 Hours", and chart date axes.
 * DateAxis divides the window by the wanted tick count and matches the piece to the nearest
 * PossibleTicks candidate through ClosestTick. It then snaps the start with NearestTarget and
 * Nearest, and steps forward with Add until it passes the end. TryMakeDateAxis turns its
 * exceptions into a false result.
 */
using System.Globalization;

namespace Utility.Units;

public class Time : BaseUnitType
{
    public const string DefaultDatetimeFormat = "yyyy-MM-dd HH:mm:ss";
    /// <summary>
    /// The file-system and S3 variants put hyphens in place of the time colons, and the S3 one also
    /// replaces the space; MMM gives abbreviated month names from the current culture.
    /// </summary>
    public const string DatetimeFormatSeconds_FileSystem = "yyyy-MMM-dd HH-mm-ss";
    public const string DatetimeFormatSeconds_S3 = "yyyy-MMM-dd-HH-mm-ss";
    public const string DatetimeFormatSeconds = "yyyy-MMM-dd HH:mm:ss";
    public const string DatetimeFormatMinutes = "yyyy-MMM-dd HH:mm";
    public const string DatetimeFormatHours = "yyyy-MMM-dd HH:mm";
    public const string DatetimeFormatDays = "yyyy-MMM-dd";
    public const string DatetimeFormatMonths = "yyyy-MMM";
    public const string DatetimeFormatYears = "yyyy-MMM";

    #region Static

    /// <summary>
    /// Built with Kind Unspecified, but DateTime subtraction ignores Kind, so ConvertToUnixTime
    /// treats it as midnight UTC.
    /// </summary>
    public static readonly DateTime UnixEpoch = new(1970, 1, 1);
    public static readonly Time Milliseconds = new("Millisecond", ["ms", "msec", "msecs", "millis", "milliseconds"], ms => ms / 1000.0, sec => sec * 1000.0);
    /// <summary>
    /// Seconds passes null for both lambdas, and the other units' lambdas scale to and from
    /// seconds, e.g. 2 minutes become 120.
    /// </summary>
    public static readonly Time Seconds = new("Second", ["s", "sec", "secs", "seconds"], null, null);
    public static readonly Time Minutes = new("Minute", ["m", "min", "mins", "minutes"], min => min * 60.0, sec => sec / 60.0);
    public static readonly Time Hours = new("Hour", ["hours", "hrs", "h"], hr => hr * 60.0 * 60.0, sec => sec / 3600.0);
    public static readonly Time Days = new("Day", ["days", "d"], day => day * 24.0 * 60.0 * 60.0, sec => sec / 86400.0);

    // preferred magnitudes
    static int[] BestSeconds = [1, 2, 5, 10, 15];
    static int[] BestMinutes = [1, 2, 5, 10, 15];
    static int[] BestHours = [1, 2, 3, 6, 12];
    static int[] BestDays = [1, 2, 5, 10];
    static int[] BestMonths = [1, 2, 3, 4, 6];
    static int[] BestYears = [1, 2, 5, 10, 25, 50, 100, 200, 500, 1000];

    public static string CurrentDateFormatted() => DateTime.Now.ToString(DefaultDatetimeFormat);
    public static string CurrentDateFormattedForFileSystem() => DateTime.Now.ToString(DatetimeFormatSeconds_FileSystem);
    public static string CurrentDateFilenameSafe() => DateTime.Now.ToString("yyyy-MM-dd HH_mm_ss");
    #endregion

    #region Instance methods and fields

    private Time(string name, string[] variations, Func<double, double>? convertToBase, Func<double, double>? convertFromBase)
        : base(name, variations, convertToBase, convertFromBase)
    { }

    public double ConvertTo(Time t, double value)
    {
        return BaseConvertTo(t, value);
    }

    public static List<Time> GetAvailableTypes()
    {
        return AvailableTypes.OfType<Time>().ToList();
    }

    public static List<string> GetAvailableTypeNames()
    {
        return AvailableTypes.OfType<Time>().Select(t => t.Name).ToList();
    }

    public long Ticks => TicksPerUnitTime(this);

    /// <summary>
    /// Only Seconds, Minutes, Hours and Days map to TimeSpan tick constants; Milliseconds or any
    /// other unit throws NotImplementedException, and FromTimespan follows the same rule.
    /// </summary>
    public static long TicksPerUnitTime(Time time)
    {
        if (time == Seconds) return TimeSpan.TicksPerSecond;
        if (time == Minutes) return TimeSpan.TicksPerMinute;
        if (time == Hours) return TimeSpan.TicksPerHour;
        if (time == Days) return TimeSpan.TicksPerDay;
        throw new NotImplementedException();
    }

    public double FromTimespan(TimeSpan ts)
    {
        return FromTimespan(this, ts);
    }

    public static double FromTimespan(Time time, TimeSpan ts)
    {
        if (time == Seconds) return ts.TotalSeconds;
        if (time == Minutes) return ts.TotalMinutes;
        if (time == Hours) return ts.TotalHours;
        if (time == Days) return ts.TotalDays;
        throw new NotImplementedException();
    }

    /// <summary>
    /// Converts through Days, e.g. 36 Hours becomes 1.5 days and then a 36-hour TimeSpan;
    /// TimeSpan.FromDays throws for NaN or for values outside TimeSpan's range.
    /// </summary>
    public TimeSpan ToTimespan(double value)
    {
        return TimeSpan.FromDays(ConvertTo(Days, value));
    }

    public static Time? TryParse(string timeUnit)
    {
        return BaseParse<Time>(timeUnit);
    }

    /// <summary>
    /// Accepts a number and a unit name, with or without a space between them; every failure leaves
    /// ts at default and returns false, and the number is read with the current culture.
    /// </summary>
    public static bool TryParseTimestep(string? timestep, out TimeSpan ts)
    {
        if (string.IsNullOrEmpty(timestep))
        {
            ts = default;
            return false;
        }

        double value;
        string unit;
        if (timestep.Contains(' '))
        {
            // "24 Hours"
            var parts = timestep.Split(' ', StringSplitOptions.RemoveEmptyEntries);
            // RemoveEmptyEntries lets repeated spaces through, but anything other than exactly a
            // number and a unit, such as "2 h x", fails.
            if (parts.Length != 2)
            {
                ts = default;
                return false;
            }

            if (!double.TryParse(parts[0], out value))
            {
                ts = default;
                return false;
            }

            unit = parts[1];
        }
        else
        {
            // "24Hours"
            var unitStart = -1;
            // The unit begins at the first letter, so "1.5h" splits into 1.5 and "h", while "1e3s"
            // splits at the e.
            for (var i = 0; i < timestep.Length; i++)
            {
                if (char.IsLetter(timestep[i]))
                {
                    unitStart = i;
                    break;
                }
            }

            // No letter at all, as in "24", means no unit; a string that starts with a letter
            // leaves an empty number, which also fails.
            if (unitStart == -1)
            {
                ts = default;
                return false;
            }

            if (!double.TryParse(timestep.AsSpan(0, unitStart), out value))
            {
                ts = default;
                return false;
            }

            unit = timestep.AsSpan(unitStart).ToString();
        }

        var timeUnit = TryParse(unit);
        if (timeUnit == null)
        {
            ts = default;
            return false;
        }

        // ToTimespan can throw for out-of-range values, so a huge number ends in an exception
        // rather than false.
        ts = timeUnit.ToTimespan(value);
        return true;
    }

    /// <summary>
    /// Local and Unspecified inputs are shifted to UTC first; the cast truncates toward zero and
    /// drops fractional seconds.
    /// </summary>
    public static long ConvertToUnixTime(DateTime dt)
        => (long)(dt.ToUniversalTime() - UnixEpoch).TotalSeconds;

    /// <summary>
    /// FromUnixTimeSeconds throws outside DateTimeOffset's range; the result is in the machine's
    /// local zone.
    /// </summary>
    public static DateTime ConvertToLocalTime(long unixTime)
        => DateTimeOffset.FromUnixTimeSeconds(unixTime).LocalDateTime;

    /// <summary>
    /// Returns one entry per input in the same order; null or non-matching strings, read exactly
    /// against DefaultDatetimeFormat, become DateTime.MinValue.
    /// </summary>
    public static DateTime[] TryParseFormattedDateTimes(IList<string> timeStrings)
    {
        var result = new DateTime[timeStrings.Count];
        for (var i = 0; i < timeStrings.Count; i++)
        {
            string? timestr = timeStrings[i];
            if (DateTime.TryParseExact(timestr, DefaultDatetimeFormat, null, DateTimeStyles.None, out var dt))
            {
                result[i] = dt;
            }
            else
            {
                result[i] = DateTime.MinValue;
            }
        }

        return result;
    }

    #endregion

    #region Date Axis

    private enum DateAxisInterval
    {
        Seconds,
        Minutes,
        Hours,
        Days,
        Months,
        Years
    }

    /// <summary>
    /// Picks the option whose quotient value/option lies closest to targetTickCount and keeps the
    /// earlier option on ties: value 60 and target 5 over [1,2,5,10,15] give 60, 30, 12, 6, 4, at
    /// distances 55, 25, 7, 1, 1, so 10 wins.
    /// </summary>
    private static int TargetReasonable(float value, int targetTickCount, int[] options)
    {
        var bestIndex = 0;
        var bestDelta = value / options[0];
        for (var i = 1; i < options.Length; i++)
        {
            var delta = value / options[i];
            if (Math.Abs(delta - targetTickCount) < Math.Abs(bestDelta - targetTickCount))
            {
                bestIndex = i;
                bestDelta = delta;
            }
        }

        return options[bestIndex];
    }

    /// <summary>
    /// Candidates run in ascending size from 1 second to 1000 years; a month counts as 30 days and
    /// a year as 365, so these spans are approximate, while the stepping itself goes through Add in
    /// calendar units.
    /// </summary>
    private static List<Tuple<int, DateAxisInterval, TimeSpan>> PossibleTicks()
    {
        var result = new List<Tuple<int, DateAxisInterval, TimeSpan>>();

        for (var i = 0; i < BestSeconds.Length; i++)
        {
            var s = BestSeconds[i];
            result.Add(new(s, DateAxisInterval.Seconds, TimeSpan.FromSeconds(s)));
        }

        for (var i = 0; i < BestMinutes.Length; i++)
        {
            var m = BestMinutes[i];
            result.Add(new(m, DateAxisInterval.Minutes, TimeSpan.FromMinutes(m)));
        }

        for (var i = 0; i < BestHours.Length; i++)
        {
            var h = BestHours[i];
            result.Add(new(h, DateAxisInterval.Hours, TimeSpan.FromHours(h)));
        }

        for (var i = 0; i < BestDays.Length; i++)
        {
            var d = BestDays[i];
            result.Add(new(d, DateAxisInterval.Days, TimeSpan.FromDays(d)));
        }

        for (var i = 0; i < BestMonths.Length; i++)
        {
            var d = BestMonths[i];
            result.Add(new(d, DateAxisInterval.Months, TimeSpan.FromDays(d * 30)));
        }

        for (var i = 0; i < BestYears.Length; i++)
        {
            var d = BestYears[i];
            result.Add(new(d, DateAxisInterval.Years, TimeSpan.FromDays(d * 365)));
        }

        return result;
    }

    /// <summary>
    /// Moves dt by value whole units; a negative value moves it backward, which NearestTarget uses
    /// to step back one interval.
    /// </summary>
    private static DateTime Add(DateTime dt, int value, DateAxisInterval interval)
    {
        if (interval == DateAxisInterval.Seconds)
        {
            return dt.AddSeconds(value);
        }

        if (interval == DateAxisInterval.Minutes)
        {
            return dt.AddMinutes(value);
        }

        if (interval == DateAxisInterval.Hours)
        {
            return dt.AddHours(value);
        }

        if (interval == DateAxisInterval.Days)
        {
            return dt.AddDays(value);
        }

        if (interval == DateAxisInterval.Months)
        {
            // Floor division lets negative offsets borrow years: November plus 3 gives m2 13, one
            // year up and February; March minus 5 gives m2 -3, one year down and October.
            var m = dt.Month - 1; // zero-based
            var m2 = m + value;
            var m2Dif = (int)Math.Floor(m2 / 12.0);
            var m2Mod = m2 - m2Dif * 12;
            m2Mod++; // make it one-based again

            // The day is carried over, so a day the target month lacks, such as the 31st moved
            // into April, makes the DateTime constructor throw; milliseconds and Kind are not
            // kept.
            return new DateTime(dt.Year + m2Dif, m2Mod, dt.Day, dt.Hour, dt.Minute, dt.Second);
        }

        if (interval == DateAxisInterval.Years)
        {
            return new DateTime(dt.Year + value, dt.Month, dt.Day, dt.Hour, dt.Minute, dt.Second);
        }

        return dt;
    }

    /// <summary>
    /// Rounds only the field of the chosen unit to the nearest multiple of value, with halves going
    /// up, and moves dt by the difference, so lower fields stay as they are and rounding up can
    /// roll into the next larger unit.
    /// </summary>
    private static DateTime Nearest(DateTime dt, int value, DateAxisInterval interval)
    {
        int RoundUp(int amt, int mod)
        {
            return ((amt / mod) + 1) * (mod);
        }

        int RoundDown(int amt, int mod)
        {
            return (amt / mod) * (mod);
        }

        // Example: 37 seconds with value 15 leaves remainder 7, below 7.5, so it rounds down to
        // 30; 58 leaves 13 and rounds up to 60, so AddSeconds(2) lands in the next minute.
        int Round(int amt, int modBase)
        {
            var sucks = amt % modBase;
            if (sucks == 0)
            {
                return amt;
            }

            if (sucks >= modBase / 2.0f)
            {
                return RoundUp(amt, modBase);
            }
            else
            {
                return RoundDown(amt, modBase);
            }
        }

        if (interval == DateAxisInterval.Seconds)
        {
            var s = dt.Second;
            var rs = Round(s, value);
            var dif = rs - s;

            return dt.AddSeconds(dif);
        }

        if (interval == DateAxisInterval.Minutes)
        {
            var s = dt.Minute;
            var rs = Round(s, value);
            var dif = rs - s;

            return dt.AddMinutes(dif);
        }

        if (interval == DateAxisInterval.Hours)
        {
            var s = dt.Hour;
            var rs = Round(s, value);
            var dif = rs - s;

            return dt.AddHours(dif);
        }

        // Multiples are counted from 0 although days start at 1: with value 5, day 4 rounds to 5,
        // and day 2 rounds to 0, which AddDays turns into the last day of the previous month.
        if (interval == DateAxisInterval.Days)
        {
            var s = dt.Day;
            var rs = Round(s, value);
            var dif = rs - s;

            return dt.AddDays(dif);
        }

        // The month is rounded, moved one further and returned as the first of that month at
        // midnight, wrapping past 12: November with value 2 rounds to 12, becomes 13 and gives 1
        // January of the next year.
        if (interval == DateAxisInterval.Months)
        {
            var s = dt.Month;
            var rs = Round(s, value);

            rs = rs + 1;
            if (rs > 12)
            {
                return new DateTime(dt.Year + 1, rs - 12, 1);
            }
            else
            {
                return new DateTime(dt.Year, rs, 1);
            }
        }

        // Years snap to 1 January of the rounded year, e.g. year 123 with value 5 becomes year
        // 125.
        if (interval == DateAxisInterval.Years)
        {
            var s = dt.Year;
            var rs = Round(s, value);
            return new DateTime(rs, 1, 1);
        }

        return dt;
    }

    /// <summary>
    /// Puts the snapped time on the requested side of dt: with findSmaller it steps back one
    /// interval if rounding went past dt, otherwise forward if rounding fell short; a result equal
    /// to dt is kept.
    /// </summary>
    private static DateTime NearestTarget(DateTime dt, int value, DateAxisInterval interval, bool findSmaller)
    {
        var nearest = Nearest(dt, value, interval);
        if (findSmaller)
        {
            if (nearest > dt)
            {
                return Add(nearest, -value, interval);
            }
        }
        else
        {
            if (nearest < dt)
            {
                return Add(nearest, value, interval);
            }
        }

        return nearest;
    }

    /// <summary>
    /// Keeps the candidate closest to ts in hours, the earliest on ties; the list is never empty,
    /// so bestTick is always set. A 4-hour piece picks 3 hours (1 off) over 6 hours (2 off).
    /// </summary>
    private static void ClosestTick(TimeSpan ts, out DateAxisInterval interval, out int value, out TimeSpan approxTS)
    {
        var ticks = PossibleTicks();

        var bestTicks = double.MaxValue;
        Tuple<int, DateAxisInterval, TimeSpan>? bestTick = null;

        foreach (var tick in ticks)
        {
            var dif = Math.Abs(tick.Item3.TotalHours - ts.TotalHours);
            if (dif < bestTicks)
            {
                bestTick = tick;
                bestTicks = dif;
            }
        }

        interval = bestTick!.Item2;
        value = bestTick!.Item1;
        approxTS = bestTick!.Item3;
    }

    /// <summary>
    /// Example: 24 hours from midnight with 5 wanted ticks gives 4.8-hour pieces, matched to 6
    /// hours, and 1.2-hour minor pieces matched to 1 hour. Major ticks fall at 0, 6, 12, 18 and 24
    /// hours, since a tick equal to endTime is kept, plus 30 hours when spanWindow is set.
    /// </summary>
    public static void DateAxis(DateTime startTime, DateTime endTime, int desiredMajorTicks, bool spanWindow, out DateTime[] majorTicks, out DateTime[] minorTicks, out string[] majorTickLabels)
    {
        // Only the order of the bounds is checked; a desiredMajorTicks of zero makes the piece
        // size infinite, and TimeSpan.FromHours then throws.
        if (endTime <= startTime)
        {
            throw new Exception("endTime must be greater than startTime");
        }

        var minorTickCount = 5;

        // get window
        var tsWindow = endTime - startTime;

        // divide window into pieces
        var pieceSize = TimeSpan.FromHours(tsWindow.TotalHours / desiredMajorTicks);

        // find closest max that is unit
        ClosestTick(pieceSize, out var majorTickInterval, out var majorTickIntervalCount, out var majorTickSize);

        // define minor ticks
        var miniPieceSize = TimeSpan.FromHours(majorTickSize.TotalHours / minorTickCount);
        // Minor steps aim at a fifth of the approximate major span and are matched on their own,
        // so they need not divide a major step evenly (15 minutes gives 2-minute minor steps).
        ClosestTick(miniPieceSize, out var minorTickInterval, out var minorTickIntervalCount, out _);

        // round data window
        var startAxisMajor = NearestTarget(startTime, majorTickIntervalCount, majorTickInterval, spanWindow);

        // spanWindow, passed as findSmaller above, puts the first major tick at or before
        // startTime, and without it at or after; minor ticks start at or after that first major
        // tick.
        var startAxisMinor = NearestTarget(startAxisMajor, minorTickIntervalCount, minorTickInterval, false);

        var majorTickMarks = new List<DateTime>();
        var minorTickMarks = new List<DateTime>();

        var majorTickLabelStrings = new List<string>();

        var majorFormat = DTFormat(majorTickInterval);

        // start at startAxis and work forward adding ones in the window
        majorTickMarks.Add(startAxisMajor);
        majorTickLabelStrings.Add(startAxisMajor.ToString(majorFormat));

        // Steps are positive counts from the Best arrays, so ticks strictly increase and the loop
        // ends once one passes endTime.
        while (true)
        {
            startAxisMajor = Add(startAxisMajor, majorTickIntervalCount, majorTickInterval);
            if (startAxisMajor > endTime)
            {
                if (spanWindow)
                {
                    majorTickMarks.Add(startAxisMajor);
                    majorTickLabelStrings.Add(startAxisMajor.ToString(majorFormat));
                }

                break;
            }

            majorTickMarks.Add(startAxisMajor);
            majorTickLabelStrings.Add(startAxisMajor.ToString(majorFormat));
        }

        minorTickMarks.Add(startAxisMinor);
        while (true)
        {
            startAxisMinor = Add(startAxisMinor, minorTickIntervalCount, minorTickInterval);
            if (startAxisMinor > endTime)
            {
                if (spanWindow)
                {
                    minorTickMarks.Add(startAxisMinor);
                }

                break;
            }

            minorTickMarks.Add(startAxisMinor);
        }

        majorTicks = majorTickMarks.ToArray();

        majorTickLabels = majorTickLabelStrings.ToArray();

        minorTicks = minorTickMarks.ToArray();
    }

    /// <summary>
    /// Any exception from DateAxis, such as endTime not after startTime, yields false with all
    /// three outputs set to null.
    /// </summary>
    public static bool TryMakeDateAxis(DateTime startTime, DateTime endTime, int desiredMajorTicks, bool spanWindow, out DateTime[] majorTicks, out DateTime[] minorTicks, out string[] majorTickLabels)
    {
        try
        {
            DateAxis(startTime, endTime, desiredMajorTicks, spanWindow, out majorTicks, out minorTicks, out majorTickLabels);
            return true;
        }
        catch
        {
            majorTicks = null!;
            minorTicks = null!;
            majorTickLabels = null!;
            return false;
        }
    }

    /// <summary>
    /// The label format follows the major step's unit; an unlisted value gives an empty string.
    /// </summary>
    static string DTFormat(DateAxisInterval interval)
    {
        if (interval == DateAxisInterval.Seconds)
        {
            return DatetimeFormatSeconds;
        }

        if (interval == DateAxisInterval.Minutes)
        {
            return DatetimeFormatMinutes;
        }

        if (interval == DateAxisInterval.Hours)
        {
            return DatetimeFormatHours;
        }

        if (interval == DateAxisInterval.Days)
        {
            return DatetimeFormatDays;
        }

        if (interval == DateAxisInterval.Months)
        {
            return DatetimeFormatMonths;
        }

        if (interval == DateAxisInterval.Years)
        {
            return DatetimeFormatYears;
        }

        return "";
    }

    #endregion

}
