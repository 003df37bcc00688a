/*
 * Checks TIN profiles, polygon and triangle rasterizing, station-elevation profile copying and
 * extrapolation, and the SurfaceRasterizer types from two namespaces. The TIN and triangle tests
 * use the plane z = x + 2y, so each interpolated value has a closed form to check against.
 */
using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.Vectors.Rasterizers;

namespace CSharpTests.Geospatial;

public class ProfileAndRasterizeTests
{
	private static Polygon Square(double min, double max) =>
		new Polygon(new[] { new Point(min, min), new Point(max, min), new Point(max, max), new Point(min, max) });

	[Fact]
	public void TinProfileAlongALineFollowsThePlane()
	{
		// z = x + 2y; the cut runs along y = 5 from x = 1 to x = 9.
		var corners = new[] { new Point(0, 0), new Point(10, 0), new Point(10, 10), new Point(0, 10) };
		// The corner heights are 0, 10, 30 and 20.
		var perimeter = new Polygon(corners, corners.Select(p => p.X + 2 * p.Y).ToList());
		// Both mass points lie on the plane (3 + 14 = 17, 6 + 4 = 10), so the whole TIN is that
		// plane.
		var mass = new PointCollection(new[] { new Point(3, 7), new Point(6, 2) }, new[] { 17.0, 10.0 });
		Tin tin = new DelaunayTinFactory().ComputeTIN(perimeter, null, mass);

		var line = new Polyline(new[] { new Point(1, 5), new Point(9, 5) });
		var profiles = new StationElevationProfile[1];
		tin.ComputeProfiles(new List<Polyline> { line }, profiles);

		var profile = profiles[0];
		Assert.True(profile.Count >= 2);
		// Stations count from (1, 5), so station s is at x = 1 + s, y = 5, and the value is 1 + s
		// + 10; the line's length is 8.
		Assert.Equal(0, profile.Stations[0], 6);
		Assert.Equal(8, profile.Stations[profile.Count - 1], 6);
		for (int i = 0; i < profile.Count; i++)
			Assert.Equal(1 + profile.Stations[i] + 10, profile.Values[i], 6);
	}

	[Fact]
	public void PolygonRasterizerTakesCentresInsideAndEdgesWhenPartial()
	{
		var raster = new RasterDefinition(new Extent(0, 10, 0, 10), 1.0);
		var rasterizer = new PolygonRasterizer(raster);
		var square = Square(2, 5);

		var inside = new HashSet<int>();
		rasterizer.Rasterize(square, i => inside.Add(i));
		// The cells with centres 2.5, 3.5 and 4.5 in each axis lie inside the square, which makes
		// 3 × 3 cells.
		Assert.Equal(9, inside.Count);
		Assert.Contains(raster.CellIndex(new Point(3.5, 3.5)), inside);

		// The partial pass adds the cells the polygon's edges run through.
		var partial = new HashSet<int>();
		rasterizer.RasterizePartialPixel(square, i => partial.Add(i));
		Assert.Superset(inside, partial);
		// The edge x = 5 runs along the left side of the cell centred at 5.5, so the partial pass
		// adds that cell. The cell at 7.5 touches no edge.
		Assert.Contains(raster.CellIndex(new Point(5.5, 3.5)), partial);
		Assert.DoesNotContain(raster.CellIndex(new Point(7.5, 3.5)), partial);
	}

	[Fact]
	public void StationProfileCopiesInRangePointsAndExtrapolatesAlongTheEndSegments()
	{
		var profile = new StationElevationProfile();
		profile.Add(0, 10);
		profile.Add(10, 20);
		profile.Add(20, 0);

		var copy = new StationElevationProfile();
		// The ends are interpolated: station 4 gives 10 + 0.4 × 10 = 14 and station 15 gives 20 -
		// 0.5 × 20 = 10. The interior vertex at 10 is copied.
		Assert.True(profile.CopyRange(4, 15, copy));
		Assert.Equal(new[] { 4d, 10, 15 }, copy.Stations);
		Assert.Equal(new[] { 14d, 20, 10 }, copy.Values);

		// Both ends fall on the first segment.
		var inner = new StationElevationProfile();
		profile.CopyRange(2, 8, inner);
		Assert.Equal(new[] { 2d, 8 }, inner.Stations);

		profile.ExtrapolationBehavior = ExtrapolationBehavior.ExtrapolateNearestSegment;
		// The first segment rises 1 per station, so -5 gives 5. The last falls 2 per station, so
		// 25 gives -10.
		Assert.Equal(5, profile.Sample(-5), 9);
		Assert.Equal(-10, profile.Sample(25), 9);
	}

	[Fact]
	public void TriangleRasterizesTheSameCellsInEitherWinding()
	{
		// z = x + 2y.
		var raster = new RasterDefinition(new Extent(0, 10, 0, 10), 1.0);
		var a = new Point3D(0, 0, 0);
		// Each z lies on the plane: 10 + 0 = 10 and 0 + 20 = 20.
		var b = new Point3D(10, 0, 10);
		var c = new Point3D(0, 10, 20);
		var ccw = new Dictionary<int, double>();
		var cw = new Dictionary<int, double>();
		Triangle.RasterizeZ(raster, a, b, c, (i, z) => ccw[i] = z);
		// The same triangle is passed again with clockwise winding.
		Triangle.RasterizeZ(raster, a, c, b, (i, z) => cw[i] = z);

		Assert.NotEmpty(ccw);
		Assert.Equal(ccw.Keys.Order(), cw.Keys.Order());
		foreach (var (i, z) in cw)
			Assert.Equal(raster.CellCenter(i).X + 2 * raster.CellCenter(i).Y, z, 6);
	}

	[Fact]
	public void SurfaceRasterizerAllocatesItsBufferAndReplacesEarlierValues()
	{
		var raster = new RasterDefinition(new Extent(0, 2, 0, 1), 1.0);
		// Both points sit at cell centres of the 2 x 1 grid.
		var surface = new SurfaceRasterizer(raster, new[] { new Point(0.5, 0.5), new Point(1.5, 0.5) });
		double[] buffer = null;
		// buffer is null, so Rasterize allocates it through ref.
		surface.Rasterize(new[] { 1.0, 3.0 }, ref buffer);
		var first = buffer.ToArray();
		Assert.InRange(first[0], 1, 1.001);

		surface.Rasterize(new[] { 1.0, 3.0 }, ref buffer);
		// A second pass over the filled buffer gives the same values, so earlier values are
		// replaced, not added to.
		Assert.Equal(first, buffer);
	}

	[Fact]
	public void SurfaceRasterizerGivesNoDataWhenAHeightIsNoData()
	{
		var raster = new RasterDefinition(new Extent(0, 2, 0, 1), 1.0);
		var points = new[] { new Point(0.5, 0.5), new Point(1.5, 0.5) };
		double[] buffer = null;
		// This is a separate SurfaceRasterizer type from the one imported from
		// Vectors.Rasterizers.
		var surface = new global::Geospatial.Rasterizers.SurfaceRasterizer(raster, points);
		surface.Rasterize(new[] { 1.0, 3.0 }, ref buffer);
		surface.Rasterize(new[] { 1.0, -9999.0 }, ref buffer);
		// One no-data height makes both cells no-data, even the cell at the valid point.
		Assert.Equal(new[] { -9999.0, -9999.0 }, buffer);

		var vectorSurface = new SurfaceRasterizer(raster, points);
		vectorSurface.Rasterize(new[] { 1.0, 3.0 }, ref buffer);
		vectorSurface.Rasterize(new[] { -9999.0, 3.0 }, ref buffer);
		// The vector type behaves the same way when the no-data height is on the first point.
		Assert.Equal(new[] { -9999.0, -9999.0 }, buffer);
	}
}
