using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers
{
    public partial class MapHover
    {
        /// <summary>
        /// The map point the hover was asked for.
        /// </summary>
        public Point Location { get; set; }

        public MapHover()
        {
        }

        public MapHover(Point location, string label)
        {
            Location = location;
            Label = label;
        }
    }
}
