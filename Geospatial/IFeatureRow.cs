/*
 * Combines extent, spatial-version and data-hash contracts; freezing and thawing default to doing
 * nothing.
 */
using Geospatial.Vectors;
using Utility.Hashing;

namespace Geospatial;

public interface IFeatureRow : IExtent, ISpatialVersion, IDataHash
{
    void ISpatialVersion.FreezeOne() { }
    void ISpatialVersion.ThawOne() { }
}
