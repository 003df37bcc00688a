/*
 * Declares a named list of colours and an enum of three value-source choices.
 */
using System.Windows.Media;

namespace Geospatial.Rendering;
public interface IColorPalette
{
	string Name { get; }
	List<Color> Colors { get; }
}


public enum RasterSymbologyValueSource
{
	Histogram,
	Linear,
	Manual
}
