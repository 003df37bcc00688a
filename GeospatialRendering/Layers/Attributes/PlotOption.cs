namespace Geospatial.Rendering.Layers.Attributes;

/// <summary>
/// Provides metadata for a property of a renderable object, to enable automatically building a user interface to control various features.
/// </summary>
/// <param name="name">The name of the property. This is either the same as the name of the property, or what should be used as the key in a generic store if the property should be implemented as a facade.</param>
/// <param name="label">The user-friendly display name of the property.</param>
/// <param name="description">A detailed description of the property.</param>
/// <param name="isDebug">Whether the property is only shown when debug mode is active in the interface.</param>
[AttributeUsage(AttributeTargets.Property)]
public class PlotOption(string name, string label, string description, bool isDebug): Attribute
{
	/// <summary>
	/// Initializes a new instance using the name as label and description.
	/// </summary>
	/// <param name="name">The name of the property.</param>
	public PlotOption(string name) : this(name, name)
	{
	}

	/// <summary>
	/// Initializes a new instance using the name as description.
	/// </summary>
	/// <param name="name">The name of the property.</param>
	/// <param name="label">The user-friendly display name of the property.</param>
	public PlotOption(string name, string label) : this(name, label, name)
	{
	}

	/// <summary>
	/// Initializes a new instance that is not limited to debug mode.
	/// </summary>
	/// <param name="name">The name of the property.</param>
	/// <param name="label">The user-friendly display name of the property.</param>
	/// <param name="description">A detailed description of the property.</param>
	public PlotOption(string name, string label, string description) : this(name, label, description, false)
	{
	}

	/// <summary>
	/// Gets or sets the name of the property that the attribute is associated with.
	/// </summary>
	public string Name { get; set; } = name;
	
	/// <summary>
	/// Gets or sets the label for the property, used as a user-friendly display name in the user interface.
	/// </summary>
	public string Label { get; set; } = label;

	/// <summary>
	/// Gets or sets a detailed description for the property, providing additional information about its purpose and usage.
	/// </summary>
	public string Description { get; set; } = description;

	/// <summary>
	/// Gets or sets a value indicating whether this attribute is in debug mode, and will only be shown when debug mode is active in the interface.
	/// </summary>
	public bool IsDebug { get; set; } = isDebug;
}
