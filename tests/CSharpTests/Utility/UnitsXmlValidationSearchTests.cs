/*
 * Covers unit conversion and parsing, date axis ticks, attribute-driven XML serialization,
 * expected-ancestor checks, a press-and-hold gesture, validation attributes at warning or error
 * level, and a ranked text search. Each test drives one helper with small fixed inputs and checks
 * the exact result.
 */
using System.ComponentModel.DataAnnotations;
using System.Xml.Linq;
using Utility.Search;
using Utility.Serialization.XML;
using Utility.Systems;
using Utility.Systems.Gestures;
using Utility.Units;
using Utility.Validation;

namespace CSharpTests.Utility;

public class UnitsXmlValidationSearchTests
{
	[Fact]
	public void UnitsConvertThroughTheirBaseAndParseFromText()
	{
		// 10 feet at 0.3048 m each give 3.048 m, and 1 inch an hour gives 25.4 mm an hour.
		Assert.Equal(3.048, Length.Feet.ConvertTo(Length.Meters, 10), 9);
		Assert.Equal(25.4, PeriodAveragePrecipitation.InchesPerHour.ConvertTo(PeriodAveragePrecipitation.MillimeterPerHour, 1), 9);
		Assert.Same(Velocity.FeetPerSecond, Velocity.TryParse("feet/second"));
		// Parsing ignores case and surrounding spaces, but a unit has to belong to the named type:
		// "ft" under Velocity gives null.
		Assert.Same(Length.Feet, BaseUnitType.TryParseUnitType("length", " FT "));
		Assert.Null(BaseUnitType.TryParseUnitType("Velocity", "ft"));
		Assert.Equal(TimeSpan.FromHours(6), Time.Hours.ToTimespan(6));
	}

	[Fact]
	public void PressureAndMonthAxesConvertAcrossTheirBase()
	{
		// 760 mmHg is about 1013.25 mbar, checked here to the nearest whole number.
		Assert.Equal(1013, AirPressure.MillimeterMercury.ConvertTo(AirPressure.MilliBars, 760), 0);

		// The first major tick is expected on the first of the month before the range start, not
		// on the start itself.
		Time.DateAxis(new DateTime(2020, 12, 15), new DateTime(2021, 12, 15), 6, true, out var major, out _, out _);
		Assert.Equal(new DateTime(2020, 11, 1), major[0]);
	}

	public enum Shade { Light, Dark }

	public class Style
	{
		[XmlTag("Name")] public string Name { get; set; }
		/// <summary>
		/// Visible defaults to true both in code and in its tag, so a true value is left out of the
		/// XML.
		/// </summary>
		[XmlTag("Visible", DefaultValue = true)] public bool Visible { get; set; } = true;
		[XmlTag("Shade", DefaultValue = Shade.Light)] public Shade Shade { get; set; }
	}

	[Fact]
	public void XmlTagsRoundTripAndDefaultsAreLeftOut()
	{
		var el = new XElement("Style");
		XMLParser.Serialize(new Style { Name = "Depth", Shade = Shade.Dark }, el);
		// Visible still holds its default, so no attribute is written for it.
		Assert.Null(el.Attribute("Visible"));

		// ElementCaseInsensitive finds the Style child through the upper-case name.
		var back = XMLParser.Parse<Style>(new XElement("Root", el).ElementCaseInsensitive("STYLE"));
		Assert.Equal(("Depth", true, Shade.Dark), (back.Name, back.Visible, back.Shade));

		el.SetAttributeValue("Shade", "Purple");
		// An enum text that matches no member leaves Shade at Light instead of throwing.
		Assert.Equal(Shade.Light, XMLParser.Parse<Style>(el).Shade);
	}

	/// <summary>
	/// Each attribute names an ancestor and its position in the list passed to Validate: Layer at 0
	/// and Map at 1.
	/// </summary>
	[XmlNodeExpectedAncestor("Layer", 0)]
	[XmlNodeExpectedAncestor("Map", 1)]
	public class LayerStyle { }

	[Fact]
	public void EveryExpectedAncestorIsChecked()
	{
		var layer = new XElement("Layer");
		Assert.True(XmlNodeExpectedAncestorAttribute.Validate(new LayerStyle(), [layer, new XElement("Map")]));
		// The wrong element at position 1 fails validation even though position 0 matches.
		Assert.False(XmlNodeExpectedAncestorAttribute.Validate(new LayerStyle(), [layer, new XElement("Legend")]));
	}

	[Fact]
	public async Task AnInterjectedQuickPressEndsAsAHoldNotAClick()
	{
		var gesture = new DoubleInteractionGesture(300);
		var start = gesture.InteractionStart().AsTask();
		// A second press during the first interaction is accepted as an interjection. The
		// interaction then completes as HoldEnd, and the first start resolves to Ignore, so no
		// click is reported.
		Assert.Equal(GestureResult.InterjectionSucceeded, gesture.InteractionInterjection());

		Assert.Equal(GestureResult.HoldEnd, await gesture.InteractionCompleted());
		Assert.Equal(GestureResult.Ignore, await start);
	}

	[Fact]
	public void ValidationGivesWarningsForRecommendedAndErrorsForPlainAttributes()
	{
		// RecommendedBounds gives a single warning for 11, outside 0..10, and nothing for 5; the
		// plain Range attribute gives an error for -1.
		var warn = ValidationHelpers.EvaluateValidationAttribute(11.0, new RecommendedBoundsAttribute(0, 10), new object());
		Assert.Equal(ValidationErrorLevel.Warn, Assert.Single(warn).ErrorLevel);
		Assert.Empty(ValidationHelpers.EvaluateValidationAttribute(5.0, new RecommendedBoundsAttribute(0, 10), new object()));
		var err = ValidationHelpers.EvaluateValidationAttribute(-1, new RangeAttribute(0, 3), new object());
		Assert.Equal(ValidationErrorLevel.Error, Assert.Single(err).ErrorLevel);
	}

	[Fact]
	public async Task SearchRanksTitleMatchesAboveSubheadingMatches()
	{
		var engine = new SearchEngine<int>();
		engine.Add("Terrain", "elevation data", 1);
		engine.Add("Land Cover", "terrain roughness", 2);
		engine.Add("Wind", "", 3);

		// "terrain" matches item 1 in its title and item 2 only in its subheading, and item 3 not
		// at all, so the expected order is 1 then 2.
		var results = (await engine.Search("terrain")).ToList();

		Assert.Equal([1, 2], results.Select(r => ((SearchResult<int>)r).Item.Payload));
		// An empty query returns no results.
		Assert.Empty(await engine.Search(""));
	}
}
