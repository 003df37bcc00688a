/*
 * Validation attribute that flags, at Warn level, a value whose text does not parse as a double or
 * that lies outside an inclusive pair of recommended bounds. It checks the same way as
 * AbsoluteBoundsAttribute.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
public class RecommendedBoundsAttribute : LeveledValidationAttribute
{
	public double LowerBound { get; private set; }
	public double UpperBound { get; private set; }
	protected override string DefaultErrorMessage =>
		$"The current input is not between the recommended bounds of {LowerBound} and {UpperBound}";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Warn;

	public RecommendedBoundsAttribute(double lowerBound, double upperBound, string? errorMessage = null)
		: base()
	{
		LowerBound = lowerBound;
		UpperBound = upperBound;
		// The bounds must be set before this line because DefaultErrorMessage interpolates them at
		// the moment it is read.
		ErrorMessage = (errorMessage == null) ? DefaultErrorMessage : errorMessage;
	}

	public override LeveledValidationResult ValidateValue(object value,
		ValidationContext validationContext)
	{
		double valueDouble = 0;
		if (
			!double.TryParse(value.ToString(), out valueDouble)
			|| valueDouble < LowerBound || valueDouble > UpperBound)
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		return LeveledValidationResult.Success;
	}
}
