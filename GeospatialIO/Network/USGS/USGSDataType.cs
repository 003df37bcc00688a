/*
 * USGS product kinds; Unknown, the first member, is the default value.
 */
namespace Geospatial.IO.Network.USGS
{
    public enum USGSDataType
    {
        Unknown,
        ElevationModel,
        TopoMap
    }
}
