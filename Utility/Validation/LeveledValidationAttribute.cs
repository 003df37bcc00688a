/*
 * Base class for these validation attributes, adding an error level and a default message to
 * ValidationAttribute. Subclasses implement ValidateValue, and the sealed IsValid forwards to it,
 * so standard DataAnnotations calls receive the same result.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;
public abstract class LeveledValidationAttribute : ValidationAttribute, IErrorLevel
{
	protected abstract string DefaultErrorMessage { get; }
	public abstract ValidationErrorLevel ErrorLevel { get; }

	public abstract LeveledValidationResult ValidateValue(object value,
		ValidationContext context);

	public virtual IList<LeveledValidationResult> ValidateValues(object value, ValidationContext validationContext)
	{
		LeveledValidationResult valid = ValidateValue(value, validationContext);
		// Success is null, so this is a null test that turns success into an empty list.
		if (valid == LeveledValidationResult.Success)
			return new DataStructures.CompactList<LeveledValidationResult>();
		
		return new DataStructures.CompactList<LeveledValidationResult>() { valid };
	}

	protected sealed override ValidationResult IsValid(object value, 
		ValidationContext validationContext)
	{
		return this.ValidateValue(value, validationContext);
	}
	
}
