namespace Utility.Validation;

/// <summary>
/// Severity level of validation errors in highest common precedence order.
/// </summary>
public enum ValidationErrorLevel
{
	/// <summary>
	/// No issues found, and no suggestions located
	/// </summary>
	Success,
	/// <summary>
	/// Information to make the user aware of certain data conditions
	/// </summary>
	Warn,
	/// <summary>
	/// Something is wrong and should be handled
	/// </summary>
	Error,
	/// <summary>
	/// User entered something ungrammatical to parse. Overrides all warnings/errors
	/// </summary>
	TypeError
}
