/*
 * Orientation that decides whether a Contextual shared axis counts as vertical when charts are
 * grouped.
 */
namespace GARNEMEX.Plotting.Core.Charts
{
    public enum ChartDirectionality
    {
        Horizontal,
        Vertical
    }
}
