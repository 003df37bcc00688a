/*
 * Whether a legend is shown inside or outside, or hidden.
 */
namespace GARNEMEX.Plotting.Core
{
    public enum LegendVisibility
    {
        Internal = 0,
        External = 1,
        Invisible = 2,
    }
}
