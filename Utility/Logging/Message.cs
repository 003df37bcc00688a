using System.Text.RegularExpressions;

namespace Utility.Logging;

public enum MessageSeverity
{
	Information,
	Warning,
	Error
}

/// <summary>
/// A kind of message: a stable identifier, its default severity and a text template whose
/// {Name} holes are filled, in order, by the arguments given to <see cref="Create"/>.
/// </summary>
public class MessageClass
{
	/// <summary>
	/// The class of messages made from plain text.
	/// </summary>
	public static readonly MessageClass Text = new("Text", MessageSeverity.Information, "{Text}");

	public static readonly MessageClass TextWarning = new("TextWarning", MessageSeverity.Warning, "{Text}");
	public static readonly MessageClass TextError = new("TextError", MessageSeverity.Error, "{Text}");

	/// <summary>
	/// The class of plain-text messages reported at <paramref name="level"/>.
	/// </summary>
	public static MessageClass ForLevel(Microsoft.Extensions.Logging.LogLevel level) => level switch
	{
		>= Microsoft.Extensions.Logging.LogLevel.Error => TextError,
		Microsoft.Extensions.Logging.LogLevel.Warning => TextWarning,
		_ => Text
	};

	public string Identifier { get; }
	public MessageSeverity DefaultSeverity { get; }
	public string TextTemplate { get; }

	public MessageClass(string identifier, MessageSeverity severity, string textTemplate)
	{
		Identifier = identifier;
		DefaultSeverity = severity;
		TextTemplate = textTemplate;
	}

	public Message Create(params object[] args) => new(this, TextTemplate, args);

	public override string ToString() => Identifier;
}

/// <summary>
/// One message: its class, its template and the named values that fill the template.
/// </summary>
public class Message : IEquatable<Message>
{
	private static readonly Regex _hole = new(@"\{([^{}:,]+)([,:][^{}]*)?\}", RegexOptions.Compiled);

	public MessageClass MessageType { get; }
	public string Template { get; }

	/// <summary>
	/// The template's hole names paired with the values given for them, in order.
	/// </summary>
	public IReadOnlyList<KeyValuePair<string, object>> LogData { get; }

	public string EvaluatedMessage { get; }

	public Message(string text) : this(MessageClass.Text, text, []) { }

	public Message(string template, params object[] data) : this(MessageClass.Text, template, data) { }

	public Message(MessageClass type, string template, object[] data)
	{
		MessageType = type;
		Template = template;
		data ??= [];
		var logData = new List<KeyValuePair<string, object>>();
		int i = 0;
		EvaluatedMessage = data.Length == 0 ? template : _hole.Replace(template, m =>
		{
			if (i >= data.Length)
				return m.Value;
			object v = data[i++];
			logData.Add(new(m.Groups[1].Value, v));
			string fmt = m.Groups[2].Value;
			return fmt.Length == 0 ? Convert.ToString(v) : string.Format("{0" + fmt + "}", v);
		});
		LogData = logData;
	}

	public bool Equals(Message other) =>
		other is not null && ReferenceEquals(MessageType, other.MessageType) && EvaluatedMessage == other.EvaluatedMessage;

	public override bool Equals(object obj) => Equals(obj as Message);

	public override int GetHashCode() => HashCode.Combine(MessageType, EvaluatedMessage);

	public override string ToString() => EvaluatedMessage;
}

/// <summary>
/// Messages about files that several readers share.
/// </summary>
public static class FileMessageCodes
{
	public static readonly MessageClass FileNotFound = new("File_NotFound", MessageSeverity.Error, "File \"{Filename}\" was not found.");
	public static readonly MessageClass FileTooSmall = new("File_TooSmall", MessageSeverity.Error, "File \"{Filename}\" is smaller than {MinimumBytes} bytes.");

	public static Message GetFileNotFound(string filename) => FileNotFound.Create(filename);
	public static Message GetFileTooSmall(string filename, int minimumBytes) => FileTooSmall.Create(filename, minimumBytes);
}

/// <summary>
/// Messages any operation may give.
/// </summary>
public static class GeneralMessageCodes
{
	public static readonly MessageClass ExceptionOccurred = new("General_ExceptionOccurred", MessageSeverity.Error, "{Operation} failed: {Error}");

	public static Message GetExceptionOccurred(string operation, Exception e) => ExceptionOccurred.Create(operation, e.Message);
}
