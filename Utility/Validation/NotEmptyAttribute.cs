/*
 * Validation attribute that fails a null value or an enumerable with no items, and throws
 * ArgumentException for a value that is not IEnumerable.
 */
using System;
using System.Collections;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

public class NotEmptyAttribute : LeveledValidationAttribute
{
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Warn;
	private string? _errorMessage;
	protected override string DefaultErrorMessage =>
		"Value cannot be empty.";

	public NotEmptyAttribute(string? errorMessage = null)
	{
		_errorMessage = errorMessage;
	}

	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		if (value is null)
		{
			return new LeveledValidationResult(
				_errorMessage ?? DefaultErrorMessage,
				ValidationErrorLevel.Error);
		}

		if (value is not IEnumerable enumerable)
			throw new ArgumentException("Can't be used on a non IEnumerable");

		// Only one MoveNext is made, so an enumerable is never walked past its first item; strings
		// count as enumerables, so "" fails.
		if (!enumerable.GetEnumerator().MoveNext())
		{
			return new LeveledValidationResult(
				_errorMessage ?? DefaultErrorMessage,
				ValidationErrorLevel.Error);
		}

		return LeveledValidationResult.Success;
	}


}
