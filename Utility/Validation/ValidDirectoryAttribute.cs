/*
 * Validation attribute that checks a string is a well-formed path, optionally requiring a root and
 * optionally allowing a blank value. The instance method defers to a static ValidateValue that
 * other code can call directly.
 */
using System.ComponentModel.DataAnnotations;
using System.IO;
namespace Utility.Validation;

public class ValidDirectoryAttribute : LeveledValidationAttribute
{
	protected override string DefaultErrorMessage =>
		"The current input has invalid characters.";
	public override ValidationErrorLevel ErrorLevel => ValidationErrorLevel.Error;

	/// <summary>
	/// Allow empty strings (or null values).
	/// </summary>
	public bool AllowBlank { get; set; }

	/// <summary>
	/// Requires that the input contains a validly specified root.
	/// </summary>
	public bool MustBeRooted { get; set; } = true;

	public ValidDirectoryAttribute()
		: base()
	{
		ErrorMessage = DefaultErrorMessage;

	}
	public override LeveledValidationResult ValidateValue(object value, ValidationContext context)
	{
		string? path = value as string;
		if (string.IsNullOrEmpty(path) && AllowBlank)
			return LeveledValidationResult.Success;

		return ValidateValue(path, AllowBlank, MustBeRooted);
	}


	/// <summary>
	/// Unlike the MustBeRooted property, mustBeRooted defaults to false here, so a relative path
	/// such as "logs" passes unless a caller asks for a root.
	/// </summary>
	public static LeveledValidationResult ValidateValue(string? path, bool allowBlank = false, 
		bool mustBeRooted = false)
	{
		try
		{
			if (string.IsNullOrEmpty(path) & allowBlank)
				return LeveledValidationResult.Success;
			
			// Path.GetFullPath throws for a null or malformed path, and the catch below turns any
			// such exception into an "Invalid Path" error.
			string expandedPath = Path.GetFullPath(path);
			if(mustBeRooted && !Path.IsPathRooted(path))
				return new LeveledValidationResult("Path does not have a valid root.", ValidationErrorLevel.Error);
			
			return LeveledValidationResult.Success;
		}
		catch
		{ 
			return new LeveledValidationResult("Invalid Path", ValidationErrorLevel.Error);
		}
		
	}
}
