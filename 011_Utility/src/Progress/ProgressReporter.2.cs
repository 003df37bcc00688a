using Utility.Logging;

namespace Utility.Progress
{
	/// <summary>
	/// These delegates match the IProgressTarget method signatures, so targets can be wired
	/// straight to the events.
	/// </summary>
	public delegate void MessageReportedEventHandler(ProgressReporter sender, Message message);
	public delegate void ProgressReportedEventHandler(ProgressReporter sender, int prog);
}
