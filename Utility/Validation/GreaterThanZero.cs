/*
 * Validation attribute that reports an Error unless the value's text parses as a double strictly
 * greater than zero.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;
public class GreaterThanZero : LeveledValidationAttribute
{
	protected override string DefaultErrorMessage =>
		"The current input can not be less than or equal to zero.";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Error;

	public GreaterThanZero()
		: base()
	{
		ErrorMessage = DefaultErrorMessage;

	}

	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		string? valueString = value.ToString();
		// An empty string is rejected outright rather than treated as blank.
		if (valueString.Equals(""))
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		double valueDouble;
		if (!double.TryParse(valueString, out valueDouble))
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		// Example: "0.001" passes, while "0" and "-1" fall through to the error.
		if (valueDouble > 0)
			return LeveledValidationResult.Success;

		return new LeveledValidationResult(ErrorMessage, ErrorLevel);
	}
}
