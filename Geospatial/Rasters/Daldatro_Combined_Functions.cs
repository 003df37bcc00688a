/*
 * Pyramid count with a settable selection ratio, and a settable float modifier value.
 */
namespace Geospatial.Rasters
{
    public interface IPyramidLevel
    {
        int PyramidCount { get; }
        float PyramidSelectionRatio { get; set; }

    }
    public interface IRasterMod
    {
        float Value { get; set; }

    }
}
