/*
 * Declares a mesh collection with two spatial indexes, one over int indices and one over
 * FeatureSegmentSubset, plus a two-value edge mode.
 */
using Geospatial.DataStructures;
using Geospatial.Vectors.MeshTopology;
using Utility.Memory;

namespace Geospatial.Vectors
{
    public enum ConstrainedEdgeMode
    {
        UseFirstConstraining,
        UseLastConstraining,
    }
    public interface IMeshCollection: IVectorCollection<Mesh>
    {
        SpatialIndex<int> GetSpatialIndex();
        SpatialIndex<FeatureSegmentSubset> GetSegmentSpatialIndex();

    }
}
