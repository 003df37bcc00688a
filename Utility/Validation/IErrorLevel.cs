/*
 * Contract for anything exposing a ValidationErrorLevel severity.
 */
namespace Utility.Validation;

public interface IErrorLevel
{
	public ValidationErrorLevel ErrorLevel { get; }
}
