/*
 * Validation attribute that rejects, at Error level, any value whose text does not parse as a
 * double or that lies outside an inclusive lower and upper bound.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

[AttributeUsage(AttributeTargets.Property | AttributeTargets.Field)]
public class AbsoluteBoundsAttribute : LeveledValidationAttribute
{
	public double LowerBound { get; private set; }
	public double UpperBound { get; private set; }
	protected override string DefaultErrorMessage => 
		$"The current input is not between the absolute bounds of {LowerBound} and {UpperBound}";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Error;

	public AbsoluteBoundsAttribute(double lowerBound, double upperBound, string? errorMessage = null)
		: base()
	{
		LowerBound = lowerBound;
		UpperBound = upperBound;
		// The bounds are assigned first because DefaultErrorMessage interpolates them when it is
		// read here; a custom message replaces it entirely.
		ErrorMessage = (errorMessage == null) ? DefaultErrorMessage : errorMessage;
	}

	public override LeveledValidationResult ValidateValue(object value, 
		ValidationContext validationContext)
	{
		double valueDouble = 0;
		// Example with bounds 0 and 10: "10" passes, while "10.5" and "abc" fail.
		if (
			!double.TryParse(value.ToString(), out valueDouble) 
			|| valueDouble < LowerBound || valueDouble > UpperBound)
			return new LeveledValidationResult(ErrorMessage, ErrorLevel);

		return LeveledValidationResult.Success;
	}
}
