using Geospatial.Systems.Shapes;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Layers;

/// <summary>
/// An interface defining a vector renderer.
/// A complete vector renderer should be able to render points, (linear) segments, and polylines.
/// </summary>
public interface IVectorRenderer
{
	/// <summary>
	/// Optional sources of polygons and segments.
	/// </summary>
	IPolygonProvider? PolygonProvider { get; set; }
	ISegmentProvider? LineProvider { get; set; }
	/// <summary>
	/// Every overload takes the same symbology and the same optional shadow flag.
	/// </summary>
	void Paint(
		IList<Point> pts,
		VectorSymbology symb,
		bool paintShadow = false
	);
	void Paint(
		Point pt,
		VectorSymbology symb,
		bool paintShadow = false
	);
	void Paint(
		Segment seg,
		VectorSymbology symb,
		bool paintShadow = false
	);
	void Paint(
		Polyline pl,
		VectorSymbology symb,
		bool paintShadow = false
	);
}
