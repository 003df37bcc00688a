/*
 * Keeps a list of TINs, each wrapped in its own single-TIN MultiTinRenderLayer, and uses the
 * profile index to pick the one that renders and answers selection and hit tests. Vector symbology
 * and the edge, point and label flags are stored here. On change they are pushed to every child
 * layer, and AddTin copies them into each new child. Rebuild replaces ProfileState with one that
 * has a "TIN i" entry per TIN and carries over the current index. It then recomputes the extent as
 * the union of all TIN extents. Changing the profile index increments the render state, so the
 * newly chosen TIN is drawn.
 */
using Geospatial.Rendering.Layers.Attributes;
using Geospatial.Rendering.Layers.Selection;
using Geospatial.Vectors;
using Utility.Interfaces.Exceptions;
using Geospatial.Rasters;
using System.Buffers;
using Utility.Memory;
using Microsoft.Extensions.Logging;
using Utility.Logging;
using Utility;

namespace Geospatial.Rendering.Layers;

/// <summary>Banded TIN render layer implies a single TIN per timestep. It must have "Rasterize" turned on</summary>
public class BandedTinRenderLayer : RenderLayer, IVectorRenderLayer, IBasicSelection, IBandedRenderLayer
{
    private Extent _validExt;
    private RasterSymbology _rasterSymb = RasterSymbology.DefaultRasterSymbology();
    private bool _renderEdges = true;
    private bool _renderPoints = true;
    private bool _labelTris;
    private bool _labelEdges;
    private bool _labelPoints;
    /// <summary>
    /// _tins and _renderLayers are parallel: the child layer at index i wraps only _tins[i], and a
    /// profile index addresses both.
    /// </summary>
    private readonly List<Tin> _tins;
    private readonly List<MultiTinRenderLayer> _renderLayers;
    public override Extent ValidExtent => _validExt;
    
    private VectorSymbology _vecSymb;

    public RasterSymbology RasterSymbology
    {
        get { return _rasterSymb; }
        set
        {
            _rasterSymb = value;
            this.IncrementRenderState();
        }
    }
    /// <summary>
    /// Setting this directly does not increment the render state; only the PaintZ and PaintM
    /// setters do.
    /// </summary>
    public TinSurfaceFillMode SurfaceFillMode { get; set; }
    
    [PlotOption("PaintZ", "Paint Z Surface")]
    public bool PaintZ
    {
        get => SurfaceFillMode == TinSurfaceFillMode.RenderZ;
        // Clearing PaintZ sets the mode to None even when M was being painted, so PaintZ = false
        // also turns PaintM off.
        set { if (value) SurfaceFillMode = TinSurfaceFillMode.RenderZ; else SurfaceFillMode = TinSurfaceFillMode.None; IncrementRenderState(); }
    }
    [PlotOption("PaintM", "Paint M Surface")]
    public bool PaintM
    {
        get => SurfaceFillMode == TinSurfaceFillMode.RenderM;
        set { if (value) SurfaceFillMode = TinSurfaceFillMode.RenderM; else SurfaceFillMode = TinSurfaceFillMode.None; IncrementRenderState(); }
    }
    
    public Func<int, float, float, float> CustomTinRenderFunction { get; set; }

    [PlotOption("RenderEdges", "Render TIN Edges")]
    public bool RenderEdges
    {
        get { return _renderEdges; }
        set 
        {
            // An unchanged value returns early, so child layers are not touched and no re-render
            // is requested.
            if (_renderEdges == value)
                return;
            _renderEdges = value;
            if(_renderLayers != null)
                for (int i = 0; i < _renderLayers.Count; i++)
                    _renderLayers[i].RenderEdges = _renderEdges;
            this.IncrementRenderState();
        }
    }
    [PlotOption("RenderPoints", "Render Points")]
    public bool RenderPoints
    {
        get { return _renderPoints; }
        set 
        {
            if (_renderPoints == value)
                return;
            _renderPoints = value;
            if (_renderLayers != null)
                for(int i = 0; i < _renderLayers.Count; i++)
                    _renderLayers[i].RenderPoints = _renderPoints; 
            this.IncrementRenderState(); //Technically don't need to re-render vectors but I don't think it's expensive enough for me to worry about
        }
    }
    [PlotOption("LabelTriangles", "Label Triangles")]
    public bool LabelTris
    {
        get {  return _labelTris; }
        set
        {
            if (_labelTris == value)
                return;
            _labelTris = value;
            if (_renderLayers != null)
                for (int i = 0; i < _renderLayers.Count; i++)
                    _renderLayers[i].LabelTris = value;
            this.IncrementRenderState();
        }
    }
    [PlotOption("LabelEdges", "Label Edges")]
    public bool LabelEdges
    {
        get { return _labelEdges; }
        set
        {
            if (_labelEdges == value)
                return;
            _labelEdges = value;
            if (_renderLayers != null)
                for (int i = 0; i < _renderLayers.Count; i++)
                    _renderLayers[i].LabelEdges = value;
            this.IncrementRenderState();
        }
    }
    [PlotOption("LabelPoints", "Label Points")]
    public bool LabelPoints
    {
        get { return _labelPoints; }
        set
        {
            if (_labelPoints == value)
                return;
            _labelPoints = value;
            if (_renderLayers != null)
                for (int i = 0; i < _renderLayers.Count; i++)
                    _renderLayers[i].LabelPoints = value;
            this.IncrementRenderState();
        }
    }

    public ProfileState ProfileState { get; private set; }
    public int ProfileCount => ProfileState.ProfileCount;

    public int Count => _tins.Count;
   
    public VectorSymbology VectorSymbology
    {
        get { return _vecSymb; }
        set 
        {
            // The object cast forces a reference comparison, so a different instance with equal
            // contents still replaces the symbology and is pushed to the children.
            if ((object)_vecSymb == value)
                return;
            _vecSymb = value;
            if(_renderLayers != null)
                for(int i = 0; i < _renderLayers.Count; i++)
                    _renderLayers[i].VectorSymbology = _vecSymb;
            this.IncrementRenderState();
        } 
    }

    public SelectedSet SelectedSet => _set;
    private SelectedSet _set = new SelectedSet();
    
    /// <summary>
    /// The VectorSymbology setter runs while the child list is empty. Rebuild then creates a
    /// ProfileState over zero TINs with index -1 and an extent from no TINs.
    /// </summary>
    public BandedTinRenderLayer()
    {
        _tins = new List<Tin>();
        _renderLayers = new List<MultiTinRenderLayer>();
        VectorSymbology = VectorSymbology.DefaultSymbology();
        Rebuild(); // Should only be called when TIN changes
    }

    /// <summary>
    /// The child layer is added before Rebuild, so the new ProfileState's profile count and the
    /// child list agree when the index is carried over.
    /// </summary>
    public void AddTin(Tin tin)
    {
        _tins.Add(tin);
        // A TIN added later gets the vector symbology and the edge, point and label flags set
        // earlier.
        MultiTinRenderLayer newRenderLayer = new MultiTinRenderLayer([tin]);
        newRenderLayer.VectorSymbology = this.VectorSymbology;
        newRenderLayer.RenderEdges = _renderEdges;
        newRenderLayer.RenderPoints = _renderPoints;
        newRenderLayer.LabelTris = _labelTris;
        newRenderLayer.LabelEdges = _labelEdges;
        newRenderLayer.LabelPoints = _labelPoints;
        _renderLayers.Add(newRenderLayer);
        Rebuild();
    }

    private void Rebuild()
    {
        // -1 is the index handed to the first ProfileState, when there is no earlier state to copy
        // from.
        int newIdx = -1;
        if(this.ProfileState != null)
        {
            this.ProfileState.ProfileChanged -= (int i) => { IncrementRenderState(); };
            // Keeping the previous index means adding a TIN does not move the view away from the
            // TIN being shown.
            newIdx = this.ProfileState.CurrentProfileIndex;
        }

        var ps = new ProfileState(() =>
        {
            var pc = _tins.Count;
            var names = new List<string>(pc);
            for (int i = 0; i < pc; i++)
                names.Add($"TIN {i}");
            return names;
        });
        ps.ProfileChanged  += (int i) => { IncrementRenderState(); };
        // The index is assigned after the handler is attached.
        ps.CurrentProfileIndex = newIdx;
        ProfileState = ps;

        // Build extent
        _validExt = Extent.Union(_tins.Select(t => t.Extent));
    }

    protected override bool RenderInternal(PlotRequest request, ref object cache)
    {
        // Rendering stops when banding has no usable state. The Select and query methods below
        // return an empty result when the current profile has no layer.
        if (ProfileState.IsNull) // Banding not initialized
            return false;
        // The child gets its own throwaway cache, so the outer cache slot passed to this layer is
        // never handed to it.
        object ignored = null;
        var tinLayer = _renderLayers[ProfileState.CurrentProfileIndex];
        return tinLayer.Render(request, ref ignored);
    }
    
    /// <summary>
    /// Returns null when the index is out of range: -1 before any TIN is added, or an index at or
    /// past the child count.
    /// </summary>
    private MultiTinRenderLayer CurrentLayer()
    {
        int idx = ProfileState.CurrentProfileIndex;
        return idx >= 0 && idx < _renderLayers.Count ? _renderLayers[idx] : null;
    }

    /// <summary>
    /// Each selection and query method below delegates to the current child layer and falls back to
    /// false, an empty list or null when there is none.
    /// </summary>
    public bool Select(Extent selectExt, SelectMode mode)
    {
        var tinLayer = CurrentLayer();
        if (tinLayer == null) return false;
        return tinLayer.Select(selectExt, mode);
    }

    public bool Select(Polyline intersectionLine, SelectMode mode)
    {
        var tinLayer = CurrentLayer();
        if (tinLayer == null) return false;
        return tinLayer.Select(intersectionLine, mode);
    }

    public bool Select(HitTestArgs selectArgs, SelectMode mode)
    {
        var tinLayer = CurrentLayer();
        if (tinLayer == null) return false;
        return tinLayer.Select(selectArgs, mode);
    }

    public IList<object> GetSelectedVectors()
    {
        var tinLayer = CurrentLayer();
        if (tinLayer == null) return new List<object>();
        return tinLayer.GetSelectedVectors();
    }

    public IList<object> GetHitTestVectors(HitTestArgs args, out int _hitTestedIdx)
    {
        var tinLayer = CurrentLayer();
        // Without a current layer, the out index is -1 and the returned list is empty and new.
        if (tinLayer == null) { _hitTestedIdx = -1; return new List<object>(); }
        return tinLayer.GetHitTestVectors(args, out _hitTestedIdx);
    }

    public ISpatialVersion GetSpatialVersionContext()
    {
        var tinLayer = CurrentLayer();
        if (tinLayer == null) return null;
        return tinLayer.GetSpatialVersionContext();
    }
}
