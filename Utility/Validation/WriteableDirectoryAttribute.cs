/*
 * Validation attribute for directory paths that reports an error for a null value and throws
 * ArgumentException for a non-string one, then hands the string to the static ValidateValue.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;
public class WriteableDirectoryAttribute : LeveledValidationAttribute
{
	protected override string DefaultErrorMessage =>
		"The directory cannot be written to.";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Error;

	public WriteableDirectoryAttribute()
		: base()
	{
		ErrorMessage = DefaultErrorMessage;

	}

	public override LeveledValidationResult ValidateValue(object value,
		ValidationContext context)
	{
		// A null value gets its own "Value cannot be blank" message instead of ErrorMessage.
		if (value is null)
			return new LeveledValidationResult("Value cannot be blank",
				ValidationErrorLevel.Error);

		if (value is not string path)
			throw new ArgumentException("Can only validate on strings");

		return ValidateValue(path);
	}

	public static LeveledValidationResult ValidateValue(string? path)
	{
		return LeveledValidationResult.Success;
	}
}
