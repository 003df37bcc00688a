using Utility.Geometry;
#if NET9_0
#endif
using Utility.Systems;

namespace Geospatial.Vectors.Topology;

public static class PatchTypes
{
    public static Type Type => typeof(PatchType);
}
