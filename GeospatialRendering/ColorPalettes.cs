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

        /// <summary>
        /// Black to white, for single-band values shown as brightness.
        /// </summary>
        public static List<Color> Grayscale = new List<Color> { Colors.Black, Colors.White };

        /// <summary>
        /// Light yellow for low concentrations through orange to dark brown for high ones.
        /// </summary>
        public static List<Color> SedimentConcentration = new List<Color>
        {
            Color.FromArgb(255, 255, 255, 204),
            Color.FromArgb(255, 254, 217, 142),
            Color.FromArgb(255, 254, 153, 41),
            Color.FromArgb(255, 204, 76, 2),
            Color.FromArgb(255, 102, 37, 6),
        };

        /// <summary>
        /// The NLCD 2011 land cover class codes, in the order of the <see cref="NLCD"/> colours.
        /// </summary>
        public static readonly int[] NLCDCategories = { 11, 12, 21, 22, 23, 24, 31, 41, 42, 43, 51, 52, 71, 72, 73, 74, 81, 82, 90, 95 };

        /// <summary>
        /// The NLCD 2011 legend colours: open water, ice and snow, developed (open to high),
        /// barren, forest (deciduous, evergreen, mixed), scrub, grassland, sedge, lichens, moss,
        /// pasture, crops and wetlands (woody, emergent).
        /// </summary>
        public static readonly ColorPalette NLCD = new ColorPalette(new List<Color>
        {
            Color.FromArgb(255, 70, 107, 159),
            Color.FromArgb(255, 209, 222, 248),
            Color.FromArgb(255, 222, 197, 197),
            Color.FromArgb(255, 217, 146, 130),
            Color.FromArgb(255, 235, 0, 0),
            Color.FromArgb(255, 171, 0, 0),
            Color.FromArgb(255, 179, 172, 159),
            Color.FromArgb(255, 104, 171, 95),
            Color.FromArgb(255, 28, 95, 44),
            Color.FromArgb(255, 181, 197, 143),
            Color.FromArgb(255, 175, 150, 60),
            Color.FromArgb(255, 204, 184, 121),
            Color.FromArgb(255, 223, 223, 194),
            Color.FromArgb(255, 209, 209, 130),
            Color.FromArgb(255, 163, 204, 81),
            Color.FromArgb(255, 130, 186, 158),
            Color.FromArgb(255, 220, 217, 57),
            Color.FromArgb(255, 171, 108, 40),
            Color.FromArgb(255, 184, 217, 235),
            Color.FromArgb(255, 108, 159, 184),
        }, "NLCD 2011");
    }
}
