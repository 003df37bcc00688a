/*
 * Validation attribute that borrows the validation attributes declared on a named property of
 * another type and runs them against the value it is attached to. On the first ValidateValues call
 * it reads that property's attributes by reflection and keeps the ValidationAttribute ones. Each
 * call then evaluates every kept attribute through ValidationHelpers and gathers all their results
 * into one list. ValidateValue exists for callers that expect a single result.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Reflection;

namespace Utility.Validation;
public class ForwardedValidationAttribute : LeveledValidationAttribute
{
	public Type ForwardClassType { get; }
	public string ForwardPropertyName { get; }
	private List<ValidationAttribute>? _validationAttributes;
	private bool _initialized;

	public ForwardedValidationAttribute(Type forwardClassType, string forwardPropertyName)
	{
		ForwardClassType = forwardClassType;
		ForwardPropertyName = forwardPropertyName;
	}

	/// <summary>
	/// Throws InvalidOperationException when ForwardClassType has no public property of that name;
	/// inherited attributes are not read because GetCustomAttributes is called with false.
	/// </summary>
	private void Initialize()
	{
		_initialized = true;
		PropertyInfo? prop = ForwardClassType.GetProperty(ForwardPropertyName);
		if (prop == null)
			throw new InvalidOperationException($"Can not find property {ForwardPropertyName} on class {ForwardClassType?.Name ?? "null"}");

		object[] attributes = prop.GetCustomAttributes(false);
		if (attributes is null)
			return;

		_validationAttributes = [];
		foreach (object attribute in attributes)
		{
			if (attribute is ValidationAttribute vattr)
				_validationAttributes.Add(vattr);
		}
	}

	public override LeveledValidationResult ValidateValue(object value, 
		ValidationContext context)
	{
		IList<LeveledValidationResult> results = ValidateValues(value, context);
		if (results == null || results.Count == 0)
			return LeveledValidationResult.Success;

		if (results.Count == 1)
			return results[0];

		// Reached when two or more forwarded attributes failed, for example one at Warn and one at
		// Error; ValidateValues returns them all.
		throw new NotSupportedException("Please use ValidateValues, because this ValidationResult returns multiple values.");
	}

	public override IList<LeveledValidationResult> ValidateValues(object value, 
		ValidationContext context)
	{
		if (!_initialized)
			Initialize();

		if (_validationAttributes == null || _validationAttributes.Count == 0)
			return new DataStructures.CompactList<LeveledValidationResult>();

		DataStructures.CompactList<LeveledValidationResult> results = new ();
		for (int i = 0; i < _validationAttributes.Count; i++)
		{
			ValidationAttribute attr = _validationAttributes[i];
			var result = ValidationHelpers.EvaluateValidationAttribute(value, attr, context);
			if(result is not null && result.Count > 0)
				Extensions.IListExtensions.AddRange(results, result);
		}

		return results;
	}

	public override ValidationErrorLevel ErrorLevel => 
		throw new NotImplementedException();

	protected override string DefaultErrorMessage =>
		throw new NotImplementedException();
}
