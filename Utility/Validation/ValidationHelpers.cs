/*
 * Runs any ValidationAttribute against a value and returns a list of leveled results, which is
 * empty on success.
 */
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using Utility.DataStructures;

namespace Utility.Validation;

public static class ValidationHelpers
{
	public static IList<LeveledValidationResult> EvaluateValidationAttribute(
		object? value,
		ValidationAttribute validationAttribute,
		object validationContext)
	{
		// On both paths, the context argument becomes the object instance of a new
		// ValidationContext.
		if (validationAttribute is LeveledValidationAttribute leveled)
			// validation attribute that may have multiple results.
			return leveled.ValidateValues(value, new(validationContext));
		else
		{
			 // validationAttribute that doesn't have multiple results.
			ValidationResult? vrlt = validationAttribute.GetValidationResult(value, new(validationContext));
			// GetValidationResult returns null on success; a plain failure is wrapped at Error
			// level so that every entry carries a level.
			if (vrlt is not null)
			{
				if (vrlt is LeveledValidationResult leveledResult)
					return new CompactList<LeveledValidationResult>(leveledResult);
				else
					return new CompactList<LeveledValidationResult>(new LeveledValidationResult(vrlt, ValidationErrorLevel.Error));
			}
		}

		return new CompactList<LeveledValidationResult>();
	}
}
