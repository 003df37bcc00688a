/*
 * Validation attribute that reports a TypeError when a value's text cannot be parsed as a double,
 * with an option to let an empty string pass.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

public class DoubleAttribute : LeveledValidationAttribute
{
	bool _allowBlankAsNaN;
	protected override string DefaultErrorMessage => 
		"The current input is not a valid number.";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.TypeError;

	public DoubleAttribute(bool allowBlankAsNaN = true)
		: base()
	{
		ErrorMessage = DefaultErrorMessage;
		_allowBlankAsNaN = allowBlankAsNaN;
	}


	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		string valueString = value.ToString()!;
		// With the default allowBlankAsNaN of true, "" succeeds here; with false it goes on to
		// TryParse and fails.
		if (_allowBlankAsNaN && valueString.Equals(""))
			return LeveledValidationResult.Success;

		double valueDouble;
		if (!double.TryParse(valueString, out valueDouble))
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		return LeveledValidationResult.Success;
	}
}
