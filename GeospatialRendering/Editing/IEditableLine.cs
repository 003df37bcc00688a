namespace Geospatial.Rendering.Editing;

/// <summary>
/// An editable line over a vector of type T.
/// </summary>
public interface IEditableLine<T> : IEditablePointCollection
{
}
