/*
 * Validation attribute that fails only a null value, using the message given to the constructor,
 * or "Value cannot be null." when none was given.
 */
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

public class NotNullAttribute : LeveledValidationAttribute
{
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Warn;
	private string? _errorMessage;
	protected override string DefaultErrorMessage =>
		"Value cannot be null.";

	public NotNullAttribute(string? errorMessage = null)
	{
		_errorMessage = errorMessage;
	}

	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		if(value is null)
			return new LeveledValidationResult(_errorMessage ?? DefaultErrorMessage, ValidationErrorLevel.Error);

		return LeveledValidationResult.Success;
	}
}
