/*
 * Collects a process's standard output and error character by character. It keeps full copies and
 * splits each stream into lines, reporting each line as a message with a null sender.
 */
using System.Text;
using Utility.Logging;

namespace Utility.Progress;

public class ConsoleProgressParser
{
	public event MessageReportedEventHandler? MessageReported;
	public event ProgressReportedEventHandler? ProgressReported;

	public StringBuilder StandardOutText = new();
	public StringBuilder StandardErrorText = new();

	/// <summary>
	/// Separate partial-line buffers keep interleaved output and error characters from merging into
	/// one line.
	/// </summary>
	private StringBuilder _stdOutLine = new StringBuilder();
	private StringBuilder _stdErrLine = new StringBuilder();

	public virtual void ReportStdOut(char c)
	{
		StandardOutText.Append(c);
		ReportLineIfComplete(c, _stdOutLine);
	}

	public virtual void ReportStdErr(char c)
	{
		StandardErrorText.Append(c);
		ReportLineIfComplete(c, _stdErrLine);
	}

	private void ReportLineIfComplete(char c, StringBuilder sb)
	{
		// Either CR or LF ends a line, and empty lines are dropped, so a CRLF pair yields one
		// message, not two.
		if (c == '\r' || c == '\n')
		{
			string pem = sb.ToString();
			if (pem.Length > 0)
			{
				ReportMessage(pem);
			}
			sb.Clear();
		}
		else
		{
			sb.Append(c);
		}
	}

	private void ReportMessage(string msg)
	{
		MessageReported?.Invoke(null, new Message(msg));
	}

	/// <summary>
	/// Raised by parsers that read a percentage from the output, with a null sender like messages.
	/// </summary>
	protected void ReportProgress(int progress)
	{
		ProgressReported?.Invoke(null, progress);
	}

	/// <summary>
	/// Clears the text and partial lines but keeps event subscribers.
	/// </summary>
	public void Reset()
	{
		StandardOutText.Clear();
		StandardErrorText.Clear();
		_stdOutLine.Clear();
		_stdErrLine.Clear();
	}
}
