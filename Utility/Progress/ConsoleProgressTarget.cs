/*
 * Writes reporter messages and progress to the console, indented by task depth. It can rewrite the
 * last progress line in place instead of adding a new one.
 */
using System.Text;
using Utility.Logging;

namespace Utility.Progress;

public class ConsoleProgressTarget : IProgressTarget
{
	/// <summary>
	/// Set by each progress write and cleared by each message; it decides whether the previous line
	/// is a progress line that may be replaced.
	/// </summary>
	private bool _lastMsgWasProgress;

	private readonly bool _progOverwritesLine;

	private const string TaskPrefix = "    ";

	public ConsoleProgressTarget(bool progressOverwritesLine, bool tabbedTasks)
	{
		_progOverwritesLine = progressOverwritesLine;
	}

	private static string Prefix(int taskLvl)
	{
		if (taskLvl == 0)
		{
			return "";
		}

		// Four spaces per level, e.g. task level 2 gives eight spaces.
		return new StringBuilder(taskLvl * TaskPrefix.Length).Insert(0, TaskPrefix, taskLvl).ToString();
	}

	public void WriteMessage(ProgressReporter sender, Utility.Logging.Message message)
	{
		try
		{
			string displayedMsg = message.EvaluatedMessage;
			// Errors go to standard error; warnings get a WARNING: label on standard output.
			if (message.MessageType.DefaultSeverity == MessageSeverity.Error)
			{
				Console.Error.WriteLine(Prefix(sender.TaskLevel) + displayedMsg);
			}
			else if (message.MessageType.DefaultSeverity == MessageSeverity.Warning)
			{
				Console.WriteLine(Prefix(sender.TaskLevel) + "WARNING: " + displayedMsg);
			}
			else
			{
				Console.WriteLine(Prefix(sender.TaskLevel) + displayedMsg);
			}
			_lastMsgWasProgress = false;
		}
		catch
		{
			// Might fail because the host has no console :(
		}
	}

	public void WriteProgress(ProgressReporter sender, int progress)
	{
		try
		{
			string displayedMsg = "Progress: " + progress + "%";
			if (_progOverwritesLine)
			{
				// Moves up onto the previous progress line and blanks it, so consecutive updates
				// share one line.
				if (_lastMsgWasProgress)
				{
					ConsoleHelpers.JumpUpOneLine();
					ConsoleHelpers.ClearCurrentConsoleLine();
					Console.WriteLine(Prefix(sender.TaskLevel) + displayedMsg);
				}
				else
				{
					Console.WriteLine(Prefix(sender.TaskLevel) + displayedMsg);
				}
			}
			else
			{
				Console.WriteLine(Prefix(sender.TaskLevel) + displayedMsg);
			}

			_lastMsgWasProgress = true;
		}
		catch
		{
			// Might fail because the host has no console :(
		}
	}
}
