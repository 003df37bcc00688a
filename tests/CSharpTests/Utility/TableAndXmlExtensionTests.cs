/*
 * Tests extension helpers for DataTable cells, XElement attributes, dictionaries, arrays, lists
 * and names. Typed cell reads fall back to a default when a cell holds DBNull. Attribute reads
 * fall back when the attribute is missing but throw when its text does not parse. The collection
 * helpers remove, dispose, filter and number entries.
 */
using System.Data;
using System.Xml.Linq;
using Utility.Extensions;

namespace CSharpTests.Utility;

public class TableAndXmlExtensionTests
{
	[Fact]
	public void TableCellsReadTypedWithDefaultsForEmptyCells()
	{
		var t = new DataTable();
		t.Columns.Add("Width", typeof(float));
		t.Columns.Add("Name", typeof(string));
		t.Columns.Add("Auto", typeof(bool));
		t.Rows.Add(2.5f, "Weir", true);
		t.Rows.Add(DBNull.Value, DBNull.Value, DBNull.Value);
		// Only the Name cell of the second row is filled; its Width and Auto cells stay DBNull.
		t.Write(1, 1, "Gate");

		Assert.Equal(2.5f, t.GetSingle(0, "Width", float.NaN));
		Assert.Equal(2.5, t.GetDouble(0, "Width"));
		Assert.True(t.GetBoolean(0, "Auto"));
		Assert.True(float.IsNaN(t.GetSingle(1, "Width", float.NaN)));
		// An empty float cell read as an integer gives back the -1 default.
		Assert.Equal(-1, t.GetInteger(1, "Width", -1));
		// An empty bool cell reads as false when no default is passed.
		Assert.False(t.GetBoolean(1, "Auto"));
		Assert.Equal("Gate", t.GetString(1, "Name", ""));
		// GetValue<int> turns 2.5 into 2; truncation and rounding to even both give 2 here.
		Assert.Equal(2, t.Rows[0].GetValue<int>("Width"));
	}

	[Fact]
	public void XmlAttributesParseOrFallBackOrThrow()
	{
		var el = XElement.Parse("<Hillshade On=\"true\" Azimuth=\"270.5\" ZFactor=\"abc\"/>");
		Assert.True(el.GetAttribute("On", false));
		Assert.Equal(270.5f, el.GetAttribute("Azimuth", 315f));
		// Zenith is missing, so the 45 default is returned.
		Assert.Equal(45f, el.GetAttribute("Zenith", 45f));
		// ZFactor is present but reads "abc", so the read throws instead of using the 3 default.
		Assert.Throws<FormatException>(() => el.GetAttribute("ZFactor", 3f));
	}

	[Fact]
	public void DictionaryEntriesRemovedByPredicateAndDisposed()
	{
		var d = new Dictionary<string, float> { ["a"] = 1f, ["b"] = float.NaN, ["c"] = -9999f };
		// NaN never equals itself, so it needs IsNaN; the NaN and -9999 entries match, making 2
		// removals.
		Assert.Equal(2, d.RemoveWhere(kvp => float.IsNaN(kvp.Value) || kvp.Value == -9999f));
		Assert.Equal(["a"], d.Keys);

		var ms = new MemoryStream();
		var files = new Dictionary<string, MemoryStream> { ["t"] = ms };
		// DisposeAll disposes each value, so the stream can no longer be read, and it also empties
		// the dictionary.
		files.DisposeAll();
		Assert.Empty(files);
		Assert.False(ms.CanRead);
	}

	[Fact]
	public void FilterKeepsMatchesAndMapsEachInputToItsPlace()
	{
		var kept = new[] { 5, -1, 7, -3 }.Filter(v => v > 0, out var map);
		Assert.Equal([5, 7], kept);
		// map gives each input's index in the kept array, or -1 where the input was dropped: 5
		// maps to 0 and 7 to 1.
		Assert.Equal([0, -1, 1, -1], map);
	}

	[Fact]
	public void ListsRemoveItemsAndTakePairs()
	{
		var files = new List<string> { "a", "b", "a", "c" };
		// Only the first "a" is removed, and "x", which is not in the list, is ignored.
		files.RemoveRange(new[] { "a", "c", "x" });
		Assert.Equal(new[] { "b", "a" }, files);

		var bands = new List<Tuple<int, DateTime>>();
		// The two-argument Add builds the Tuple itself.
		bands.Add(3, DateTime.MinValue);
		Assert.Equal(Tuple.Create(3, DateTime.MinValue), bands.Single());
	}

	[Fact]
	public void DuplicateNumberBumpsTheFinalCounterHoweverItIsWritten()
	{
		// The counter is found with or without a space and with a leading zero, and both forms end
		// as " (3)".
		Assert.Equal("Forest (3)", "Forest(2)".AssignNameADuplicateNumber());
		Assert.Equal("Forest (3)", "Forest (02)".AssignNameADuplicateNumber());
	}
}
