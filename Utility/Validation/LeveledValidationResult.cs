/*
 * ValidationResult that also carries an error level, which defaults to Error in each constructor.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;
public class LeveledValidationResult : ValidationResult, IErrorLevel
{
	private ValidationErrorLevel _errorLevel;
	public ValidationErrorLevel ErrorLevel => _errorLevel;

	public LeveledValidationResult(
		ValidationResult validationResult,
		ValidationErrorLevel errorLevel = ValidationErrorLevel.Error)
		: base(validationResult)
	{
		_errorLevel = errorLevel;
	}

	public LeveledValidationResult (string? errorMessage,
		ValidationErrorLevel errorLevel = ValidationErrorLevel.Error)
		: base(errorMessage)
	{
		_errorLevel = errorLevel;
	}
	
	public LeveledValidationResult(string? errorMessage, 
		IEnumerable<string>? memberNames, 
		ValidationErrorLevel errorLevel = ValidationErrorLevel.Error)
		: base(errorMessage, memberNames)
	{
		_errorLevel = errorLevel;
	}

	/// <summary>
	/// Hides the base Success with a null of this type, so validators can return it as a
	/// LeveledValidationResult and callers detect success by comparing with null.
	/// </summary>
	new public static LeveledValidationResult? Success => null;
}
