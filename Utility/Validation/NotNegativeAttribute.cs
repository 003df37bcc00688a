/*
 * Validation attribute that reports an Error unless the value's text parses as a double of zero or
 * more; empty strings fail.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;
public class NotNegativeAttribute : LeveledValidationAttribute
{
	protected override string DefaultErrorMessage =>
		"The current input can not be negative.";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Error;

	public NotNegativeAttribute()
		: base()
	{
		ErrorMessage = DefaultErrorMessage;
	}

	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		string? valueString = value.ToString();
		if (valueString.Equals(""))
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		double valueDouble;
		if (!double.TryParse(valueString, out valueDouble))
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		// Zero is allowed here, unlike in GreaterThanZero: "0" passes and "-0.5" fails.
		if (valueDouble >= 0)
			return LeveledValidationResult.Success;

		return new LeveledValidationResult(ErrorMessage, ErrorLevel);
	}
}
