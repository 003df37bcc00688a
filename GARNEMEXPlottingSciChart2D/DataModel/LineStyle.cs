/*
 * Three line styles with explicit values 0 to 2, Normal being 0.
 */
namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    public enum LineStyle
    {
        Normal = 0,
        LargeDashes = 1,
        SmallDashes = 2
    }
}
