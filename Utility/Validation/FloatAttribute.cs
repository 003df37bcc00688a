/*
 * Validation attribute that reports a TypeError when a value's text cannot be parsed as a float,
 * letting an empty string pass unless allowBlankAsNaN is false.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;
public class FloatAttribute : LeveledValidationAttribute
{
	bool _allowBlankAsNaN;
	protected override string DefaultErrorMessage =>
		"The current input is not a valid number.";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.TypeError;

	public FloatAttribute(bool allowBlankAsNaN = true)
		: base()
	{
		ErrorMessage = DefaultErrorMessage;
		_allowBlankAsNaN = allowBlankAsNaN;
	}


	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		string valueString = value.ToString()!;
		// Only the exact empty string is exempt; whitespace such as " " still goes to
		// float.TryParse, which rejects it.
		if (_allowBlankAsNaN && valueString.Equals(""))
			return LeveledValidationResult.Success;

		float valueDouble;
		if (!float.TryParse(valueString, out valueDouble))
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		return LeveledValidationResult.Success;
	}
}
