/*
 * Lets an object expose an Extent through a single read-only property.
 */
namespace Geospatial.Vectors
{
    public interface IExtent
    {
        Extent Extent { get; }
    }
}
