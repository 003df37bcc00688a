/*
 * Forwards reporter output to an ILogger: errors as errors, warnings as warnings, and everything
 * else, including all progress values, at trace level.
 */
using Microsoft.Extensions.Logging;
using Utility.Logging;

namespace Utility.Progress;

public class LoggerProgressTarget : IProgressTarget
{
	private readonly ILogger _target;

	public LoggerProgressTarget(ILogger target)
	{
		_target = target;
	}

	public void WriteMessage(ProgressReporter sender, Logging.Message message)
	{
		if (message.MessageType.DefaultSeverity == MessageSeverity.Error)
		{
			_target.LogError(message.EvaluatedMessage);
		}
		else if (message.MessageType.DefaultSeverity == MessageSeverity.Warning)
		{
			// Unlike the other branches, this passes the message object as a structured argument
			// rather than its evaluated text.
			_target.LogWarning("WARNING: {msg}", message);
		}
		else
		{
			_target.LogTrace(message.EvaluatedMessage);
		}
	}

	public void WriteProgress(ProgressReporter sender, int progress)
	{
		_target.LogTrace("PROGRESS={prog}%", progress);
	}
}
