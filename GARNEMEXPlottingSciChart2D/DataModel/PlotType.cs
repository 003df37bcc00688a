/*
 * Five plot types with explicit values 0 to 4, None being 4.
 */
namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public enum PlotType
    {
        Scatter = 0,
        Line = 1,
        Area = 2,
        Column = 3,
        None = 4
    }
}
