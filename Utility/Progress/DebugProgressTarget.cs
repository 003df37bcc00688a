/*
 * Progress target that discards every message and progress value it receives.
 */
using Utility.Logging;

namespace Utility.Progress;

public class DebugProgressTarget : IProgressTarget
{
	public void WriteMessage(ProgressReporter sender, Message message)
	{
	}

	public void WriteProgress(ProgressReporter sender, int progress)
	{
	}
}
