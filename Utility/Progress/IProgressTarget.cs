using Utility.Logging;

namespace Utility.Progress;
/// <summary>
/// Represents a class that can receive progress information from
/// <see cref="ProgressReporter"/>s in response to the <see cref="ProgressReporter.ProgressReportTriggered"/> event.
/// </summary>
public interface IProgressTarget
{
	public void WriteMessage(ProgressReporter sender, Message message);
	/// <summary>
	/// Progress is a plain int with no range fixed here.
	/// </summary>
	public void WriteProgress(ProgressReporter sender, int progress);
}
