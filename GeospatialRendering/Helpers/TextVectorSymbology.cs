/*
 * Text styling built on VectorSymbology, adding bold and italic flags and a font name, with two
 * preset static instances.
 */
using System.Windows.Media;

namespace Geospatial.Rendering.Helpers;

public class TextVectorSymbology : VectorSymbology
{
	public static TextVectorSymbology DefaultSymbology = new TextVectorSymbology(DefaultPenColor, 12, true, false, "Segoe UI");

	public bool IsBold { get; set; }
	public bool IsItalicized { get; set; }

	public TextVectorSymbology(Color fillColor, double penWidth, Color outlineColor, bool isBold = true, bool isItalicized = false, string font = "Segoe UI")
		: base(fillColor, penWidth, outlineColor) 
	{
		IsBold = isBold;
		IsItalicized = isItalicized;
		Font = font;
	}

	/// <summary>
	/// With no outline color given, the fill color is also passed to the base as the outline, so
	/// the text draws in one color.
	/// </summary>
	public TextVectorSymbology(Color fillColor, double penWidth, bool isBold = true, bool isItalicized = false, string font = "Segoe UI")
		: base(fillColor, penWidth, fillColor)
	{
		IsBold = isBold;
		IsItalicized = isItalicized;
		Font = font;
	}

	public static TextVectorSymbology JoshFavoriteSymbology = new TextVectorSymbology(Colors.HotPink, 24, true, false, "Comic Sans MS");
}
