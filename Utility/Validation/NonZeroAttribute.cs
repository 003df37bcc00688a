/*
 * Validation attribute that fails a value which converts to zero as a double; a value that does
 * not implement IConvertible, null included, passes.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

public class NonZeroAttribute : LeveledValidationAttribute
{
	public override ValidationErrorLevel ErrorLevel => 
		ValidationErrorLevel.Warn;
	private string? _errorMessage;
	protected override string DefaultErrorMessage =>
		"Value cannot be 0.";

	public NonZeroAttribute(string? errorMessage = null)
	{
		_errorMessage = errorMessage;
	}
	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		if (value is IConvertible icon)
		{
			try
			{
				// Conversion uses the invariant culture, so the string "0.0" counts as zero and
				// fails, while a string such as "abc" makes the conversion throw and is rethrown
				// as NotImplementedException.
				double dub = icon.ToDouble(System.Globalization.CultureInfo.InvariantCulture);
				if (dub == 0)
				{
					return new LeveledValidationResult(
						_errorMessage ?? DefaultErrorMessage,
						ValidationErrorLevel.Error);
				}
			}
			catch
			{
				throw new NotImplementedException("Can't use with non number");
			}
		}

		return LeveledValidationResult.Success;
	}
}
