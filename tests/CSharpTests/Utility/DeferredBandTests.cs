/*
 * Tests of deferred bands and related helpers. MultiBandRaster and AccumulatedRaster run each
 * lazily given band once and then reuse it. Translator maps a 2D array cell by cell, and
 * AttributeHelpers finds members that carry an attribute, filtered by value type.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility.DataStructures;
using Utility.Units;

namespace CSharpTests.Utility;

public class DeferredBandTests
{
	/// <summary>
	/// The grid holds four cells per band, the length every band below must have.
	/// </summary>
	private static readonly RasterDefinition Grid = new RasterDefinition(new Point(0, 20), 10, 2, 2);

	[Fact]
	public void MultiBandRaster_reads_a_deferred_band_once_and_checks_given_ones()
	{
		int runs = 0;
		var deferred = new Any<float[]>(() => { runs++; return new float[] { 1, 2, 3, 4 }; });
		// A plain float[] converts to Any<float[]> and counts as already evaluated.
		var raster = new MultiBandRaster<float>(Grid, new List<Any<float[]>> { deferred, new float[] { 5, 6, 7, 8 } });
		Assert.Equal(0, runs);

		float[] band = null;
		raster.GetBand(0, ref band);
		raster.GetBand(0, ref band);
		Assert.Equal(new float[] { 1, 2, 3, 4 }, band);
		// Two reads ran the factory only once, so the band is kept after the first read.
		Assert.Equal(1, runs);
		// A band given as an array is evaluated already, so its wrong length is caught at once.
		Assert.Throws<ArgumentException>(() => new MultiBandRaster<float>(Grid, new List<Any<float[]>> { new float[3] }));
	}

	[Fact]
	public void PeriodCumulativeData_turns_each_band_into_rates_once()
	{
		var t0 = new DateTime(2020, 1, 1);
		int reads = 0;
		var perCum = new List<Any<float[]>>
		{
			new float[4],
			new Any<float[]>(() => { reads++; return new float[] { 12, 6, -9999, 0 }; }),
		};
		var acc = AccumulatedRaster.FromPeriodCumulativeData(Grid, new[] { t0, t0.AddHours(6) }, perCum, Time.Hours);

		float[] rates = null;
		acc.GetProfile(1, ref rates);
		acc.GetProfile(1, ref rates);
		// Band 1 is a 6-hour total: 12 / 6 = 2 and 6 / 6 = 1 per hour, -9999 stays no-data and 0
		// stays 0.
		Assert.Equal(new float[] { 2, 1, -9999, 0 }, rates);
		Assert.Equal(1, reads);
		acc.GetProfile(0, ref rates);
		// Profile 0, the first time, comes back as no-data in every cell.
		Assert.All(rates, v => Assert.Equal(-9999f, v));
	}

	[Fact]
	public void Translator_maps_a_two_dimensional_array_cell_by_cell()
	{
		var bands = new float[,] { { 1, 2, 3 }, { 4, 5, 6 } };
		double[,] result = null;
		new Translator<float, double>(v => v * 10).Translate(bands, ref result);
		Assert.Equal(new double[,] { { 10, 20, 30 }, { 40, 50, 60 } }, result);
	}
}

public class AttributeHelperTests
{
	private class Option : Attribute { }
	private class Layer
	{
		[Option] public bool Shaded { get; set; }
		[Option] public DayOfWeek Day { get; set; }
		[Option] public string Label { get; set; }
		public bool Plain { get; set; }
		[Option] public bool Field;
	}

	[Fact]
	public void Members_with_the_attribute_are_kept_by_value_type()
	{
		// Label has the attribute but is a string, and Plain lacks it, so both drop out. Day
		// passes as an enum, and Field shows that fields are searched as well as properties.
		var names = global::Utility.Attributes.AttributeHelpers
			.GetMembersWithAttribute(typeof(Layer), typeof(Option), true, typeof(bool), typeof(Enum))
			.Select(m => m.Name).OrderBy(n => n);
		Assert.Equal(new[] { "Day", "Field", "Shaded" }, names);
	}
}
