/*
 * Rendering quality options; it has a single value, numbered 1.
 */
namespace GARNEMEX.Plotting.Core
{
    public enum RenderQuality
    {
        FAST_QUALITY = 1,
    }
}
