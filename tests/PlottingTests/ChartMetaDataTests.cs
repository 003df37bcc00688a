/*
 * Checks that chart metadata keeps values in insertion order, replaces a value by index, returns
 * null past the end, and raises CollectionChanged with itself as the sender.
 */
using System.Collections.Specialized;
using GARNEMEX.Plotting.Core.DataModel.MetaData;

namespace PlottingTests;

public class ChartMetaDataTests
{
    [Fact]
    public void KeepsValuesInOrderAndRelaysChangesAsItself()
    {
        var metaData = new ChartMetaData<string>("a", "b");
        object sender = null;
        metaData.CollectionChanged += (s, e) => sender = s;

        metaData.Add("c", "d", "e");
        metaData.SetValue("B", 1);
        // Index 9 lies beyond the five values, so this call changes nothing and Count stays 5.
        metaData.SetValue("ignored", 9);

        Assert.Same(metaData, sender);
        Assert.Equal(5, metaData.Count);
        Assert.Equal(new object[] { "a", "B", "c", "d", "e" }, Enumerable.Range(0, 5).Select(metaData.GetValue));
        Assert.Null(metaData.GetValue(5));
    }
}
