/*
 * Holds a settable label string for a map hover.
 */
namespace Geospatial.Rendering.Layers
{
    public partial class MapHover : IMapHover
    {
        public string Label { get; set; }
    }
}
