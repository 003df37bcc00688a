/*
 * Checks progress reporting. Sub-tasks map their progress into a slice of the parent's range and
 * pass messages up with modifiers applied. Targets route messages by severity to a logger or the
 * console, operation results carry coded messages, and deep inspection reports the members of an
 * object graph.
 */
using System.Text;
using Microsoft.Extensions.Logging;
using Utility.Logging;
using Utility.Progress;
using Utility.Systems;

namespace CSharpTests.Utility;

public class ProgressTests
{
	[Fact]
	public void SubTasksScaleProgressAndBubbleMessagesToTheirParents()
	{
		var progress = new List<int>();
		var messages = new List<string>();
		var root = new ActionProgressReporter(p => progress.Add(p), m => messages.Add(m.EvaluatedMessage));
		var sb = new StringBuilder();
		// The sub-task covers the half of the range that starts at 0.5, so its 50 arrives at the
		// root as 0.5·100 + 0.5·50 = 75.
		var sub = root.SubTask("second half", 0.5f, 0.5f);

		sub.ReportProgress(50);
		sub.WithMessageModifier("[sub]", "").ReportMessage("done");
		// A sub-task of the modified reporter keeps the prefix, so its message arrives as "[sub]
		// step done".
		sub.WithMessageModifier("[sub]", "").SubTask("step", 0, 1).ReportMessage("step done");
		// The {Index} placeholder is filled from the argument 7, and the builder gets a trailing
		// newline.
		ProgressReporter.BuildString(sb).ReportMessage("Cell {Index} is dry", 7);

		Assert.Equal([75], progress);
		Assert.Equal(["[sub] done", "[sub] step done"], messages);
		Assert.Equal("Cell 7 is dry" + Environment.NewLine, sb.ToString());
		ProgressReporter.None().ReportProgress(10);
		// The empty reporter keeps int.MinValue as its latest progress, even after a report of 10.
		Assert.Equal(-2147483648, ProgressReporter.None().MostRecentProgress);
	}

	[Fact]
	public void TargetsRouteMessagesBySeverity()
	{
		var logger = new ListLogger();
		var pr = new ProgressReporter(new LoggerProgressTarget(logger));
		pr.ReportError("bad");
		pr.ReportMessage("odd", MessageType.Warning);
		pr.ReportMessage("fine");
		// Warnings gain a "WARNING: " prefix, and plain messages are logged at Trace level.
		Assert.Equal([(LogLevel.Error, "bad"), (LogLevel.Warning, "WARNING: odd"), (LogLevel.Trace, "fine")], logger.Entries);

		var err = new StringWriter();
		var stderr = Console.Error;
		Console.SetError(err);
		try { ProgressReporter.ConsoleWrite().SubTask("t", 0, 1).ReportError("broken"); }
		finally { Console.SetError(stderr); }
		// Errors go to stderr, and the expected text shows the sub-task's message indented by four
		// spaces.
		Assert.Equal("    broken" + Environment.NewLine, err.ToString());

		var result = OperationResult.Fail(FileMessageCodes.GetFileNotFound("a.shp"));
		Assert.False(result.Result);
		// The file name given to the message code comes back as the first log datum, and the
		// code's default severity is Error.
		Assert.Equal("a.shp", result.Messages[0].LogData[0].Value);
		Assert.Equal(MessageSeverity.Error, result.Messages[0].MessageType.DefaultSeverity);
	}

	[Fact]
	public void DeepInspectionPrintsAnObjectHoldingAListOfStrings()
	{
		var messages = new List<string>();
		var pr = new ActionProgressReporter(p => { }, m => messages.Add(m.EvaluatedMessage));
		DeepObjectInspection.Print(new Layer(), "layer", pr);
		// Names is a List<string> holding "Depth". The expected line shows that inspection
		// descends into the string and reports its Length of 5.
		Assert.Contains(messages, m => m.Trim() == "Length (Int32): 5");
	}

	private sealed class Layer
	{
		public List<string> Names { get; } = ["Depth"];
	}

	private sealed class ListLogger : ILogger
	{
		public List<(LogLevel, string)> Entries { get; } = [];
		/// <summary>
		/// No scope is needed here, so null is returned.
		/// </summary>
		public IDisposable BeginScope<TState>(TState state) where TState : notnull => null;
		public bool IsEnabled(LogLevel logLevel) => true;
		public void Log<TState>(LogLevel logLevel, EventId eventId, TState state, Exception exception, Func<TState, Exception, string> formatter)
			=> Entries.Add((logLevel, formatter(state, exception)));
	}
}
