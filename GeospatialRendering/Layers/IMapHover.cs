/*
 * Supplies the text label shown for a map hover.
 */
namespace Geospatial.Rendering.Layers
{
    public interface IMapHover
    {
        string Label { get; }
    }
}
