using System.Text;
using Utility.Logging;

namespace Utility.Progress;

/// <summary>
/// An IProgressTarget that stores all messages into a <seealso cref="StringBuilder"/>.
/// </summary>
public class StringBuilderTarget : IProgressTarget
{
	public StringBuilder StringBuilder { get; }

	public StringBuilderTarget()
	{
		StringBuilder = new StringBuilder();
	}

	/// <summary>
	/// The supplied builder is shared, so text written here appears in the caller's instance.
	/// </summary>
	public StringBuilderTarget(StringBuilder sb)
	{
		StringBuilder = sb;
	}

	public void WriteMessage(ProgressReporter sender, Message message) => StringBuilder.AppendLine(message.EvaluatedMessage);

	/// <summary>
	/// Progress values are not recorded; only messages are appended.
	/// </summary>
	public void WriteProgress(ProgressReporter sender, int progress)
	{
		// NoOp
	}
}
