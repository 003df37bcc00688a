/*
 * Caches sliding meshes by each completed region's full hash, and quad transforms by a conceptual
 * mesh's region hash. Set records the current meshes, Recover puts matching ones back into an
 * array.
 */
using Geospatial.Vectors.MeshTopology;

namespace Geospatial.Vectors.Topology;

public class ConceptualMeshCache
{
    public Dictionary<int, SlidingMesh> RegionMeshHash = new();
    Dictionary<int, QuadTransformLaplacian> _quadCache = new();

    public int Recover(Topology topo, SlidingMesh[] meshes)
    {
        // An empty cache returns 0 at once and leaves meshes untouched; slots whose hash is
        // missing also stay as they were.
        if (RegionMeshHash.Count == 0)
            return 0;
        int counter = 0;
        for (int i = 0; i < topo.CompletedRegions.Count; i++)
        {
            var hash = topo.GetRegionFullHash(i);
            if (RegionMeshHash.TryGetValue(hash, out var m))
            {
                meshes[i] = m;
                counter++;
            }
        }
        return counter;
    }

    public void Set(Topology topo, SlidingMesh[] meshes)
    {
        // Set replaces the whole region cache; regions with equal hashes keep the last mesh. The
        // quad cache is never cleared here.
        RegionMeshHash.Clear();
        for (int i = 0; i < topo.CompletedRegions.Count; i++)
        {
            var hash = topo.GetRegionFullHash(i);
            var mesh = meshes[i];
            RegionMeshHash[hash] = mesh;
        }
    }

    public QuadTransformLaplacian TryGetQuadTransform(ConceptualMesh cm, int regionIdx)
    {
        var hash = cm.HashRegion(regionIdx);
        if (_quadCache.TryGetValue(hash, out var qtl))
            return qtl;
        return null;
    }

    public void SetQuadTransform(ConceptualMesh cm, int regionIdx, QuadTransformLaplacian qtl)
    {
        var hash = cm.HashRegion(regionIdx);
        _quadCache[hash] = qtl;
    }
}
