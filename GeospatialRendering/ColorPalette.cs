/*
 * Wraps a named list of colors behind IColorPalette.
 */
using System;
using System.Collections.Generic;
using System.Windows.Media;

namespace Geospatial.Rendering
{
    /// <summary>
    /// An instance of a readonly ColorPalette.
    /// </summary>
    public class ColorPalette : IColorPalette
    {
        public string? Name { get; }

        public List<Color> Colors { get; protected init; }

        public ColorPalette(List<Color> colors, string? name = null)
        {
            if (colors is null)
            {
                throw new ArgumentNullException(nameof(colors));
            }

            // The list is kept by reference, so changes made through the caller's list show here.
            Colors = colors;
            Name = name;
        }
    }
}
