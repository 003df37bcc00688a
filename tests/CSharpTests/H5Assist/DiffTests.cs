/*
 * Tests H5Diff.Diff on two files written by the same loop, which differ in one float, one group
 * attribute and one dataset held by each file alone. It checks the returned difference count and
 * the progress messages, and that a path plus a tolerance narrow the comparison.
 */
using H5Assist.Differences;
using H5Assist.VB;
using Utility.Progress;

namespace CSharpTests.H5Assist;

public class DiffTests
{
    [Fact]
    public void DiffReportsEachKindOfDifference()
    {
        using var tmp = new TempH5();
        string a = tmp.File("a.h5"), b = tmp.File("b.h5");
        foreach (var (f, v, title) in new[] { (a, 1.0f, "base"), (b, 1.05f, "new") })
        {
            using var w = new H5Writer(f);
            w.WriteArray("G/Same", new[] { 1, 2, 3 });
            w.WriteArray("G/Values", new[] { 0f, v });
            w.WriteAttribute("G", "Title", title);
            w.WriteArray(f == a ? "G/OnlyBase" : "G/OnlyNew", new[] { 1 });
        }
        var messages = new List<string>();
        var prog = new ProgressReporter();
        prog.MessageReported += (s, m) => messages.Add(m.EvaluatedMessage);

        // G/Same matches in both files, so the four differences are Values, Title, OnlyBase and
        // OnlyNew.
        Assert.Equal(4, H5Diff.Diff(a, b, prog, new List<string>()));
        Assert.Contains(messages, m => m.Contains("G/Values") && m.Contains("1 of 2"));
        Assert.Contains(messages, m => m.Contains("'Title'"));
        Assert.Contains(messages, m => m.Contains("G/OnlyBase: only in the base file"));

        // With G/Values named, only that dataset is compared, and the 0.05 gap lies within the 0.1
        // tolerance, so nothing is counted.
        Assert.Equal(0, H5Diff.Diff(a, b, prog, new List<string> { "-d", "0.1", "G/Values" }));
        Assert.Equal(0, H5Diff.Diff(a, a, prog, new List<string>()));
    }
}
