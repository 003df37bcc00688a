/*
 * Extends IBasicSelection with typed getters for points, polylines, polygons and complex polygons.
 * Each getter defaults to an empty list, so implementers override only the kinds they hold.
 */
using System.Collections;
using Geospatial.Vectors;
using Utility.DataStructures;

namespace Geospatial.Rendering.Layers.Selection;

public interface ISelection : IBasicSelection
{
	/// <summary>
	/// The default merges the typed lists into one object list, in the order polylines, single
	/// polygons, complex polygons, then points.
	/// </summary>
	IList<object> IBasicSelection.GetSelectedVectors()
	{
		var selectedPolygons = GetSelectedComplexPolygons();
		var selectedSinglePolygons = GetSelectedPolygons();
		var selectedPolyline = GetSelectedPolylines();
		var selectedPoint = GetSelectedPoints();

		List<object> vectors = new(selectedPolyline.Count + selectedSinglePolygons.Count + selectedPolygons.Count +
		                           selectedPolyline.Count);

		vectors.AddRange(selectedPolyline);
		vectors.AddRange(selectedSinglePolygons);
		vectors.AddRange(selectedPolygons);
		vectors.AddRange(selectedPoint.Cast<object>());

		return vectors;
	}

	IReadOnlyList<Point> GetSelectedPoints() => new CompactList<Point>();

	IReadOnlyList<Polyline> GetSelectedPolylines() => new CompactList<Polyline>();

	IReadOnlyList<Polygon> GetSelectedPolygons() => new CompactList<Polygon>();

	IReadOnlyList<ComplexPolygon> GetSelectedComplexPolygons() => new CompactList<ComplexPolygon>();
}
