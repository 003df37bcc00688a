namespace Utility.Logging;

/// <summary>
/// The outcome of an operation: success or failure, with the messages it gave. A new result is a
/// success with no messages; a bool converts to a result with no messages.
/// </summary>
public class OperationResult
{
	public bool Result { get; set; } = true;

	public OperationResult() { }

	public OperationResult(bool result) => Result = result;

	public List<Message> Messages { get; private set; } = [];

	public void AddMessage(Message message) => Messages.Add(message);

	public bool RemoveMessage(Message message) => Messages.Remove(message);

	public OperationResult Clone() => new() { Result = Result, Messages = [.. Messages] };

	public static OperationResult Success() => new();

	public static OperationResult Fail(Message message)
	{
		var res = new OperationResult { Result = false };
		res.AddMessage(message);
		return res;
	}

	public static OperationResult Fail(string message) => Fail(new Message(MessageClass.TextError, message, []));

	public static OperationResult Fail(string operation, Exception e) => Fail(GeneralMessageCodes.GetExceptionOccurred(operation, e));

	public static implicit operator OperationResult(bool result) => new() { Result = result };

	public override string ToString() => (Result ? "Success" : "Failed") + string.Concat(Messages.Select(m => Environment.NewLine + m));
}
