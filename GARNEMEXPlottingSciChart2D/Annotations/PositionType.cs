/*
 * Declares four position kinds: Absolute, Relative, RelativeX and RelativeY.
 */
namespace GARNEMEX.Plotting.SciChart2D.Annotations
{
    public enum PositionType
    {
        Absolute,
        Relative,
        RelativeX,
        RelativeY
    }
}
