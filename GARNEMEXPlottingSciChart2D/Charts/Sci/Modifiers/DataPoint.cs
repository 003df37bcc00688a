/*
 * A plain record of a point's index and its X and Y values.
 */
namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers;

internal class DataPoint
{
    public int Index { get; internal set; }
    public double XValue { get; internal set; }
    public double YValue { get; internal set; }
}
