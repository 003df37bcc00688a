/*
 * Names the three chart dimensions X, Y and Z, valued 0 to 2.
 */
namespace GARNEMEX.Plotting.Core
{
    public enum Axis
    {
        X = 0,
        Y = 1,
        Z = 2,
    }
}
