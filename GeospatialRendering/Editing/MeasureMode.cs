/*
 * Flags enum in which Length is 0, so Length means no flag is set.
 */
namespace Geospatial.Rendering.Editing;
[Flags]
public enum MeasureMode
{
	Length = 0,
	Area = 1
}
