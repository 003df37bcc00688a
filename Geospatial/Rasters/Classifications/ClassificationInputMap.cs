/*
 * Declares a class with only an empty parameterless constructor.
 */
namespace Geospatial.Rasters.Classifications;

public class ClassificationInputMap
{
    public ClassificationInputMap()
    {

    }   
}
