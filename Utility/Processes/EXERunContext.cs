/*
 * Bundles a stream reader and its per-character callback with an event that MarkCompleted sets, so
 * a waiter can block until done.
 */
using System.Threading;

namespace Utility.Processes;

public class EXERunContext
{
	public ManualResetEventSlim ProcessCompletedEvent;
	public StreamReader Stream;
	public Action<char> ReportCharacter;

	public EXERunContext(StreamReader sr, Action<char> reportCharacter)
	{
		Stream = sr;
		ReportCharacter = reportCharacter;
		ProcessCompletedEvent = new();
	}

	public void MarkCompleted()
	{
		ProcessCompletedEvent.Set();
	}
}
