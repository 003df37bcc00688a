/*
 * Shows one rendered tile on a canvas as an image backed by a bitmap, together with the labels
 * that belong to it. A pooled tile gets its canvas, providers and label handler through
 * TryInitialize, then Reset acquires a 256×256 bitmap and image and positions the tile. Attach
 * adds the image to the canvas, and Detach removes both the image and the labels. Color buffers
 * are passed on to the bitmap. Dispose hands the image and bitmap back to their providers and
 * requires that no labels remain.
 */
using Geospatial.Rendering.Systems;
using Geospatial.Systems.Shapes;
using Utility.Memory;
using Utility.VisualElements;

namespace Geospatial.Rendering.TiledRenderingSystem;

[System.Diagnostics.DebuggerDisplay("{TileRow},{TileColumn}")]
public class RenderTile : IDisposable
{
    /**************************************************************************/
    public static Pool<RenderTile> SharedPool = new(() => CreateUninitialized())
    {
        MaxResidentAllowed = 250
    };
    public const int TileSize = 256; // Image Size Rendered
    public const int OnScreenTileSize = 256; // on screen size

    public static readonly int GlobalLabelShiftUp = 18;
    public static readonly int GlobalLabelShiftRight = 0;
    public static readonly int AssumedPixelsPerCharHz = 10;
    public static readonly int AssumedPixelsPerCharVert = 10;

    /**************************************************************************/
    private ITileCanvas _tileCanvas;
    private IImageProvider _imgProvider;
    private IBitmapProvider _bmpProvider;
    /**************************************************************************/
    public IImage Image;
    public IBitmap Bitmap;
    public PyramidLevel PyramidLevel;
    public int TileRow;
    public int TileColumn;
    /**************************************************************************/
    private bool _isDisposed;
    private bool _isInitialized;
    /**************************************************************************/
    private ICanvas _cnv => _tileCanvas.Canvas;
    private ILabelHandler _labelHandler;
    /**************************************************************************/
    public List<ILabelDefinition> LayerLabels = new();
    /**************************************************************************/
    public PoolHandle<RenderTile>? PoolHandle { get; set; }
    /**************************************************************************/
    public static RenderTile CreateUninitialized()
    {
        return new RenderTile();
    }
    /**************************************************************************/
    private RenderTile()
    {
    }
    /**************************************************************************/
    ~RenderTile()
    {
        // Throws and immediately catches, so a tile that was never disposed does not bring down
        // the finalizer thread; the message shows only where first-chance exceptions are observed.
        try
        {
            if (!_isDisposed)
            {
                throw new Exception("Memory leak: not disposing a render tile.");
            }
        }
        catch
        {

        }
    }
    /**************************************************************************/
    public void TryInitialize(ITileCanvas cnv, IImageProvider imgProvider, IBitmapProvider bmpProvider, ILabelHandler labelHandler)
    {
        // Must run before the first Reset, which uses the providers and tile canvas stored here.
        if (_isInitialized)
        {
            return;
        }
        _tileCanvas = cnv;
        _imgProvider = imgProvider;
        _bmpProvider = bmpProvider;
        _labelHandler = labelHandler;
    }
    /**************************************************************************/
    public void Reset(int row, int col, PyramidLevel pyramidLevel, PoolHandle<RenderTile>? handle = null)
    {
        // Clearing the flag lets a tile disposed on an earlier trip through the pool be disposed
        // again, returning the image and bitmap acquired below.
        _isDisposed = false;

        Bitmap = _bmpProvider.Acquire(TileSize, TileSize);
        Image = _imgProvider.Acquire(TileSize, TileSize);
        Image.Source = Bitmap;
        TileRow = row;
        TileColumn = col;
        PyramidLevel = pyramidLevel;
        PoolHandle = handle;

        _tileCanvas.SetTilePositioningAndScale(this);
    }
    /**************************************************************************/
    public void EnableRendering()
    {
        Image.SetVisibility(true);
    }
    /**************************************************************************/
    public void DisableRendering()
    {
        Image.SetVisibility(false);
    }
    /**************************************************************************/
    public void Attach()
    {
        // The z-index is 10 plus the level, so a level 3 tile sits at 13, above a level 2 tile at
        // 12.
        _cnv.SetZIndex(Image, 10 + (int)PyramidLevel);
        _cnv.AddChild(Image);
    }
    /**************************************************************************/
    public void SetSourceHasData(bool val)
    {
        Image.Source.HasData = val;
    }
    /**************************************************************************/
    public void Detach()
    {
        // The labels are removed from the handler as well as the image from the canvas, so
        // Dispose's empty-label check passes afterwards.
        _cnv.RemoveChild(Image);

        // Clear Any Labels To Be Handled elsewhere
        _labelHandler.RemoveLabels(LayerLabels);
        LayerLabels.Clear();
    }
    /**************************************************************************/
    public void RenderColorBufferToBitmap(Memory<int> colorBuffer)
    {
        Bitmap.RenderColorBufferToBitmap(colorBuffer);
    }
    /**************************************************************************/
    public void RenderColorBufferToBitmap(byte[] colorBuffer)
    {
        Bitmap.RenderColorBufferToBitmap(colorBuffer);
    }
    /**************************************************************************/
    public void SetLabels(List<ILabelDefinition> hovers)
    {
        // Old labels are always removed first, so a null or oversized list leaves the tile with no
        // labels.
        _labelHandler.RemoveLabels(LayerLabels);
        LayerLabels.Clear();
        
        if (hovers == null)
        {
            return;
        }
        // More than 1000 labels, such as 1001, are dropped altogether rather than truncated.
        if (hovers.Count > 1000)
        {
            return;
        }
        for (var i = 0; i < hovers.Count; i++)
        {
            var h = hovers[i];
            LayerLabels.Add(h);
        }
        _labelHandler.AddLabels(LayerLabels);
    }

    /**************************************************************************/
    protected virtual void Dispose(bool disposing)
    {
        if (!_isDisposed)
        {
            if (disposing)
            {
                // Returns the current image and bitmap; a tile must go through Reset again before
                // reuse, since Reset acquires fresh ones.
                _imgProvider.Return(Image);
                _bmpProvider.Return(Bitmap);

                // Labels still present at this point cause a throw, so Detach or SetLabels(null)
                // must come first.
                if (LayerLabels.Count > 0)
                {
                    throw new Exception();
                }
            }
            _isDisposed = true;
        }
    }

    /**************************************************************************/
    public void Dispose()
    {
        // Do not change this code. Put cleanup code in 'Dispose(bool disposing)' method
        Dispose(disposing: true);
        // Suppressing finalization skips the leak check once the tile has been disposed.
        GC.SuppressFinalize(this);
    }

    /**************************************************************************/
    public bool TryDisposeAndReturnToPool(bool force = false, Pool<RenderTile>? pool = null)
    {   
        // Calling this twice without a Reset in between throws, because Dispose has already set
        // the flag.
        if (_isDisposed)
        {
            throw new ObjectDisposedException(nameof(RenderTask));
        }
        Dispose();

        // The handle is cleared after returning, so the same tile cannot be returned twice through
        // it.
        if (pool != null && PoolHandle != null)
        {
            pool.Return(PoolHandle);
            PoolHandle = null;
        }

        return true;
    }
    /**************************************************************************/
}
