/*
 * Builds one 4 x 4 land-cover grid with a road polygon over it and checks how the polygon
 * overrides the class raster in point samples, class fractions and class sets. It then checks that
 * a ParameterResampler turns class names into values, lets a polygon parameter set replace them
 * locally, and leaves road cells as no-data. Each test calls LandCover, so each starts from a
 * fresh resampler.
 */
using Geospatial.Rasters;
using Geospatial.Rasters.Classifications;
using Geospatial.Vectors;

namespace CSharpTests.Geospatial;

public class LandCoverTests
{
	// A 4 x 4 land-cover grid on (0..4, 0..4): class 1 on the left half, class 2 on the right,
	// and a priority polygon over the first column that sets class 3.
	static ClassificationResampler LandCover()
	{
		var def = new RasterDefinition(new Extent(0, 4, 0, 4), 4, 4);
		var ids = new int[16];
		// i % 4 is the column of a row-major 4-wide array, so columns 0 and 1 get class 1 and
		// columns 2 and 3 get class 2 in every row.
		for (int i = 0; i < 16; i++) ids[i] = i % 4 < 2 ? 1 : 2;
		var classes = new Classification(new Dictionary<int, string> { [1] = "Grass", [2] = "Forest", [3] = "Road" });
		// The x range 0..1 covers exactly column 0, which is four of the sixteen cells.
		var road = Polygon.FromExtent(new Extent(0, 1, 0, 4));
		return new ClassificationResampler(new MemoryRaster<int>(def, ids), new[] { Tuple.Create(road, 3) }, classes);
	}

	[Fact]
	public void PolygonsOverrideTheClassRaster()
	{
		var lc = LandCover();

		Assert.Equal(3, lc.SamplePoint(new Point(0.5, 2.5)));
		Assert.Equal(1, lc.SamplePoint(new Point(1.5, 2.5)));
		Assert.Equal(new[] { 3, 2 }, lc.SamplePoints(new[] { new Point(0.5, 0.5), new Point(3.5, 0.5) }));
		Assert.Equal("Road", lc.Classifier.GetName(3));

		// The road takes column 0, 4/16 = 0.25. Class 1 keeps only column 1, also 0.25, and forest
		// keeps columns 2 and 3, 0.5.
		var fractions = lc.SampleClassifications(new Extent(0, 4, 0, 4));
		Assert.Equal(0.25, fractions[3], 2);
		Assert.Equal(0.25, fractions[1], 2);
		Assert.Equal(0.5, fractions[2], 2);
		Assert.Equal(new HashSet<int> { 1, 2, 3 }, lc.UniqueClassifications(new Extent(0, 4, 0, 4)));
	}

	[Fact]
	public void ParameterRasterTakesBaseValuesAndPolygonOverrides()
	{
		var lc = LandCover();
		var n = new Parameter("ManningsN");
		n.AddOverride("Grass", 0.035f);
		n.AddOverride("Forest", 0.1f);
		n.AddOverride("Road", -9999f);
		var forestOverride = new Parameter("ManningsN");
		forestOverride.AddOverride("Forest", 0.2f);
		var east = Polygon.FromExtent(new Extent(3, 4, 0, 4));
		// The east polygon x 3..4 covers only column 3, so only forest there becomes 0.2.
		var pr = new ParameterResampler(lc, new ParameterSet(new[] { n }), new List<ParameterizedPolygon> { new(east, new ParameterSet(new[] { forestOverride })) });

		// Road has only a no-data value, which is stripped, so road cells stay no-data.
		var pts = pr.SamplePoints(new[] { new Point(0.5, 0.5), new Point(1.5, 0.5), new Point(2.5, 0.5), new Point(3.5, 0.5) }, 0);
		// The columns give road -9999, grass 0.035, forest 0.1 outside the east polygon and forest
		// 0.2 inside it.
		Assert.Equal(new[] { -9999f, 0.035f, 0.1f, 0.2f }, pts);

		float[] grid = null;
		// grid is null and Resample allocates it through ref. Classes depend only on the column,
		// so the first four cells match the point samples.
		pr.Resample(new ResampleArgs(new RasterDefinition(new Extent(0, 4, 0, 4), 4, 4)), 0, ref grid);
		Assert.Equal(new[] { -9999f, 0.035f, 0.1f, 0.2f }, grid.Take(4));

		Assert.True(pr.SamplePolygon(Polygon.FromExtent(new Extent(1, 4, 0, 4)), 1200, out var fractions, out var mean));
		// Columns 1, 2 and 3 are grass, forest and east forest, so grass is 1/3 of the polygon and
		// the mean is the average of the three values.
		Assert.Equal(1 / 3f, fractions[1], 2);
		Assert.Equal((0.035f + 0.1f + 0.2f) / 3, mean[0], 3);
	}
}
