/*
 * Lists pixel channel orders and options for transforming velocity values.
 */
namespace Geospatial.Rasters
{
    public enum PixelFormat
    {
        RGB,
        RGBA,
        ARGB
    }

    public enum VelocityTransformOptions
    {
        PreserveValues,
        PreserveMagnitude,
        Scale
    }
}
