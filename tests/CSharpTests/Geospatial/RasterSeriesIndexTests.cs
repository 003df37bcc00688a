using Geospatial;
using Geospatial.DataStructures;
using Geospatial.PairedData;
using Geospatial.Rasters;
using Geospatial.Transformers;
using Geospatial.Vectors;
using Geospatial.VelocityFields;

namespace CSharpTests.Geospatial;

public class RasterSeriesIndexTests
{
	[Fact]
	public void ResampleAFunctionOntoAGrid()
	{
		// 4 x 4 cells of size 1 over (0..4, 0..4); each cell gets x + y at its centre.
		var raster = new RasterDefinition(new Extent(0, 4, 0, 4), 1.0);
		var surface = new FunctionalResampler<float>(new Extent(0, 4, 0, 4), -9999f, p => (float)(p.X + p.Y));
		float[] data = null;
		surface.Resample(new ResampleArgs(raster), ref data);

		Assert.Equal(16, data.Length);
		// Row 0 is the top row (y centre 3.5); column 2 has x centre 2.5.
		Assert.Equal(6f, data[raster.CellIndex(0, 2)], 5);
	}

	[Fact]
	public void HillshadeDarkensTheSlopeFacingAwayFromTheSun()
	{
		var raster = new RasterDefinition(new Extent(0, 5, 0, 5), 1.0);
		var flat = new float[25];
		var tilted = new float[25];
		for (int r = 0; r < 5; r++)
			for (int c = 0; c < 5; c++)
				tilted[r * 5 + c] = -c; // falls to the east, so it faces an eastern sun
		var shadeFlat = new int[25];
		var shadeEast = new int[25];
		var shadeWest = new int[25];
		HillshadeOperations.ComputeHillShade(raster, flat, 255, 45, 90, 1, shadeFlat);
		HillshadeOperations.ComputeHillShade(raster, tilted, 255, 45, 90, 1, shadeEast);
		HillshadeOperations.ComputeHillShade(raster, tilted, 255, 45, 270, 1, shadeWest);

		// The top byte is the opacity of a black shade: less on the lit slope, more in its lee.
		int centre = 2 * 5 + 2;
		uint Shade(int v) => (uint)v >> 24;
		Assert.True(Shade(shadeEast[centre]) < Shade(shadeFlat[centre]));
		Assert.True(Shade(shadeWest[centre]) > Shade(shadeFlat[centre]));
	}

	[Fact]
	public void FloodFillStopsAtARidge()
	{
		var raster = new RasterDefinition(new Extent(0, 5, 0, 5), 1.0);
		var ground = new float[25];
		for (int r = 0; r < 5; r++) ground[r * 5 + 2] = 10; // a wall down column 2
		var mask = new byte[25];
		FloodFillOperations.FloodFillOn(raster, ground, new Point(0.5, 2.5), (from, to) => to < 5, mask, 1);

		for (int r = 0; r < 5; r++)
		{
			Assert.Equal(1, mask[r * 5 + 0]);
			Assert.Equal(1, mask[r * 5 + 1]);
			Assert.Equal(0, mask[r * 5 + 2]);
			Assert.Equal(0, mask[r * 5 + 4]);
		}
	}

	[Fact]
	public void TimeSeriesInterpolatesBetweenSteps()
	{
		var t0 = new DateTime(2020, 1, 1);
		var ts = new TimeSeries(new[] { t0, t0.AddHours(1), t0.AddHours(2) }, new[] { 0.0, 10.0, 30.0 });
		Assert.Equal(5.0, ts.Sample(t0.AddMinutes(30)), 6);
		Assert.Equal(20.0, ts.Sample(t0.AddMinutes(90)), 6);
		Assert.Equal(-9999.0, ts.Sample(t0.AddHours(5)), 6);
	}

	[Fact]
	public void SpatialIndexAndQuadTreeFindNearbyItems()
	{
		var pts = new List<Point> { new(1, 1), new(9, 9), new(5, 5) };
		var index = new SpatialIndex<int>(new Extent(0, 10, 0, 10), 4096);
		index.AddRange(pts);
		Assert.Contains(2, index.GetElements(new Point(5.2, 4.9), 1.0));
		Assert.DoesNotContain(1, index.GetElements(new Point(5.2, 4.9), 1.0));

		var tree = new QuadTree<int>(0, 0, 10, 10);
		for (int i = 0; i < pts.Count; i++) tree.Insert(pts[i].X, pts[i].Y, i);
		Assert.Equal(1, tree.QueryRectangleValueCount(4, 4, 6, 6));
	}

	[Fact]
	public void SpatialIndexKeepsAKeyWhoseMoveIsRefused()
	{
		var index = new SpatialIndex<int>(new Extent(0, 10, 0, 10), 4);
		index.Add(new Point(1, 1), 7);
		Assert.False(index.TryMoveWithResize(new Point(1, 1), new Point(1000, 1000), 7));
		Assert.Contains(7, index.GetElements(new Point(1, 1)));
	}

	[Fact]
	public void PriorityQueueKeepsAValueEqualToTheLargest()
	{
		var queue = new PseudoPriorityQueue(new List<double> { 1, 2, 2 });
		Assert.Equal(2, queue.LastValidIndex);
		Assert.Equal(new[] { 1d, 2, 2 }, queue.Values.Take(3));
	}

	[Fact]
	public void HistogramCountsEveryTileByCellArea()
	{
		// Two 2 x 2 tiles of 10 m cells: the left tile holds 1, the right one 3.
		var world = new RasterDefinition(new Point(0, 20), 10, 2, 4);
		var tiles = new MemoryTileProvider(world, world.TiledRaster(2), 2);
		tiles.SetTile(0, 0, new float[] { 1, 1, 1, 1 });
		tiles.SetTile(0, 1, new float[] { 3, 3, 3, 3 });
		var fromTiles = Histogram.ComputeFrom(tiles, 2);
		Assert.Equal(new[] { 400.0, 400.0 }, fromTiles.BinArea);

		// Resampled at 10 m, each of the four cells adds 100 square metres.
		var surface = new FunctionalResampler<float>(new Extent(0, 20, 0, 20), -9999f, p => p.X < 10 ? 1f : 3f);
		var resampled = Histogram.ComputeFrom(surface, 10.0, 2);
		Assert.Equal(new[] { 200.0, 200.0 }, resampled.BinArea);
	}

	[Fact]
	public unsafe void SummedAreaTableWindowsAreCentredOnTheirRow()
	{
		// One column, rows 1, 2, 3 (then 1, no-data, 3), radius 1: the window of row y spans rows
		// y - 1 .. y + 1, edges repeated, and three padded columns.
		float[] rows = { 1, 2, 3 };
		float[] withGap = { 1, -9999, 3 };
		double[,] sat, satGap;
		int[,] invalid;
		fixed (float* p = rows) global::Geospatial.Rasters.Convolution.Convolution.SummedAreaTable(p, 1, 3, 1, out sat);
		fixed (float* p = withGap) global::Geospatial.Rasters.Convolution.Convolution.SummedAreaTable(p, 1, 3, 1, out satGap, out invalid);

		double Window(double[,] t, int y) => t[y + 3, 3] - t[y, 3] - t[y + 3, 0] + t[y, 0];
		Assert.Equal(new[] { 12.0, 18.0, 24.0 }, new[] { Window(sat, 0), Window(sat, 1), Window(sat, 2) });
		// Row 2's window holds no-data, 3 and 3 in each column.
		Assert.Equal(18.0, Window(satGap, 2));
		Assert.Equal(3, invalid[5, 3] - invalid[2, 3] - invalid[5, 0] + invalid[2, 0]);
	}
}

public class GaugeInterpolationTests
{
	[Fact]
	public void GaugesAreInterpolatedOntoTheGridAtEachTime()
	{
		// Two gauges, west (x = 0.5) and east (x = 3.5), on a 4 x 1 grid; nearest-gauge interpolation.
		var t0 = new DateTime(2021, 6, 1);
		var west = new TimeSeriesGauge(new TimeSeries(new[] { t0, t0.AddHours(1) }, new[] { 1.0, 3.0 }), new Point(0.5, 0.5));
		var east = new TimeSeriesGauge(new TimeSeries(new[] { t0, t0.AddHours(1) }, new[] { 10.0, 30.0 }), new Point(3.5, 0.5));
		var resampler = new global::Geospatial.Rasterizers.SimpleTimeSeriesResampler(new List<TimeSeriesGauge> { west, east }, new TakeNearestInterpolator());

		var raster = new RasterDefinition(new Extent(0, 4, 0, 1), 1.0);
		float[] data = null;
		resampler.Resample(new ResampleArgs(raster), t0.AddMinutes(30), ref data);

		Assert.Equal(2f, data[0], 4);   // west gauge half way from 1 to 3
		Assert.Equal(20f, data[3], 4);  // east gauge half way from 10 to 30
	}
}

public class LandCoverParameterTests
{
	[Fact]
	public void ManningsNFromLandCoverWithAPolygonOverride()
	{
		// Land cover: class 1 (Forest) for x < 2, class 2 (Water) beyond; a polygon marks cell
		// (0.5, 0.5) as Water too.
		var ext = new Extent(0, 4, 0, 1);
		var cover = new FunctionalResampler<int>(ext, 0, p => p.X < 2 ? 1 : 2);
		var classes = new global::Geospatial.Rasters.Classifications.Classification(new Dictionary<int, string> { { 1, "Forest" }, { 2, "Water" } });
		var overrides = new List<Tuple<Polygon, int>>
		{
			Tuple.Create(new Polygon(new[] { new Point(0, 0), new Point(1, 0), new Point(1, 1), new Point(0, 1) }), 2)
		};
		var landCover = new global::Geospatial.Rasters.Classifications.ClassificationResampler(cover, overrides, classes);
		var n = new global::Geospatial.Rasters.Classifications.Parameter("Manning's n", new Dictionary<string, float> { { "Forest", 0.1f }, { "Water", 0.03f } });
		var nRaster = new global::Geospatial.Rasters.Classifications.ParameterResampler(landCover, n);

		var raster = new RasterDefinition(ext, 1.0);
		float[] data = null;
		nRaster.Resample(new ResampleArgs(raster), 0, ref data);

		Assert.Equal(new[] { 0.03f, 0.1f, 0.03f, 0.03f }, data);
	}
}
