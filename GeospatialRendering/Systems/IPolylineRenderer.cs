/*
 * Two render calls. One takes polylines from a model by index over candidate subsets, and the
 * other draws a list of segments; both use a symbology and return a bool.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Systems;

public interface IPolylineRenderer
{
	bool Render<T, K>(PlotRequest request, K model, Func<int, K, Polyline> getPolyline, IList<FeatureSegmentSubset> candidates, VectorSymbology symbology) where T : Polyline;
	bool Render(PlotRequest request, IReadOnlyList<Segment> segments, VectorSymbology symbology);
}
