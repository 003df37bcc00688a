/*
 * Validation attribute that fails a bool value of false and throws ArgumentException for anything
 * that is not a bool, null included; the message falls back to DefaultErrorMessage when
 * ErrorMessage is null.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace Utility.Validation;

public class NotFalseAttribute : LeveledValidationAttribute
{
	public override ValidationErrorLevel ErrorLevel =>
		ValidationErrorLevel.Error;
	protected override string DefaultErrorMessage =>
		"Value can not be false.";

	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		if (value is not bool valueBool)
			throw new ArgumentException("NotFalseAttribute can only be applied to bools.");
		if (!valueBool)
		{
			return new LeveledValidationResult(ErrorMessage ?? DefaultErrorMessage, ValidationErrorLevel.Error);
		}
		return LeveledValidationResult.Success;
	}
}
