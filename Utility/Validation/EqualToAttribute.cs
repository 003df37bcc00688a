using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

/// <summary>
/// Validation attribute that accepts a value only if it is of type T and equals one of the
/// constructor's values. Its level defaults to Error and can be changed through OverrideErrorLevel.
/// </summary>
public class EqualToAttribute<T> : LeveledValidationAttribute
{
	private T[] _values;
	public ValidationErrorLevel OverrideErrorLevel { get; set; } = ValidationErrorLevel.Error;
	public override ValidationErrorLevel ErrorLevel => OverrideErrorLevel;
	protected override string DefaultErrorMessage => 
		"This value is invalid.";

	public EqualToAttribute(params T[] values)
	{
		ErrorMessage = DefaultErrorMessage;
		_values = values;
	}

	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		// The type test applies to boxed values as they are: with EqualTo<int>(1, 2), a long 2
		// fails here.
		if (value is not T valueCompare)
		{
			return new(ErrorMessage, ErrorLevel);
		}

		if (_values == null)
			return new(ErrorMessage, ErrorLevel);

		foreach (T item in _values)
		{
			if (item.Equals(valueCompare))
			{
				return LeveledValidationResult.Success;
			}
		}

		return new(ErrorMessage, ErrorLevel);
	}
}
