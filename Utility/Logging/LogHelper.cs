using System.Collections.Concurrent;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;

namespace Utility.Logging;

/// <summary>
/// Hands out the named loggers of the library. The host sets <see cref="Factory"/>; until then the
/// loggers discard what they are given.
/// </summary>
public static class LogHelper
{
	private static readonly ConcurrentDictionary<string, byte> _loggedOnce = new();

	public static ILoggerFactory Factory { get; set; } = NullLoggerFactory.Instance;

	public static ILogger GetLogger(string name) => new FactoryLogger(name);

	/// <summary>
	/// Logs <paramref name="message"/> the first time it is seen, and drops every repeat.
	/// </summary>
	public static void LogOnce(this ILogger logger, LogLevel level, string message)
	{
		if (_loggedOnce.TryAdd(message, 0))
			logger.Log(level, message);
	}

	/// <summary>
	/// Looks the factory up on every call, so loggers held in static fields follow a factory set later.
	/// </summary>
	private sealed class FactoryLogger(string name) : ILogger
	{
		private ILogger Inner => Factory.CreateLogger(name);
		public IDisposable BeginScope<TState>(TState state) where TState : notnull => Inner.BeginScope(state);
		public bool IsEnabled(LogLevel logLevel) => Inner.IsEnabled(logLevel);
		public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
			=> Inner.Log(logLevel, eventId, state, exception, formatter);
	}
}
