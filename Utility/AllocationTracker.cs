using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Utility;

/// <summary>
/// Counts allocations of one kind of object and logs the count at each power of two.
/// </summary>
public class AllocationTracker(string name = "Allocations")
{
	private static readonly ILogger _logger = LogHelper.GetLogger(nameof(AllocationTracker));
	private long _count;

	public long Count => Interlocked.Read(ref _count);

	public void LogAllocation()
	{
		long n = Interlocked.Increment(ref _count);
		if ((n & (n - 1)) == 0)
			_logger.LogDebug("{Name}: {Count} allocated", name, n);
	}
}
