/*
 * Maps a validation error level to a logging message severity. Error and TypeError both map to
 * Error, and any level not listed throws NotImplementedException.
 */
using System;
using Utility.Logging;

namespace Utility.Validation;
public static class ValidationErrorLevelExtensions
{
	public static MessageSeverity AsSeverity(this ValidationErrorLevel level)
	{
		switch (level)
		{
			case ValidationErrorLevel.Success:
				return MessageSeverity.Information;
			case ValidationErrorLevel.Warn:
				return MessageSeverity.Warning;
			case ValidationErrorLevel.Error:
				return MessageSeverity.Error;
			case ValidationErrorLevel.TypeError:
				return MessageSeverity.Error;
			default:
				throw new NotImplementedException("We don't have a message severity for " + level.ToString());
		}
	}
}
