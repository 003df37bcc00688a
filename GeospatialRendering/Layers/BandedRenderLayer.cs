/*
 * Draws one band of a multi-band float raster as a colored surface, with the current profile index
 * choosing the band. ProfileState is fetched from a Versioned holder keyed on the resampler's
 * VersionXY, with BuildProfileState as the factory. Each new ProfileState re-renders the layer
 * when its profile changes, and ProfileStateChanged reports the new instance. RenderInternal rents
 * a pooled buffer and resamples the current profile into it, reusing the frame's cache. It then
 * hands the buffer to the plot and colors it with RasterSymbology. The resampler's version is
 * added to the render state, so a spatial change also forces a redraw.
 */
using Geospatial.Rasters;
using Geospatial.Rendering.Layers.Attributes;
using Geospatial.Vectors;
using System.Buffers;
using System.Runtime.CompilerServices;
using Utility;
using Utility.Memory;

namespace Geospatial.Rendering.Layers;

public class BandedRenderLayer : RenderLayer, IBandedRenderLayer
{
    private readonly IMultiBandResampler<float> _resampler;
    private RasterSymbology _rasterSymb = RasterSymbology.DefaultRasterSymbology();
    public RasterSymbology RasterSymbology
    {
        get { return _rasterSymb; }
        set
        {
            _rasterSymb = value;
            IncrementRenderState();
        }
    }
    public Func<int,string> ProfileSerializer { get; set; } = (i) => i.ToString();
    private Versioned<ProfileState> _profileState = new();
    /// <summary>
    /// The key is -1 when the resampler does not implement ISpatialVersion.
    /// </summary>
    public ProfileState ProfileState => _profileState.Get((_resampler as ISpatialVersion)?.VersionXY ?? -1, BuildProfileState);
    public int ProfileCount => ProfileState.ProfileCount;
    public event ProfileStateChangedEvent ProfileStateChanged;
    public delegate void ProfileStateChangedEvent(BandedRenderLayer sender, ProfileState newVal);

    private readonly object _pfNameLock = new object();
    private List<string> _pfNames;
    /// <summary>
    /// The list is sized from ProfileCount and fills one name per index through ProfileSerializer.
    /// The lazy helper builds it under _pfNameLock, and the code here never rebuilds it when
    /// ProfileState is rebuilt.
    /// </summary>
    public List<string> ProfileNames => LazyThreadsafe<List<string>>.AllocateOnce(ref _pfNames, _pfNameLock, this, (BandedRenderLayer bandedRenderLayer) =>
    {
        List<string> s = new(bandedRenderLayer.ProfileCount);
        for (int bandIdx = 0; bandIdx < bandedRenderLayer.ProfileCount; bandIdx++)
            s.Add(bandedRenderLayer.ProfileSerializer(bandIdx));
        return s;
    });
    public override Extent ValidExtent => _resampler.ValidExtent;

    private ProfileState _oldProfileState;
    /// <summary>
    /// Names are taken from the resampler's ProfileCount at the moment ProfileState runs the
    /// delegate. The new instance is subscribed before the previous one is unsubscribed, so only
    /// the latest ProfileState's index changes trigger IncrementRenderState.
    /// </summary>
    public ProfileState BuildProfileState()
    {
        ProfileState ps = new ProfileState(() =>
        {
            var pc = _resampler.ProfileCount;
            var names = new List<string>(pc);
            for (int i = 0; i < pc; i++)
                names.Add(ProfileSerializer(i));
            return names;
        });
        ps.ProfileChanged += ProfileState_ProfileChanged;
        if (_oldProfileState != null)
            _oldProfileState.ProfileChanged -= ProfileState_ProfileChanged;
        _oldProfileState = ps;
        ProfileStateChanged?.Invoke(this, ps);
        return ps;    
    }

    private void ProfileState_ProfileChanged(int newPfIdx)
    {
        IncrementRenderState();
    }

    public BandedRenderLayer(IMultiBandResampler<float> resampler)
    {
        if(resampler is null)
            throw new ArgumentNullException(nameof(resampler));
        _resampler = resampler;
        this.RequestSeparateRenderFrame = true;
    }

    public void SetGrayscaleLinearSymbology(double min, double max)
    {
        var rs = new RasterSymbology(new InterpolatedSurfaceFill(ColorPalettes.Grayscale, [min, max]));
        rs.HillshadeProperties.IsEnabled = true;
        rs.HillshadeProperties.ZFactor = 3;
        RasterSymbology = rs;
    }

    public void AddDefaultMapHover(string name)
    {
        this.AddMapHover((HitTestArgs hta, PlotRequest plotReq) =>
        {
            float val = _resampler.SamplePoint(hta.QueryPoint, ProfileState.CurrentProfileIndex);
            return new MapHover(hta.QueryPoint, $"{name}: {val}");
        });
    }

    protected override bool RenderInternal(PlotRequest plot, ref object cache)
    {
        // An irregular profile state makes the layer draw nothing, with false returned instead of
        // an exception.
        if (_resampler is null || plot is null || RasterSymbology == null || !ProfileState.IsRegularProfile)
            return false;

        RasterDefinition window = plot.RasterQuery;
        ResampleArgs resampleOpts = RasterSymbology.AsResampleArgs(window);
        int count = window.CellCount;
        
        Memory<float> tempSurface;
        // The buffer holds one float per cell, so a 256 by 256 window rents 65536 floats.
        IMemoryOwner<float> tempSurfaceOwner = SharedMemoryPool<float>.Rent(count, out tempSurface);

        // The cache object is created on the first render for this slot and reused on later
        // renders through the ref parameter.
        if (cache == null)
            cache = new ResampleCache();
        _resampler.Resample(resampleOpts, ProfileState.CurrentProfileIndex, tempSurface, cache as ResampleCache);

        // Ownership moves to the plot before the cancellation check, so the rented buffer is not
        // left orphaned when the method returns false. tempSurface still points at the same memory
        // for the coloring step below.
        plot.SetRasterData_TransferOwnership(this, tempSurfaceOwner);
        
        if (plot.Reporter.CancelRequested)
            return false;

        //Colorize the plot
        RasterRenderHelper.Render(tempSurface, plot, RasterSymbology, _resampler.NoDataValue ?? 0);

        return true;
    }
    
    /// <summary>
    /// A resampler without ISpatialVersion adds 0, leaving the base render state unchanged.
    /// </summary>
    protected override long GetInternalRenderState() => base.GetInternalRenderState() + ((_resampler as ISpatialVersion)?.VersionXY ?? 0);
}
