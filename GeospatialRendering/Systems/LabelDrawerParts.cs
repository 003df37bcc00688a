namespace Geospatial.Rendering.Labels
{
    /// <summary>
    /// A marker that an <see cref="Systems.ILabelDrawer"/> creates for a text and then draws.
    /// </summary>
    public interface ILabelMarker
    {
    }
}

namespace Geospatial.Rendering.Labels.TextHandlers
{
    /// <summary>
    /// Formats the text of the labels that an <see cref="Systems.ILabelDrawer"/> draws.
    /// </summary>
    public interface ITextFormatter
    {
    }
}
