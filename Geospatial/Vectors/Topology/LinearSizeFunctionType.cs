/*
 * Exposes the runtime Type of LinearSizeFunction through a static property.
 */
using Utility.DataStructures;
using Utility.Geometry;
using Utility.Systems;

namespace Geospatial.Vectors.Topology;

public static class LinearSizeFunctionType
{
    public static Type Type => typeof(LinearSizeFunction);
}
