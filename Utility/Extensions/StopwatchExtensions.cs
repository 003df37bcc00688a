using System.Diagnostics;

namespace Utility.Extensions;

public static class StopwatchExtensions
{
	/// <summary>
	/// Elapsed time as hours:minutes:seconds, e.g. "1:02:03".
	/// </summary>
	public static string PrintPrettyTimeHMS(this Stopwatch sw)
	{
		var ts = sw.Elapsed;
		return $"{(int)ts.TotalHours}:{ts.Minutes:00}:{ts.Seconds:00}";
	}
}
