using Microsoft.Extensions.Logging;
using System.Text;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Logging;

namespace Utility.Progress;

/// <summary>
/// These delegates match the IProgressTarget method signatures, so targets can be wired
/// straight to the events.
/// </summary>
public delegate void MessageReportedEventHandler(ProgressReporter sender, Message message);
public delegate void ProgressReportedEventHandler(ProgressReporter sender, int prog);

/// <summary>
/// Progress reporter which can consume either a <seealso cref="ILogger"/> or a local stream or both.
/// </summary>
public class ProgressReporter : IProgress<int>
{
	/// <summary>
	/// The default log level used when no preference is specified.
	/// </summary>
	public const LogLevel DefaultLogLevel = LogLevel.Information;

	/// <summary>
	/// The task name that will be logged when no task name is specified
	/// </summary>
	public const string DefaultTaskName = "Task";

	private bool _allowMutation = true;

	// I don't like mutable structures, but I really don't want to pass a ref throughout the library
	public float ProgressScale { get; init; } = 1.0f;

	public int ProgressOffset { get; init; } = 0;


	// Explicit name against double counting
	private int _prevProg = -2147483648;
	public int MostRecentProgress { get { return _prevProg; } }

	/// <summary>
	/// Calculates the progress as if it were executing from the top-level task, incoroporating all the parents progresses as well.
	/// </summary>
	/// <param name="baseProgress"></param>
	/// <returns></returns>
	public int GetFullScaledProgress(int baseProgress)
	{
		int scaledProg = GetLocalScaledProgress(baseProgress);
		if (Parent == null)
		{
			return scaledProg;
		}

		return Parent.GetFullScaledProgress(scaledProg);
	}

	public int GetLocalScaledProgress(int baseProgress)
	{
		// Truncation happens at each level, so deeply nested reporters can lose up to one percent
		// per level.
		return (int)(ProgressOffset + (baseProgress * ProgressScale));
	}

#region Data
	public event ProgressReportedEventHandler? ProgressReported;
	public event MessageReportedEventHandler? MessageReported;

	public ProgressReporter? Parent { get; }

	/// <summary>
	/// The target where this object logs to
	/// </summary>
	public IProgressTarget? Target
	{
		// A reporter without its own target writes through the nearest ancestor that has one.
		get => _target ?? Parent?.Target;
	}

	public int TaskLevel
	{
		get
		{
			if (Parent != null)
				return Parent.TaskLevel + 1;
			return 0;
		}
	}

	public string TaskName { get; }

	public LogLevel MinLogLevel { get; set; }

	/// <summary>
	/// Report Progress in complete gross percent.
	/// </summary>
	/// <param name="value"></param>
	void IProgress<int>.Report(int value) => ReportProgress(value);

	#endregion


	#region IMesageModifiable
	/// <summary>
	/// Allows users to do arbitrary operations on messages like prepending times.
	/// </summary>
	public Func<string, string>? MessageModifier { get; set; }


	public string ModifyMessage(string baseMessage)
	{
		// A reporter with no modifier passes the message on to its parents' modifiers unchanged.
		if (MessageModifier == null)
		{
			return Parent?.ModifyMessage(baseMessage) ?? baseMessage;
		}

		string ret = MessageModifier(baseMessage);
		if (Parent != null)
		{
			ret = Parent.ModifyMessage(ret);
		}

		return ret;
	}
	#endregion

	#region Construction 
	/// <summary>
	/// Use static initializers
	/// </summary>
	/// <param name="parent"></param>
	/// <param name="target"></param>
	/// <param name="taskName"></param>
	/// <param name="logLevel"></param>
	private ProgressReporter(ProgressReporter? parent, IProgressTarget? target, string taskName, LogLevel logLevel = LogLevel.Information)
	{
		Parent = parent;
		_target = target;
		TaskName = taskName;
		MinLogLevel = logLevel;
	}

	public ProgressReporter() : this(null, null, DefaultTaskName, LogLevel.Information)
	{ }
	public ProgressReporter(IProgressTarget target) : this(null, target, DefaultTaskName, LogLevel.Information)
	{ }
	public ProgressReporter(ProgressReporter parent) : this(parent, null, DefaultTaskName, LogLevel.Information)
	{ }
	#endregion

	#region Reporting Functionality
	/// <summary>
	/// Report <paramref name="prog"/> to any valid listeners
	/// </summary>
	/// <param name="prog"></param>
	public void ReportProgress(int prog)
	{
		if (!_allowMutation)
			return;
		// Repeated values are dropped by comparing raw, unscaled progress.
		if (_prevProg == prog)
			return;
		_prevProg = prog;
		int progForOutput = GetFullScaledProgress(prog);
		// Only report progress to the target for this ProgressReport object.  Parents will render their progress themselves.
		Target?.WriteProgress(this, progForOutput);
		RaiseProg(progForOutput);
	}

	private void RaiseProg(int scaledProg)
	{
		OnProgressReported(scaledProg);
		ProgressReported?.Invoke(this, scaledProg);
		// Events bubble to every ancestor with the already fully scaled value, while the target
		// only receives it once.
		Parent?.RaiseProg(scaledProg);
	}

	/// <summary>
	/// Called with every progress value this reporter or one of its sub-tasks reports, fully
	/// scaled, before the event is raised.
	/// </summary>
	protected virtual void OnProgressReported(int prog) { }

	/// <summary>
	/// Called with every message this reporter or one of its sub-tasks reports, before the event is
	/// raised.
	/// </summary>
	protected virtual void OnMessageReported(Message msg) { }

	public void ReportProgressFraction(float prog)
	{
		ReportProgress((int)(100.0f * prog));
	}
	public void ReportProgressFraction(int numerator, int denominator)
	{
		// A zero denominator gives infinity or NaN before the int cast, so the reported value is
		// undefined.
		ReportProgress((int)(100.0f * ((float)numerator / (float)denominator)));
	}

	public void ReportMessage(string msg, params object[] data)
	{
		ReportMessage(msg, LogLevel.Information, data);
	}
	public void ReportMessage(string msg, LogLevel level, params object[] data)
	{
		if (!_allowMutation)
			return;

		// Relies on LogLevel ordering, where a higher value means more severe.
		if ((int)level < (int)MinLogLevel)
			return;

		msg = ModifyMessage(msg);

		// The Message overload checks the level again; for this path both checks use the same
		// level.
		ReportMessage(new Message(MessageClass.ForLevel(level), msg, data), level);
	}
	/// <summary>
	/// Reports at the log level of the message kind: errors, warnings, debug output, or information.
	/// </summary>
	public void ReportMessage(string msg, MessageType type)
	{
		ReportMessage(msg, type switch
		{
			MessageType.FatalError => LogLevel.Error,
			MessageType.Warning => LogLevel.Warning,
			MessageType.Debug => LogLevel.Debug,
			_ => LogLevel.Information
		});
	}

	public void ReportMessage(Message msg, LogLevel level = LogLevel.Information)
	{
		if (!_allowMutation)
			return;

		if ((int)level < (int)MinLogLevel)
			return;
		Target?.WriteMessage(this, msg);
		RaiseMessage(msg);
	}

	private void RaiseMessage(Message msg)
	{
		OnMessageReported(msg);
		MessageReported?.Invoke(this, msg);
		Parent?.RaiseMessage(msg);
	}

	public void ReportMessages(OperationResult res)
	{
		// Every message from the result is reported at Information, whatever its own severity.
		foreach (Message msg in res.Messages)
			ReportMessage(msg);
	}

	public void ReportOperationCancelled()
	{
		ReportMessage("Operation cancelled.");
	}

	public void ReportTaskCompleted(TimeSpan ts)
	{
		ReportMessage(TaskName.InSingleQuotes() + " completed in " + ts.ToPrettyString());
	}

	public ProgressReporter WithProgressModifier(int startProgressValue, float fractionOfTotal)
		=> SubTask(DefaultTaskName, startProgressValue / 100.0f, fractionOfTotal);

	public ProgressReporter WithMessageModifier(string prefix, string suffix)
	{
		if (!_allowMutation)
			return this;

		if (!string.IsNullOrEmpty(prefix) && !prefix.EndsWith(" "))
			prefix += " ";
		if (!string.IsNullOrEmpty(suffix) && !suffix.StartsWith(" "))
			suffix = " " + suffix;
		// The child keeps the same progress mapping as this reporter, offset 0 and scale 1, and
		// only changes the message text.
		ProgressReporter ret = new ProgressReporter(this, null, DefaultTaskName, MinLogLevel) { MessageModifier = msg => prefix + msg + suffix };
		_childProgressReporters.Add(ret);
		return ret;
	}


	public ProgressReporter SubTask(string task, float startProg, float fractionOfTotal)
	{
		// The shared immutable instance returns itself, so callers can always chain sub-tasks off
		// None().
		if (!_allowMutation)
			return this;

		// startProg is a fraction, e.g. 0.25 gives an offset of 25 percent.
		int progOffset = (int)(startProg * 100.0f);
		ProgressReporter ret = new ProgressReporter(this, null, task, MinLogLevel){ProgressOffset = progOffset, ProgressScale = fractionOfTotal};
		_childProgressReporters.Add(ret);
		return ret;
	}

	public void ReportError(string msg)
	{
		ReportMessage(msg, LogLevel.Error);
	}

	public void ReportWarning(string msg)
	{
		ReportMessage(msg, LogLevel.Warning);
	}
#endregion

#region Cancellation

	private bool _cancelRequested = false;

	public bool CancelRequested { get => _cancelRequested; }

	public void RequestCancel()
	{
		if (!_allowMutation)
			return;

		_cancelRequested = true;
		// Cancellation spreads down to every child created through SubTask or WithMessageModifier,
		// but clearing it affects only this reporter.
		foreach (ProgressReporter child in _childProgressReporters)
			child.RequestCancel();
	}

	public void ClearCancellationRequest()
	{
		if (!_allowMutation)
			return;

		_cancelRequested = false;
	}


#endregion

#region Static

	private readonly CompactList<ProgressReporter> _childProgressReporters = [];

	/// <summary>
	/// Returns a shared, immutable <seealso cref="ProgressReporter"/> which ignores everything that's sent its way.
	/// </summary>
	/// <returns></returns>
	public static ProgressReporter None() => _nullProg;

	private static ProgressReporter CreateImmutableInstance()
	{
		// The object initializer runs after construction, so this instance ignores every report,
		// message and cancellation request.
		return new ProgressReporter() { _allowMutation = false };
	}

	private static readonly ProgressReporter _nullProg = CreateImmutableInstance();

	public static ProgressReporter ConsoleWrite(bool progressOverwritesLine = true)
	{
		return new ProgressReporter(new ConsoleProgressTarget(progressOverwritesLine, true));
	}

	public static ProgressReporter DebugPrint()
	{
		return new ProgressReporter(new DebugProgressTarget());
	}

	public static ProgressReporter BuildString(StringBuilder sb)
	{
		return new ProgressReporter(new StringBuilderTarget(sb));
	}

	private readonly IProgressTarget? _target;
#endregion
}
