/*
 * Provides shared projection instances: WGS84 by EPSG code 4326, and an Albers equal-area
 * projection for North America.
 */
#nullable enable

namespace Geospatial.GDALAssist;

public static class WellKnownProjections
{
    public static readonly Projection WGS84 = new EPSGProjection(4326);
    public static readonly Projection AlbersNorthAmerica = new Proj4Projection("+proj=aea +lat_0=23 +lat_1=29.5 +lat_2=42.5 +lon_0=-96");
}
