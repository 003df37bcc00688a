/*
 * Draws one topology from a list, picked by the current profile index, so each profile shows its
 * own band. A render layer for each topology is built the first time its profile is drawn. It is
 * then cached in a list whose slots line up with the topologies. Any profile change bumps the
 * render state so the layer redraws. The hit-test and select methods return null or false, and the
 * spatial version context is the first topology.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.Vectors.Topology;
using Utility;
using Utility.Logging;

namespace Geospatial.Rendering.Layers;

public class BandedTopologyRenderLayer : RenderLayer, IBandedRenderLayer
{
    public ProfileState ProfileState { get; }
    public int Count => ProfileState.ProfileCount;
    public VectorSymbology VectorSymbology { get; set; } 
    public SelectedSet SelectedSet { get; } = new();

    private List<Topology> _topos;
    /// <summary>
    /// The reported extent comes from the first topology alone; the other topologies are not
    /// consulted.
    /// </summary>
    public override Extent ValidExtent => _topos.First().Extent; 
    List<TopologyRenderLayer> _renderLayers;

    public BandedTopologyRenderLayer(IList<Topology> topos)
    {
        _topos = topos.ToList();
        // One null slot per topology, so slot ii always pairs with _topos[ii] until its layer is
        // first needed.
        _renderLayers = topos.Select(t => (TopologyRenderLayer?) null).ToList();
        VectorSymbology = VectorSymbology.DefaultSymbology();
        // Profiles are named "0", "1", … one per topology, so the profile index doubles as the
        // topology index.
        ProfileState = new(Enumerable.Range(0, topos.Count).Select(ii => ii.ToString()).ToList());

        // Any profile switch increments the render state, which marks the current drawing as
        // stale.
        ProfileState.ProfileChanged   += ii => IncrementRenderState(); 
    }

    protected override bool RenderInternal(PlotRequest request, ref object? cache)
    {
        // A non-regular profile has no single topology behind it, so nothing is drawn.
        if (!ProfileState.IsRegularProfile)
            return false;

        int ii = ProfileState.CurrentProfileIndex;

        var topo = _topos[ii];
        var cur = _renderLayers[ii];

        if (cur == null)
        {
            // Builds the layer through LazyThreadsafe, with the cache list passed in, then stores
            // it back so later renders reuse it.
            LazyThreadsafe<TopologyRenderLayer>.AllocateOnce(ref cur, _renderLayers, () => new TopologyRenderLayer(topo));
            _renderLayers[ii] = cur!;
        }

        // Covers the case where allocation still left no layer.
        if (cur == null)
            return false; 

        return cur.Render(request, ref cache);
    }

    #region vector related operations
    public IList<object>? GetHitTestVectors(HitTestArgs args, out int _hitTestedIdx)
    {
        _hitTestedIdx = -1;
        return null;
    }
    public IList<object>? GetSelectedVectors() { return null; }

    #region selection methods
    public ISpatialVersion? GetSpatialVersionContext() => _topos.FirstOrDefault(); 
    public bool Select(Extent selectExt, SelectMode mode) { return false; }
    public bool Select(Polyline lineIntersection, SelectMode mode) { return false; }
    public bool Select(HitTestArgs selectArgs, SelectMode mode) { return false; }
    #endregion
    #endregion 

}
