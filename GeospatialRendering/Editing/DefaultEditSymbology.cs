/*
 * Holds the shared VectorSymbology presets for features being edited, appended, selected or
 * flagged as errors, plus a topology set for arcs, nodes, control points and splits. The static
 * constructor creates each preset in declaration order. Later entries read earlier ones, through
 * CloneDesaturated or by copying colors, so moving a line can leave its source still null. The
 * fields are writable, and only TopologyEditArcSymbology follows a later reassignment of its
 * source.
 */
using System.Windows.Media;

namespace Geospatial.Rendering.Editing;

/// <summary>
/// Built once by the static constructor; the fields are public and shared by every layer. Topology
/// symbols mostly use PointSize 5, edit symbols 3.
/// </summary>
public static class DefaultEditSymbology
{
	public static VectorSymbology OpenSymbology;
	public static VectorSymbology InternalPointSymbology;
	public static VectorSymbology AppendSegmentSymbology;
	public static VectorSymbology AppendSegmentBackgroundSymbology;
	public static VectorSymbology AppendPointSymbology;
	public static VectorSymbology SelectedSymbology;
	public static VectorSymbology SelectedPolygonSymbology;
	public static VectorSymbology SelectedPointSymbology;
	public static VectorSymbology EditLineSymbology;
	public static VectorSymbology EditPointSymbology;
	public static VectorSymbology SelectLineSymbology;
	public static VectorSymbology SelectPointSymbology;

	public static VectorSymbology InternalPointErrorSymbology;
	public static VectorSymbology LineErrorSymbology;

	public static VectorSymbology TopologyArcSymbology;
	public static VectorSymbology TopologyArcSymbologyDesatured;
	public static VectorSymbology TopologyNodeSymbology;
	public static VectorSymbology TopologyNodeSymbologyDesaturated;
	/// <summary>
	/// An expression property, so it always returns the current EditLineSymbology, including any
	/// reassignment.
	/// </summary>
	public static VectorSymbology TopologyEditArcSymbology => EditLineSymbology;
	public static VectorSymbology TopologyEditNodeSymbology;
	public static VectorSymbology TopologyArcInternalPointSymbology;
	public static VectorSymbology TopologySelectedSymbology;
	public static VectorSymbology TopologySelectedRegionSymbology;
	public static VectorSymbology TopologyAddNodeSymbology;
	public static VectorSymbology TopologyControlPointSymbology;
	public static VectorSymbology DesaturedControlPointSymbology;
	public static VectorSymbology TopologySelectPointSymbology;
	public static VectorSymbology TopologySplitArcSymbology;
	public static VectorSymbology TopologyErrorDottedSymbology;
	public static VectorSymbology TopologyErrorSymbology;
	public static VectorSymbology TopologyErrorNodeSymbology;

	public static VectorSymbology TopologySplitArcSegmentSymbology;
	public static VectorSymbology TopologySplitArcSegmentBackgroundSymbology;

	/// <summary>
	/// C# runs this once, before the first access to any static member. The fields have no
	/// initializers, so each stays null until its own assignment below. An exception thrown here
	/// surfaces as TypeInitializationException and leaves the whole class unusable.
	/// </summary>
	static DefaultEditSymbology()
	{
		// The alpha in the second color sets its opacity: 32 is about 12.5%, 64 about 25% and 224
		// about 88% of 255.
		OpenSymbology = new VectorSymbology(Color.FromArgb(255, 252, 145, 58),
			3, Color.FromArgb(32, 252, 145, 58))
			{ PointSize = 5 };

		// Both colors are the same opaque blue, so outline and fill look alike, at width 1 and
		// PointSize 3.
		InternalPointSymbology = new VectorSymbology(Color.FromArgb(255, 48, 116, 179),
			1, Color.FromArgb(255, 48, 116, 179))
			{ PointSize = 3 };

		// Dash pattern [1, 1.5] gives gaps slightly longer than dashes; the background symbology
		// after it shares width 3 and point size 3.
		AppendSegmentSymbology = new VectorSymbology(Color.FromArgb(255, 91, 204, 59),
			3, Color.FromArgb(224, 91, 204, 59))
			{
				PointSize = 3,
				IsDotted = true,
				DottedStrokeStyle = [1, 1.5f]
			};

		AppendSegmentBackgroundSymbology = new VectorSymbology(Color.FromArgb(255, 20, 77, 5),
			3, Color.FromArgb(255, 20, 77, 5))
			{
				PointSize = 3
			};

		// Pairs the two append colors in reverse order. The dark green of
		// AppendSegmentBackgroundSymbology comes first and the bright green of
		// AppendSegmentSymbology second, at width 1 and PointSize 4.
		AppendPointSymbology = new VectorSymbology(Color.FromArgb(255, 20, 77, 5),
			1, Color.FromArgb(255, 91, 204, 59))
			{
				PointSize = 4
			};

		// Sets no PointSize, so points keep VectorSymbology's default. SelectedPolygonSymbology
		// below has the same two colors at width 2 instead of 3.
		SelectedSymbology = new VectorSymbology(Color.FromArgb(255, 255, 0, 255),
			3, Color.FromArgb(64, 255, 0, 255));

		SelectedPolygonSymbology = new VectorSymbology(Color.FromArgb(255, 255, 0, 255),
			2, Color.FromArgb(64, 255, 0, 255));

		SelectedPointSymbology = new VectorSymbology(Color.FromArgb(255, 222, 2, 222),
			2, Color.FromArgb(255, 252, 136, 252))
		{
			PointSize = 3
		};

		EditLineSymbology = new VectorSymbology(Color.FromArgb(255, 255, 161, 10),
			2, Color.FromArgb(64, 255, 161, 10))
		{
			PointSize = 3
		};

		EditPointSymbology = new VectorSymbology(Color.FromArgb(255, 158, 98, 2),
			1, Color.FromArgb(255, 255, 187, 79))
		{
			PointSize = 3
		};

		SelectLineSymbology = new VectorSymbology(Color.FromArgb(255, 64, 156, 255),
			2, Color.FromArgb(64, 64, 156, 255))
		{
			PointSize = 3
		};

		SelectPointSymbology = new VectorSymbology(Color.FromArgb(255, 21, 87, 158),
			1, Color.FromArgb(255, 64, 156, 255))
		{
			PointSize = 3
		};

		// Colors.Red in both positions gives opaque pure red, with width 3 and PointSize 5 like
		// the topology error styles.
		InternalPointErrorSymbology = new VectorSymbology(Colors.Red,
			3, Colors.Red)
		{
			PointSize = 5
		};

		// Alpha 0 makes the second color fully transparent.
		LineErrorSymbology = new VectorSymbology(Color.FromArgb(255, 247, 86, 74),
			2, Color.FromArgb(0, 0, 0, 0))
		{
			PointSize = 5
		};

		// The first color is an opaque dark violet, while the second is a different hue, a blue,
		// at alpha 32.
		TopologyArcSymbology = new VectorSymbology(Color.FromArgb(255, 32, 0, 64),
			2, Color.FromArgb(32, 56, 142, 255));

		// Must follow the assignment of TopologyArcSymbology; cloning earlier would dereference
		// null. The same applies to the other desaturated copies.
		TopologyArcSymbologyDesatured = TopologyArcSymbology.CloneDesaturated();

		TopologyNodeSymbology = new VectorSymbology(Color.FromArgb(255, 91, 55, 158),
			2, Color.FromArgb(255, 197, 166, 255))
		{
			PointSize = 5
		};

		TopologyNodeSymbologyDesaturated = TopologyNodeSymbology.CloneDesaturated();

		// A separate instance, unlike the arc property that aliases EditLineSymbology. It repeats
		// EditPointSymbology's two colors, but with width 2 and PointSize 5 instead of 1 and 3.
		TopologyEditNodeSymbology = new VectorSymbology(Color.FromArgb(255, 158, 98, 2),
			2, Color.FromArgb(255, 255, 187, 79))
		{
			PointSize = 5
		};

		TopologyArcInternalPointSymbology = new VectorSymbology(Color.FromArgb(255, 84, 83, 83),
			1, Color.FromArgb(255, 179, 179, 179))
		{
			PointSize = 3
		};

		// Same colors as SelectedPointSymbology, with the larger topology point size.
		TopologySelectedSymbology = new VectorSymbology(Color.FromArgb(255, 222, 2, 222),
			2, Color.FromArgb(255, 252, 136, 252))
		{
			PointSize = 5
		};

		// Reuses SelectedPolygonSymbology's colors, so it must be built after that field; the
		// width here is 0.
		TopologySelectedRegionSymbology = new VectorSymbology(SelectedPolygonSymbology.PenColor, 0, SelectedPolygonSymbology.FillColor);

		// Same colors as AppendPointSymbology, enlarged to width 2 and PointSize 5 for the
		// topology set.
		TopologyAddNodeSymbology = new VectorSymbology(Color.FromArgb(255, 20, 77, 5),
			2, Color.FromArgb(255, 91, 204, 59))
		{
			PointSize = 5
		};

		TopologyControlPointSymbology = new VectorSymbology(Color.FromArgb(255, 201, 38, 26),
			1, Color.FromArgb(224, 201, 38, 26))
		{
			PointSize = 5
		};

		DesaturedControlPointSymbology = TopologyControlPointSymbology.CloneDesaturated();

		// Same shape as TopologyControlPointSymbology: width 1, second color at alpha 224 and
		// PointSize 5. Its red is lighter, 235, 82, 70 against 201, 38, 26.
		TopologySelectPointSymbology = new VectorSymbology(Color.FromArgb(255, 235, 82, 70),
			1, Color.FromArgb(224, 235, 82, 70))
		{
			PointSize = 5
		};

		// Uses the bright append green for both colors at width 3, and sets no PointSize.
		TopologySplitArcSymbology = new VectorSymbology(Color.FromArgb(255, 91, 204, 59),
			3, Color.FromArgb(255, 91, 204, 59));

		// Dash pattern [2, 2] gives equal dashes and gaps, unlike the [1, 1.5] append style.
		TopologyErrorDottedSymbology = new VectorSymbology(Color.FromArgb(255, 255, 0, 0),
			3, Color.FromArgb(64, 255, 0, 0))
		{
			PointSize = 5,
			IsDotted = true,
			DottedStrokeStyle = [2, 2]
		};

		// Solid counterpart to the dotted error style, also at width 3 and PointSize 5. Both
		// colors are pale reds that differ slightly, with green and blue at 156 against 128.
		TopologyErrorSymbology = new VectorSymbology(Color.FromArgb(255, 255, 156, 156),
			3, Color.FromArgb(64, 255, 128, 128))
		{
			PointSize = 5
		};

		TopologyErrorNodeSymbology = new VectorSymbology(Color.FromArgb(255, 255, 0, 0),
			1, Color.FromArgb(255, 255, 128, 128))
		{
			PointSize = 5
		};

		// Mirrors the append pair: dotted [1, 1.5] at width 3 and PointSize 3, paired with the
		// solid background entry below. Both entries share a second color with alpha 224.
		TopologySplitArcSegmentSymbology = new VectorSymbology(Color.FromArgb(255, 129, 235, 99),
			3, Color.FromArgb(224, 79, 208, 247))
		{
			PointSize = 3,
			IsDotted = true,
			DottedStrokeStyle = [1, 1.5f]
		};

		TopologySplitArcSegmentBackgroundSymbology = new VectorSymbology(Color.FromArgb(255, 20, 105, 1),
			3, Color.FromArgb(224, 79, 208, 247))
		{
			PointSize = 3
		};
	}
}
