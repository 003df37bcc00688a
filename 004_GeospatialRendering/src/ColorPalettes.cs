using System.Collections.Generic;
using System.Windows.Media;

namespace Geospatial.Rendering
{
    public static class ColorPalettes
    {
        /// <summary>
        /// The order of this list matters to anyone who picks a colour by index. All entries are
        /// fully opaque WPF colours.
        /// </summary>
        public static List<Color> TerrainColors = new List<Color>
        {
            // Main Colors
            Color.FromArgb(255, 102, 205, 170), // MediumAquamarine - deep water
            Color.FromArgb(255, 255, 255, 0), // yellow - cropland
            Color.FromArgb(255, 0, 128, 0), // green - forests
            Color.FromArgb(255, 255, 165, 0), // orange - rangeland
            Color.FromArgb(255, 139, 0, 0), // dark red - desert
            Color.FromArgb(255, 165, 42, 42), // brown - mountain
            Color.FromArgb(255, 128, 128, 128), // gray - mountain
            Color.FromArgb(255, 255, 250, 250), // white - snowy mountains

        };
    }
}
