using Geospatial.Rasters;

namespace Geospatial.Rendering
{
    public static class ColorMaps
    {
        /// <summary>
        /// Creates and returns a colormap prepopulated with the colors according to the <see cref="ColorPalettes.NLCDCategories"/> which contains the NLCD 2011 colors.
        /// </summary>
        /// <returns></returns>
        public static ColorMap<int> NLCD2011()
        {
            // Entry i pairs the i-th category code with the i-th palette colour. NLCDCategories
            // needs at least as many entries as the palette.
            var clrMap = new ColorMap<int>();
            var nlcdColors = ColorPalettes.NLCD.Colors;
            int n = nlcdColors.Count;
            for (int i = 0; i < n; i++)
            {
                clrMap.SetColor(ColorPalettes.NLCDCategories[i], nlcdColors[i]);
            }

            return clrMap;
        }
    }
}
