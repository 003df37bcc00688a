using Geospatial.Rasters;
using Geospatial.Rasters.Convolution;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems.Vector;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;

using Microsoft.Extensions.Logging;

using System.Diagnostics;
using System.Runtime.CompilerServices;

using Utility;
using Utility.DataStructures;
using Utility.Logging;
using Utility.Memory;
using Utility.VisualElements;

using ValueType = System.ValueType;

#nullable enable

namespace Geospatial.Rendering.TiledRenderingSystem
{
	public partial class PyramidedTileManager
	{
		private static readonly ILogger _logger = LogHelper.GetLogger("PyramidedTileManager");

		public delegate void DebugReasonableOSMRedrawSpotHitEvent();
		public delegate void OnScreenRasterUpdatedEvent(RasterDefinition rd);
		public delegate void SelectedRenderLayerChangedEvent(PyramidedTileManager sender, IRenderLayer? selectedLayer);

		public event DebugReasonableOSMRedrawSpotHitEvent? DebugReasonableOSMRedrawSpotHit;
		public event OnScreenRasterUpdatedEvent? LiveScreenRasterUpdated;

		public const float ScreenTileBuffer = 2f;

		public ISynchronizationContext? UIThreadSynchronizationContext { get; set; }

		/// <summary>
		/// Optional callback that is invoked whenever the screen raster is updated.
		/// </summary>
		public OnScreenRasterUpdatedEvent? ScreenRasterChangedCallback { get; set; } = null;

		/// <summary>
		/// Optional callback that is invoked whenever the selected render layer is changed.
		/// </summary>
		public SelectedRenderLayerChangedEvent? SelectedRenderLayerChangedCallback { get; set; } = null;

		/// <summary>
		/// Hash of a fresh GUID, used to tag render tasks with their owning manager. Two managers
		/// can share a value.
		/// </summary>
		public readonly int InstanceID = Guid.NewGuid().GetHashCode();

		private readonly List<ActiveTile> _activeTiles = new();

		private Dictionary<TileKey, ActiveTile> _activeTileLookup = new();

		private RasterDefinition _liveScreenRaster;

		public bool DebugDisableCaching { get; set; } = true;

		private Extent _lastClearedExtent = Extent.NullExtent;
		private double _lastClearedCellSize = -1;

		private Extent _initialExtent;

		private readonly List<Action> _updateQueue = new();

		private Dictionary<RenderTaskDescriptor, RenderTask> _inFlightTiles = new();
		private List<TileKey>[]? _activeTilePyramidLookup = null;
		private Dictionary<TileKey, int> _inFlightTilesLookup = new();

		/// <summary>
		/// The working set of IRenderLayer being used to render the current data.
		/// </summary>
		private IRenderLayer? _renderContext;

		/// <summary>
		/// The current layer being edited by the user.
		/// </summary>
		public IRenderLayer? _selectedRenderLayer;

		/// <summary>
		/// Bumped whenever a new top-level render request is made.
		/// </summary>
		private int _currentRenderState;

		/// <summary>
		/// The currently best level of pyramid caching. Sometimes this won't really be used unless zoomed out.
		/// </summary>
		private PyramidLevel _bestPyramidLevel;

		private CacheManager<CachedTileIndex, RenderTask> _tileCache;

		Pixel _debugForceTileRender = Pixel.NullPixel;
		PyramidLevel _debugForceTileRenderPyramidLevel;

		Pixel _debugTagTile = Pixel.NullPixel;
		PyramidLevel _debugTagTilePyramidLevel;

		LabelHandler _labelHandler;

		readonly int _ownerThreadId;

		ISynchronizationContext? _mapSyncContext;
		ISynchronizationContext? _mapSyncContextCrossThread;

		private PyramidLevel _lastResultPyramidLevel = PyramidLevel.Dynamic;

		PixelRange[]? _pixelRangeCache = null;
		private bool _updateQueueReEntrencyCheck;
		private VectorID _tileBackgroundVec;

		private int[]? _expectedTilesCountRelativeScratchSpace;

		public RasterDefinition LiveScreenRaster
		{
			get => _liveScreenRaster;
			private set
			{
				_liveScreenRaster = value;
				if (!_liveScreenRaster.IsValid())
				{
					_logger.LogWarning("Screen raster set to a bad value.");
				}

				ScreenRasterChangedCallback?.Invoke(_liveScreenRaster);
				LiveScreenRasterUpdated?.Invoke(_liveScreenRaster);
				TryNormalizeVectorManager();
			}
		}

		public IVectorManager? UnderlayVectorManager { get; private init; }

		/// <summary>
		/// The extent to initialize to on the next refresh call (or similar).
		/// </summary>
		public Extent InitialExtent
		{
			get => _initialExtent;
			set => _initialExtent = value;
		}

		public int ActiveTileCount => _activeTiles.Count;

		public int InFlightTilesCount => _inFlightTiles.Count;

		public IRenderLayer? RenderContext => _renderContext;

		public TileManagerEditSystem EditSystem { get; }
		public ITileRenderSystem<RenderTask> TileRenderSystem { get; }

		public IRenderLayer? SelectedRenderLayer
		{
			get => _selectedRenderLayer;
			set
			{
				_selectedRenderLayer = value;
				SelectedRenderLayerChangedCallback?.Invoke(this, value);
			}
		}

		public int GlobalRenderState => _currentRenderState;

		/// <summary>
		/// This is not the same as the number of render requests complete... this is the number of zoom/pan calls that have been made.
		/// This is useful for things like the current touch gesture... to make sure no pan/move updates are applied out of sequence
		/// if the animations/visual effects are still in progress.
		/// </summary>
		public int CurrentZoomPanVersion { get; private set; } = 0;

		public PyramidedTileCanvas TileCanvas { get; }
		public ICanvas? Canvas => TileCanvas?.Canvas;
		public ICanvas? AnnotationCanvas { get; }
		public PyramidLevel BestPyramidLevel => _bestPyramidLevel;

		public IImageProvider ImageProvider { get; }
		public IBitmapProvider BitmapProvider { get; }
		public ILabelProvider LabelProvider { get; }

		public int TileCacheSize => _tileCache?.ActualCacheSize() ?? 0;
		public int TilesInCache => _tileCache?.ItemsInCache ?? 0;

		public IVectorManager? VectorManager { get; private set; }

		public ISynchronizationContext MapSyncContext
		{
			get
			{
				if (_mapSyncContext == null)
				{
					_mapSyncContext = new Utility.SynchronizationContext(QueueUpdate);
				}
				return _mapSyncContext;
			}
		}

		public ISynchronizationContext MapSyncContextCrossThread
		{
			get
			{
				if (_mapSyncContextCrossThread == null)
				{
					_mapSyncContextCrossThread = new Utility.SynchronizationContext(QueueUpdate_CrossThread);
				}
				return _mapSyncContextCrossThread;
			}
		}

		public PyramidedTileManager(ICanvas canvas, ICanvas? annotationCanvas, IVectorManager? underlayVectorManager, IImageProvider imageProvider, IBitmapProvider bitmapProvider,
			ILabelProvider labelProvider, ISynchronizationContext uiThreadSynchronizationContext,
			OnScreenRasterUpdatedEvent? screenRasterChangedCallback = null, SelectedRenderLayerChangedEvent? selectedRenderLayerChangedCallback = null)
		{
			this.UIThreadSynchronizationContext = uiThreadSynchronizationContext;
			ScreenRasterChangedCallback = screenRasterChangedCallback;
			SelectedRenderLayerChangedCallback = selectedRenderLayerChangedCallback;
			this.UnderlayVectorManager = underlayVectorManager;

			TileCanvas = new PyramidedTileCanvas(canvas);
			EditSystem = new TileManagerEditSystem(this);
			TileRenderSystem = new RenderThreadTileRenderSystem<RenderTask>("PyramidedTileManager", UIThreadSynchronizationContext,
				NotifyRenderTaskComplete, (task) => !task.IsDisposed && IsTaskStillValid(task));

			ImageProvider = imageProvider;
			BitmapProvider = bitmapProvider;
			LabelProvider = labelProvider;
			AnnotationCanvas = annotationCanvas;

			// The owner thread is recorded here, and later mutating calls must come from this same
			// thread.
			TileRenderSystem.InitializeRenderingSystem(int.MaxValue);
			_ownerThreadId = Thread.CurrentThread.ManagedThreadId;
		}

		~PyramidedTileManager()
		{
			TileRenderSystem.ShutdownRenderingSystem();
		}

		private IList<IRenderLayer> GetLayers()
		{
			if (_renderContext is RenderLayerCollection rrc)
			{
				return rrc.Layers;
			}
			else
			{
				return new CompactList<IRenderLayer>(_renderContext);
			}
		}

		private void TryNormalizeVectorManager()
		{
			TryNormalize(VectorManager);
			TryNormalize(UnderlayVectorManager);
		}
		private void TryNormalize(IVectorManager? vm)
		{
			VectorManagerHelpers.TryNormalize(vm, LiveScreenRaster.Center, LiveScreenRaster.CellSize, LiveScreenRaster.CellSize);
		}

		public void Reset()
		{
			ForceClearAllTiles();
			TileRenderSystem.ForceCancelAllWork();
			LiveScreenRaster = RasterDefinition.NullRaster;
			InitialExtent = Extent.NullExtent;
		}

		public void InitializeVectorRenderer(IVectorManager vectorManager)
		{
			this.VectorManager = vectorManager;
			_labelHandler = new LabelHandler(vectorManager);
		}

		public void SetRenderContext(IRenderLayer renderContext)
		{
			AssertOwnerThread();
			QueueUpdate(() =>
			{
				_renderContext = renderContext;
				TryInitializeExtent();
				NotifyNewRenderState();
			});
		}

		/// <summary>
		/// Tries to initialize the extent from the layer context... check if the window was
		/// already activated... if not, do so (based on the <see cref="InitialExtent"/>)
		/// </summary>
		private void TryInitializeExtent()
		{
			if (_renderContext == null) return;

			// Make sure these are real.
			if (Canvas.ActualWidth == 0 || Canvas.ActualHeight == 0)
			{
				return;
			}

			Extent desiredExtent = GetDesiredExtent();
			if (desiredExtent.IsNull())
			{
				return; //<-- Layer invalid or no desired window.
			}

			if (!desiredExtent.Equals(LiveScreenRaster.Extent) || TileCanvas.PyramidLevel == null)
			{
				TryUpdatePyramidLevels(desiredExtent, true, true);
			}

			SetWindow(desiredExtent);
		}

		/// <summary>
		/// This gets the desired extent for the raster
		/// </summary>
		private Extent GetDesiredExtent()
		{
			// A usable initial extent is consumed once and reset to null, so later calls fall back
			// to the current window or the layer extent.
			if (InitialExtent.IsFinite() && InitialExtent.Width > 0 && InitialExtent.Height > 0)
			{
				Extent retn = InitialExtent;
				InitialExtent = Extent.NullExtent;
				return retn;
			}

			// Once a window exists, a null extent is returned so TryInitializeExtent leaves the
			// current view alone.
			if (IsValid())
			{
				return Extent.NullExtent;
			}

			// This shouldn't happen if the window is already initialized.

			// Try from the layer first.
			if (_renderContext.ValidExtent.IsFinite())
			{
				return _renderContext.ValidExtent;
			}

			// Give up.
			return Extent.NullExtent;
		}

		/// <summary>
		/// This will update the pyramid levels before the next set window command is run
		/// this is triggered when re-sizing occurs.
		/// </summary>
		private void TryUpdatePyramidLevels(Extent extent, bool updateIfLowerQuality = true, bool updateIfHigherQuality = true)
		{
			if (TileCanvas.PyramidLevels == null)
			{
				// Updating from a null value is easy. Just reinitialize the layers.
				TileCanvas.InitializePyramidLevels(extent);
				return;
			}

			//Figure out what the ratio would be... if its too different... we need to invalidate the whole pyramid level approach and start over.
			double bestTileCellSize = TileCanvas.GetTargetBasePyramidCellSize(extent);

			// The pyramid is rebuilt only when the target base cell size has moved by at least a
			// factor of two from the current base. Example: base 10 rebuilds at 20 or more, or at
			// 5 or less. All tiles are forced out first, because their levels refer to the old
			// pyramid.
			if ((updateIfLowerQuality && bestTileCellSize >= TileCanvas.PyramidLevels[0].CellSize * 2) ||
				(updateIfHigherQuality && bestTileCellSize <= TileCanvas.PyramidLevels[0].CellSize / 2))
			{
				// Basically this is to make it so if we're zooming OUT, we don't let the base pyramid level get more than half as good as the current base.
				// Conversly, if we're zooming IN, we don't want to let the base pyramid level get more than twice as high quality as the current base.
				while (_activeTiles.Count > 0)
				{
					if (!TryRemoveAndRecover(_activeTiles[0]))
					{
						ForceRemoveAndRecoverTile(_activeTiles[0]);
					}
				}
				TileRenderSystem.ForceCancelAllWork();
				TileCanvas.InitializePyramidLevels(extent);
				CheckPyramidLevelUpdate();
			}
		}

		/// <summary>
		/// This might detect OUTSIDE of extension/clearing logic... this tells us to rebase, or wipe the pyramidal system.
		/// </summary>
		private void TryNormalizePyramidLevels(Extent extent)
		{
			if (extent.IsNull()) return;
			if (_activeTilePyramidLookup == null) return;
			if (_activeTiles == null) return;

			if (TileCanvas.PyramidLevels == null)
			{
				// Updating from a null value is easy. Just reinitialize the layers.
				TileCanvas.InitializePyramidLevels(extent);
				return;
			}

			//Figure out what the ratio would be... if its too different... we need to invalidate the whole pyramid system and start over.
			double newWindowSize = TileCanvas.GetTargetBasePyramidCellSize(extent);
			double baseCellSize = TileCanvas.PyramidLevels[0].CellSize;
			double topCellSize = TileCanvas.PyramidLevels[^2].CellSize;

			bool lowQualityShift = newWindowSize >= baseCellSize;
			bool highQualityShift = newWindowSize <= topCellSize;

			if (!lowQualityShift && !highQualityShift) return;

			// Shift amount in levels is log2 of the ratio between the target base cell size and
			// the current base or top cell size, rounded, and at least 3 in either direction.
			// Example: a ratio of 16 gives log2 = 4, so the shift is 4. A ratio of 2 gives 1,
			// which is raised to 3.
			int shiftAmount;
			if (lowQualityShift)
			{
				// We want to move to paying attention to the lower-quality tiles... so we need to extend the lower layer with higher ones.
				// Shift by at least 3 levels.
				double shiftInitial = newWindowSize / baseCellSize;
				double log2Initial = Math.Log2(shiftInitial);
				shiftAmount = Math.Max((int)Math.Round(log2Initial), 3);
			}
			else
			{
				// We want to move to paying attention to the higher-quality tiles... so we need to extend the higher layer 
				// with more precision. Again, by at least 3 levels.
				double shiftInitial = newWindowSize / topCellSize;
				double log2Initial = Math.Log2(shiftInitial);
				shiftAmount = Math.Min((int)Math.Round(log2Initial), -3);
			}
			_logger.LogInformation("Normalizing (shifting) pyramid levels by {shiftAmount}", shiftAmount);

			// Every bookkeeping structure keyed by level is rebuilt with the shifted level, so
			// lookups stay consistent with the shifted PyramidLevel values.
			for (int i = 0; i < TileCanvas.PyramidLevels.Count; i++)
			{
				PyramidLevel pl = TileCanvas.PyramidLevels[i];
				pl.Shift(shiftAmount);
			}

			Dictionary<TileKey, ActiveTile> newActiveTileLookup = new();
			foreach (var kvp in this._activeTileLookup)
			{
				ActiveTile at = kvp.Value;
				RenderTask rt = at.RenderTask;

				TileKey newKey = new TileKey(rt);
				newActiveTileLookup[newKey] = at;
			}
			_activeTileLookup = newActiveTileLookup;

			List<TileKey>[] newActiveTilePyramidLookup = new List<TileKey>[23];
			for (int i = 0; i <= 22; i++)
			{
				// Entry i of the new array takes the list from old index i - shift, re-keyed to
				// level + shift. Source indices outside 0..22 yield empty lists, so levels shifted
				// off either end lose their keys.
				int newIndex = i - shiftAmount;
				List<TileKey> pyramidLevelTiles;
				if (newIndex > 22 || newIndex < 0)
				{
					pyramidLevelTiles = new List<TileKey>();
				}
				else
				{
					pyramidLevelTiles = this._activeTilePyramidLookup[newIndex];
				}

				for (int j = 0; j < pyramidLevelTiles.Count; j++)
				{
					TileKey tk = pyramidLevelTiles[j];
					pyramidLevelTiles[j] = new TileKey(tk.Level + shiftAmount, tk.TileIndex);
				}
				newActiveTilePyramidLookup[i] = pyramidLevelTiles;
			}
			this._activeTilePyramidLookup = newActiveTilePyramidLookup;

			// Shift inflight tiles.
			var newInFlightTiles = new Dictionary<RenderTaskDescriptor, RenderTask>();
			foreach (var kvp in this._inFlightTiles)
			{
				RenderTaskDescriptor d = kvp.Key;
				// The descriptor is rebuilt from the task's own pyramid level, which has already
				// been shifted above, rather than from the old key.
				newInFlightTiles[new(d.GlobalRenderState, d.PyramidLevel, d.TileIndex)] = kvp.Value;
			}
			this._inFlightTiles = newInFlightTiles;

			// Also shift inflight tile lookup.
			var newInFlightTilesLookup = new Dictionary<TileKey, int>();
			foreach (var kvp in _inFlightTilesLookup)
			{
				newInFlightTilesLookup[new TileKey(kvp.Key.Level + shiftAmount, kvp.Key.TileIndex)] = kvp.Value;
			}
			this._inFlightTilesLookup = newInFlightTilesLookup;

			/* Normalize the tiles... */
			TileCanvas.ShiftPyramidLevels(shiftAmount);
			// Tiles whose level became invalidated by the shift are removed now. If they are in
			// flight they are forced out, otherwise nothing would clear them until the next render
			// pass.
			for (int i = 0; i < _activeTiles.Count; i++)
			{
				ActiveTile at = _activeTiles[i];
				if (at.PyramidLevel.IsInvalidated)
				{
					// Important to recover... otherwise deadlock til next render pass.
					bool r = TryRemoveAndRecover(at);
					if (r) i--;
					else ForceRemoveAndRecoverTile(at);
				}
			}
		}

		/// <summary>
		/// Determines if we have an active working extent with which to render.... if the extent was 
		/// not already initialized, this might render nothing.
		/// </summary>
		public bool IsValid()
		{
			if (LiveScreenRaster.IsNull() || !LiveScreenRaster.Extent.IsFinite()) return false;

			return true;
		}

		public bool TryInitializeIsValid()
		{
			if (RenderContext == null) return false;
			if (!LiveScreenRaster.IsNull())
			{
				if (LiveScreenRaster.Extent.IsFinite())
				{
					return true;
				}
			}

			// This won't be initialized while the canvas size 
			// is unknown. There's no way to force a window resize before the
			// canvas actually knows about the resize (feature?). So try to trigger this
			// on render.
			TryInitializeExtent();
			return IsValid();
		}

		private void CheckPyramidLevelUpdate()
		{
			PyramidLevel bestPyramid = TileCanvas.GetBestPyramidLevel(LiveScreenRaster);
			if (!bestPyramid.Equals(_bestPyramidLevel))
			{
				_bestPyramidLevel = bestPyramid;
			}
		}

		/// <summary>
		/// Finds a tile containing a point.
		/// </summary>
		public PlotRequest TryGetRenderedData(Point pt)
		{
			foreach (var tile in _activeTiles)
			{
				if (tile.RenderTask.TileRaster.Contains(pt))
				{
					return tile.RenderTask.PlotRequest;
				}
			}
			return null;
		}

		public void PartialZoom(Point centerOnScreenPixel, double scale)
		{
			CurrentZoomPanVersion++;

			TryNormalizePyramidLevels(LiveScreenRaster.Extent);
			CheckPyramidLevelUpdate();

			TileCanvas.PyramidLevel = _bestPyramidLevel;

			Point worldCenter = ConvertScreenPointToWorldCoordinate(centerOnScreenPixel);

			// Ratio(1 / scale) around the world point under the finger keeps that point fixed on
			// screen. Example: scale 2 halves the extent width.
			Extent newScreenExtent = LiveScreenRaster.Extent.Ratio(1.0 / scale, worldCenter);

			// Cell size is the world width divided by pixel width. Example: 1000 world units
			// across 500 pixels gives 2 units per pixel.
			double expectedCellSize = newScreenExtent.Width / (float)Canvas.ActualWidth;
			RasterDefinition newScreenRaster = GetScreenRaster(newScreenExtent.UpperLeft, expectedCellSize);

			// To hide the blank spots when zooming out, don't render tiles where this would have nothing on the screen.
			if (scale > 1.0f &&
				PixelRange.IsNull(GetBufferedOnscreenTiles(newScreenRaster, this._bestPyramidLevel, 0)))
			{
				return;
			}

			LiveScreenRaster = newScreenRaster;

			// Apply the new window to the render state:
			TileCanvas.SetWindow(newScreenExtent.UpperLeft, LiveScreenRaster.CellSize);

			// Now we need to re-position and scale all the tiles to their new ideal positions...
			TileCanvas.RefreshAllTilePositioningAndScales(this._activeTiles);

			// After this, render calls can be added.
			QueueRenderTiles();

			// Update vector renderer:
			VectorManager.TransformationFromBase = LiveScreenRaster.AsTransformationMatrix3x3D();
			VectorManager.Canvas.Invalidate();

			ClearOffscreenTiles();
		}

		public void CompleteZoom()
		{
			VectorManager.ResetZoom();
			this.DebugReasonableOSMRedrawSpotHit?.Invoke();
		}

		public void PartialPan(double totalXPixels, double totalYPixels)
		{
			TileCanvas.Transform.ExtractTranslation(out var mtx_xOffset, out var mtx_yOffset);

			// The pan totals are cumulative for the gesture, so the delta is the canvas's current
			// offset minus the new total.
			double xPixels = mtx_xOffset - totalXPixels;
			double yPixels = mtx_yOffset - totalYPixels;

			// Apply same translation to the tile canvas.
			TileCanvas.PartialTranslate(new Point(xPixels, yPixels));

			// Apply same translation to the screen raster
			// Sign flip here because we're extracting the translation to 
			// apply to the underlying canvas (which is the inverse operation to shifting the raster itself).
			RasterDefinition live = LiveScreenRaster;
			// Y is negated because world Y grows upward while screen Y grows downward.
			LiveScreenRaster = live.Translate(xPixels * LiveScreenRaster.CellSize, (-yPixels) * LiveScreenRaster.CellSize);

			// Apply same translation to the vector manager
			VectorManager.TranslateAllVectorsDelta(-xPixels, -yPixels);

			if (AnnotationCanvas != null)
			{
				// The annotation canvas is moved by the total gesture offset and reset to identity
				// in FinishPan.
				AnnotationCanvas.Transformation = Geospatial.Rasters.Convolution.Matrix3x3D.Translation((float)totalXPixels, (float)totalYPixels);
			}
			ClearOffscreenTiles(force: false);
			TileCanvas.Canvas.Invalidate();
			VectorManager.Canvas.Invalidate();
		}

		/// <summary>
		/// This commits due to a panning command.
		/// </summary>
		public void FinishPan()
		{
			CurrentZoomPanVersion++;

			TileCanvas.Transform.ExtractTranslation(out var xOffset, out var yOffset);

			// Detect degenerate case where no movement was performed... if that's
			// the case, EXIT (no re-rendering necessary).
			if (xOffset == 0 && yOffset == 0) return;

			ClearOffscreenTiles();
			TileCanvas.CommitPartialTranslation(_activeTiles);

			if (AnnotationCanvas != null)
			{
				AnnotationCanvas.Transformation = Geospatial.Rasters.Convolution.Matrix3x3D.Identity;
			}

			VectorManager.Canvas.Invalidate();

			this.DebugReasonableOSMRedrawSpotHit?.Invoke();
		}

		public Extent TryGetFullExtentOfCurrentLayers()
		{
			return Extent.Union(GetLayers().Select((l) => l != null ? l.ValidExtent : Extent.NullExtent));
		}

		public async Task<bool> TryZoomToFull()
		{
			Extent full = this.TryGetFullExtentOfCurrentLayers();
			if (full.IsValid())
			{
				await SetWindowAsync(full);
				return true;
			}

			return false;
		}

		public async Task TryZoomToAsync(Extent ext)
		{
			await SetWindowAsync(ext);
		}

		public Task SetWindowAsync(Geospatial.Vectors.Extent ext, bool render = true)
		{
			SetWindow(ext, render);
			return Task.CompletedTask;
		}

		public void SetWindow(Geospatial.Vectors.Extent ext, bool render = true)
		{
			SetWindow(ext);
			if (render)
			{
				QueueRenderTiles();
			}
		}

		/// <summary>
		/// This is commiting the initialization and sets up the pixel tiling system
		/// in preparation for rendering. Does not call the render function... rending must be invoked
		/// separately.
		/// </summary>
		/// <param name="ext"></param>
		/// <exception cref="InvalidOperationException"></exception>
		private void SetWindow(Geospatial.Vectors.Extent ext)
		{
			if (!ext.IsValid()) throw new InvalidOperationException();
			// Returns silently on a zero-size canvas. ResizedAsync or the next
			// TryInitializeIsValid sets the window once the size is known.
			if (Canvas.ActualWidth == 0 || Canvas.ActualHeight == 0) return; //<-- UI is not ready. Window should get re-inited when the screen is made ready again.

			// Make sure level exists:
			TileCanvas.TryCheckInitializePyramidLevels(ext);
			TryNormalizePyramidLevels(ext);

			// If aspect ratio is different, use width as authorative.
			int renderWidthPixels = (int)Math.Round(Canvas.ActualWidth);
			int renderHeightPixels = (int)Math.Round(Canvas.ActualHeight);
			// The extent is adjusted to the canvas aspect ratio before the cell size is taken from
			// the width.
			ext = ext.EnforceAspectRatio(renderWidthPixels, renderHeightPixels);

			double computedCellSize = (ext.Width) / (Canvas.ActualWidth);
			RasterDefinition screenRaster = GetScreenRaster(ext.UpperLeft, computedCellSize);

			TileCanvas.PyramidLevel = TileCanvas.GetBestPyramidLevel(screenRaster);

			// Apply the new window to the render state:
			TileCanvas.SetWindow(screenRaster.Extent.UpperLeft, computedCellSize);

			// Now we need to re-position and scale all the tiles to their new ideal positions...
			TileCanvas.RefreshAllTilePositioningAndScales(this._activeTiles);

			LiveScreenRaster = screenRaster;
			// The best level is taken from the canvas after it is set, so the render workload and
			// validity checks use the same level.
			_bestPyramidLevel = TileCanvas.PyramidLevel;

			VectorManager.TransformationFromBase = LiveScreenRaster.AsTransformationMatrix3x3D();
			VectorManager.Canvas.Invalidate();
		}

		private void SetWindow(Geospatial.Vectors.Point ulCorner, double cellSize)
		{
			int renderWidthPixels = (int)Math.Round(Canvas.ActualWidth);
			int renderHeightPixels = (int)Math.Round(Canvas.ActualHeight);
			if (renderWidthPixels <= 0 || renderHeightPixels <= 0) return; //<-- Nothing to render yet.

			Extent ext = new Extent(ulCorner, cellSize * renderWidthPixels, cellSize * renderHeightPixels);
			SetWindow(ext);
		}

		/// <summary>
		/// Builds the raster describing the screen pixels for the given upper-left corner and cell size.
		/// </summary>
		private RasterDefinition GetScreenRaster(Point upperLeft, double cellSize)
		{
			return new RasterDefinition(upperLeft, cellSize, (int)Math.Round(Canvas.ActualHeight), (int)Math.Round(Canvas.ActualWidth));
		}

		/// <summary>
		/// This will cancel all work that's currently in flight, knowing we've changed the global framework state,
		/// and are starting the rendering pipeline over again.
		/// </summary>
		private void NotifyNewRenderState()
		{
			// Bumping the state makes every older task fail IsTaskStillValid. Cancellation is only
			// requested; tasks still complete through NotifyRenderTaskComplete.
			_currentRenderState++;
			if (_inFlightTiles.Count > 0)
			{
				_logger?.LogInformation("NotifyNewRenderState: {Count} tile cancellations requested.", _inFlightTiles.Count);
				foreach (var tileKVP in _inFlightTiles)
				{
					tileKVP.Value.PlotRequest.Reporter.RequestCancel();
				}
			}
		}

		public void ClearOldTiles()
		{
			// This will also invalidate inflight renders - since their status
			// will be checked before being retrieved from InFlightTiles.
			for (int i = 0; i < _activeTiles.Count; i++)
			{
				// Tiles from older render states are removed unless in flight. Those stay until a
				// later pass.
				if (_activeTiles[i].RenderTask.GlobalRenderState != GlobalRenderState)
				{
					bool removed = TryRemoveAndRecover(_activeTiles[i]);
					if (removed) i--;
				}
			}
		}

		public void ForceClearAllTiles()
		{
			while (_activeTiles.Count > 0)
			{
				if (!TryRemoveAndRecover(_activeTiles[0]))
				{
					ForceRemoveAndRecoverTile(_activeTiles[0]);
				}
			}
			Canvas.Invalidate();
		}

		private void ClearOffscreenTiles(bool force = false)
		{
			// Performance 
			Point lastCleared = _lastClearedExtent.Center;
			Point currentCenter = LiveScreenRaster.Center;
			// Offscreen clearing is skipped while the center has moved less than 256 screen pixels
			// in both axes at an unchanged cell size. Example: cell size 2 allows a drift of 512
			// world units.
			double screenJumpEpsilon = LiveScreenRaster.CellSize * 256;

			// Check to see if we even need to clear tiles... this can generally be on a
			// more aggressive schedule when their are no vector layers.

			// We can check to see there's no chance the active set of tiles has changed.
			if (!force)
			{
				if (!_lastClearedExtent.IsNull())
				{
					if (_lastClearedCellSize == LiveScreenRaster.CellSize)
					{
						if (Math.Abs(lastCleared.X - currentCenter.X) < screenJumpEpsilon
							&& Math.Abs(lastCleared.Y - currentCenter.Y) < screenJumpEpsilon)
						{
							return;
						}
					}
				}
			}
			// Per-level ranges are reset so this batch recomputes them lazily for the current
			// screen and does not reuse ranges from an earlier position.
			ValidatePixelRangeCache();

			// Remove offscreen tiles:
			_lastClearedExtent = LiveScreenRaster.Extent;
			_lastClearedCellSize = LiveScreenRaster.CellSize;

			// Removing a tile shifts the list down, so the index steps back to revisit the same
			// slot.
			for (int i = 0; i < _activeTiles.Count; i++)
			{
				bool removed = TryClearOffscreenTile(_bestPyramidLevel, _activeTiles[i], true);
				if (removed)
				{
					i--;
				}
			}
		}

		private void ValidatePixelRangeCache()
		{
			if (_pixelRangeCache == null)
			{
				_pixelRangeCache = new PixelRange[23];
			}
			for (int i = 0; i <= 22; i++)
			{
				_pixelRangeCache[i] = PixelRange.NullRange;
			}
		}

		private bool TryClearOffscreenTile(PyramidLevel renderPyramidLevel, ActiveTile tile, bool useCachingForBatchTileClearing = false)
		{
			bool isTileOnScreen = IsTileOnScreen(renderPyramidLevel, tile.RenderTask, useCachingForBatchTileClearing);
			bool inFlight = _inFlightTilesLookup.ContainsKey(new TileKey(tile.RenderTask));
			if (!isTileOnScreen)
			{
				// Clear tile.
				return TryRemoveAndRecover(tile);
			}
			return false;
		}

		/// <summary>
		/// Used for testing if a tile was rendered at the expected level... if not, it might still be a valid tile... just not ideal.
		/// </summary>
		private bool IsTileBestPyramidLevel(PyramidLevel renderPyramidLevel, PyramidLevel tilePyramidLevel)
		{
			return renderPyramidLevel.Equals(tilePyramidLevel);
		}

		/// <summary>
		/// Determines if this tile is onscreen currently at the correct xform.
		/// </summary>
		private bool IsTileOnScreen(PyramidLevel renderPyramidLevel, RenderTask tile, bool useCachingForBatchTileClearing = false)
		{
			// In batch mode each level's screen range is computed once and cached in
			// _pixelRangeCache. Outside batch mode it is recomputed on every call.
			if (useCachingForBatchTileClearing && _pixelRangeCache[(int)tile.PyramidLevel].IsNull())
			{
				_pixelRangeCache[(int)tile.PyramidLevel] = GetBufferedOnscreenTiles(tile.PyramidLevel);
			}

			return (useCachingForBatchTileClearing ? _pixelRangeCache[(int)tile.PyramidLevel] : GetBufferedOnscreenTiles(tile.PyramidLevel)).InRange(tile.TileIndex);
		}

		/// <summary>
		/// Determines if the tile is still worthy of rendering against the current window geometry.
		/// </summary>
		private bool IsTaskStillValid(RenderTask task)
		{
			return task.GlobalRenderState == GlobalRenderState // <-- operate only on most recent calls
				&& IsTileBestPyramidLevel(_bestPyramidLevel, task.PyramidLevel) // <-- ignore these renders since we switched to a better pyramid level
				&& IsTileOnScreen(_bestPyramidLevel, task)
				&& !task.PyramidLevel.IsInvalidated // <-- ignore if we forced a re-base
				;
		}

		private void AddInFlightTile(RenderTask task)
		{
			this._inFlightTiles[task.RenderTaskDescriptor] = task;

			TileKey tk = new TileKey(task);
			if (this._inFlightTilesLookup.TryGetValue(tk, out int lookupAmt))
			{
				this._inFlightTilesLookup[tk] = lookupAmt + 1; //<-- Update! Accounts for duplicates
			}
			else
			{
				this._inFlightTilesLookup[tk] = 1;
			}
		}

		/// <summary>
		/// Main entry-point for rendering, however, unlike RenderAllTilesAsync, this will only invoke handle-rendering upon calls.. but really, 
		/// it just queues up rendering tasks... and <see cref="TileRenderSystem.RenderTasksAsync(IEnumerable{RenderTask})"/> actually does the work.
		/// </summary>
		public async ValueTask RenderAllTilesAsync()
		{
			AssertOwnerThread();
			TryProcessQueuedUpdates();
			await RenderAllTilesInternalAsync(PyramidedTileManager.LoopType.InToOut);

			// Each pass can let queued updates run once renders finish, and each applied batch
			// triggers another pass until the queue stays empty.
			while (TryProcessQueuedUpdates())
			{
				await RenderAllTilesInternalAsync(PyramidedTileManager.LoopType.InToOut);
			}
		}

		private async ValueTask RenderAllTilesInternalAsync(LoopType loopType)
		{
			if (!TryInitializeIsValid()) return;
			var layers = GetLayers();
			CheckPyramidLevelUpdate();
			if (layers.Count == 0)
			{
				// No layers causes no more tile updates
				ClearOldTiles();
				return;
			}
			var workload = GetRenderWorkload(_bestPyramidLevel, loopType);
			if (workload == null || workload.Count == 0)
			{
				return;
			}
			await TileRenderSystem.RenderTasksAsync(workload, DebugForceSerialRendering);
			ClearOldTiles();
		}

		public bool DebugForceSerialRendering { get; set; } = false;

		public void QueueRenderTiles()
		{
			AssertOwnerThread();
			TryProcessQueuedUpdates();
			QueueRenderTilesInternal(LoopType.InToOut);
		}

		private void QueueRenderTilesInternal(LoopType loopType)
		{
			if (!TryInitializeIsValid())
			{
				return;
			}
			var layers = GetLayers();

			CheckPyramidLevelUpdate();
			if (layers.Count == 0)
			{
				// No layers causes no more tile updates
				ClearOldTiles();
				Canvas.Invalidate();
				return;
			}

			var workload = GetRenderWorkload(_bestPyramidLevel, loopType);
			if (workload == null || workload.Count == 0)
			{
				return;
			}

			TileRenderSystem.QueueRenderTasks(workload);
		}

		public async ValueTask RefreshAllTilesAsync()
		{
			// Need to have complete re-evaluation of tiles all rendered:
			if (!TryInitializeIsValid()) return;

			NotifyNewRenderState();
			await RenderAllTilesAsync();
		}

		private bool IsAnythingRenderingRightNow()
		{
			return _inFlightTiles.Count > 0;
		}

		public void QueueUpdate_CrossThread(Action updateValue)
		{
			this.UIThreadSynchronizationContext?.Sync(() => QueueUpdate(updateValue));
		}

		private void AssertOwnerThread()
		{
			if (_ownerThreadId != Thread.CurrentThread.ManagedThreadId)
			{
				throw new Exception("This action must be invoked from the main/owner thread.");
			}
		}

		/// <summary>
		/// Queues a layer update to be applied next refresh (quick operation).
		/// If no rendering is currently in progress, it will be applied immediately.
		/// Otherwise, it stays queued and is applied once the in-flight renders
		/// have completed. Either way necessitates a re-render.
		/// </summary>
		/// <param name="updateValue"></param>
		public void QueueUpdate(Action updateValue)
		{
			AssertOwnerThread();
			if (_updateQueueReEntrencyCheck)
			{
				throw new Exception("Recursive QueueRenderUpdate calls.");
			}
			_updateQueue.Add(updateValue);
			TryProcessQueuedUpdates();

			// Put the render call into reaction-mode. This is to make sure an update is scheduled for *next* update.
			if (!IsAnythingRenderingRightNow())
			{
				QueueRenderTiles();
			}
		}

		private bool TryProcessQueuedUpdates()
		{
			// Updates are held back while any tile is in flight, because they can change the
			// render context that running tasks read. They are applied from
			// NotifyRenderTaskComplete or the next render pass.
			if (IsAnythingRenderingRightNow())
			{
				return false;
			}

			if (_updateQueue.Count == 0)
			{
				return false;
			}

			if (_updateQueueReEntrencyCheck)
			{
				throw new Exception("Render updates should not be re-entrant.");
			}

			// Guards against an update action calling QueueUpdate or processing the queue again
			// while this loop is iterating _updateQueue. Adding to the list mid-foreach would
			// invalidate the enumerator.
			_updateQueueReEntrencyCheck = true;

			foreach (var updateAction in _updateQueue)
			{
				// Each action is isolated, so one failing update is logged and the rest still run.
				// The queue is then cleared either way.
				try
				{
					updateAction?.Invoke();
				}
				catch (Exception err)
				{
					_logger.LogWarning(err, "Error invoking action in TryProcessQueuedUpdates");
				}
			}
			_updateQueue.Clear();
			_updateQueueReEntrencyCheck = false;

			return true;
		}

		/// <summary>
		/// A simple handler for when the UI control resizes - triggers a re-write of the render.
		/// </summary>
		public async Task ResizedAsync(bool render = true)
		{
			if (!TryInitializeIsValid()) return;

			if (!render)
			{
				// This avoids unnecessary width or height resizing.
				SetWindow(LiveScreenRaster.Extent.UpperLeft, LiveScreenRaster.CellSize);
				return;
			}
			await SetWindowAsync(LiveScreenRaster.Extent, true);
		}

		private PixelRange GetBufferedOnscreenTiles(PyramidLevel pyramidLevel, int buffer = 2)
		{
			return GetBufferedOnscreenTiles(LiveScreenRaster, pyramidLevel, buffer);
		}

		/// <summary>
		/// This fails with huge numbers when the screen is large relative to a single tile... the cell-size of a tile
		/// greater than the width of the screen, for example.
		/// </summary>
		private PixelRange GetBufferedOnscreenTiles(RasterDefinition raster, PyramidLevel pyramidLevel, int buffer = 2)
		{
			// Rows grow downward, so MaxY gives the smallest row and MinY the largest.
			int minRow = pyramidLevel.WorldTileRaster.Row(raster.Extent.MaxY);
			int maxRow = pyramidLevel.WorldTileRaster.Row(raster.Extent.MinY);
			int minCol = pyramidLevel.WorldTileRaster.Col(raster.Extent.MinX);
			int maxCol = pyramidLevel.WorldTileRaster.Col(raster.Extent.MaxX);

			// Happens sometimes during big leaps of scale during pinch-zooming
			if (minRow == int.MinValue || minRow == int.MaxValue
				|| maxRow == int.MinValue || maxRow == int.MaxValue
				|| minCol == int.MinValue || minCol == int.MaxValue
				|| maxCol == int.MinValue || maxCol == int.MaxValue)
			{
				return PixelRange.NullRange;
			}

			// The buffer argument is overridden, so every caller gets a one-tile margin regardless
			// of what it passes.
			buffer = 1;
			return new PixelRange(
				(minRow - buffer),
				(maxRow + buffer),
				(minCol - buffer),
				(maxCol + buffer)
			);
		}

		public enum LoopType
		{
			ScanLine,
			InToOut,
			OutToIn
		}

		/// <summary>
		/// Given the current raster transformation... get the render calls to execute in order
		/// for the initial render pass. 
		/// </summary>
		private IList<RenderTask> GetRenderWorkload(PyramidLevel renderPyramidLevel, LoopType loopType = LoopType.ScanLine)
		{
			if (!_debugForceTileRender.IsNull())
			{
				RenderTask newTask = GetNewRenderTask(_debugForceTileRenderPyramidLevel, _debugForceTileRender);
				var l = new List<RenderTask> { newTask };
				// The forced debug tile bypasses the workload scan but is still counted in flight,
				// so its completion is processed normally.
				AddInFlightTile(newTask);

				// Request tile:
				_debugForceTileRender = Pixel.NullPixel;
				return l;
			}

			// This keeps the sorting component of tile requests out of the critical path when a lot of IRenderLayers are involved... otherwise it needs
			// to lock the IRenderLayer to do a GetValidExtent... this just avoids that.
			FreezeAllLayers(GetLayers());

			PixelRange screenRange = GetBufferedOnscreenTiles(renderPyramidLevel);

			var retn = GetRenderWorkloadForPyramidLevelAndRange(loopType, renderPyramidLevel, screenRange);

			ThawAllLayers(GetLayers());

			return retn;
		}

		private List<RenderTask>? GetRenderWorkloadForPyramidLevelAndRange(LoopType loopType, PyramidLevel pl, PixelRange screenRange)
		{
			List<RenderTask>? retn = null;
			switch (loopType)
			{
			case LoopType.ScanLine:
				GetRenderWorkloadHelper_ScanLine(screenRange, pl, ref retn);
				break;
			case LoopType.InToOut:
				GetRenderWorkloadHelper_InToOut(screenRange, pl, ref retn);
				break;
			case LoopType.OutToIn:
				GetRenderWorkloadHelper_OutToIn(screenRange, pl, ref retn);
				break;
			default:
				throw new ArgumentOutOfRangeException(nameof(loopType));
			}
			return retn;
		}

		private void GetRenderWorkloadHelper_ScanLine(PixelRange screenRange, PyramidLevel renderPyramidLevel, ref List<RenderTask>? retn)
		{
			for (int r = screenRange.MinRow; r <= screenRange.MaxRow; r++)
			{
				for (int c = screenRange.MinCol; c <= screenRange.MaxCol; c++)
				{
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}
			}
		}

		private void GetRenderWorkloadHelper_OutToIn(PixelRange screenRange, PyramidLevel renderPyramidLevel, ref List<RenderTask>? retn)
		{
			int w = screenRange.MaxCol - screenRange.MinCol + 1;
			int h = screenRange.MaxRow - screenRange.MinRow + 1;
			// Each ring peels one tile from every side, so min(w, h) / 2 rings are walked. The
			// single center tile is added only when both sizes are odd.
			int count = Math.Min(w, h) / 2;

			// Out-to-in rendering
			for (int n = 0; n < count; n++)
			{
				int minRow = screenRange.MinRow + n;
				int maxRow = screenRange.MaxRow - n;
				int minCol = screenRange.MinCol + n;
				int maxCol = screenRange.MaxCol - n;

				// Top
				for (int c = maxCol; c >= minCol; c--)
				{
					int r = minRow;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}
				// Right
				for (int r = minRow + 1; r <= maxRow; r++)
				{
					int c = minCol;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}
				// Bottom
				for (int c = minCol + 1; c <= maxCol; c++)
				{
					int r = maxRow;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}
				// Left
				for (int r = maxRow - 1; r > minRow; r--)
				{
					int c = maxCol;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}
			}
			// Center
			if (w % 2 != 0 && h % 2 != 0)
			{
				int r = (screenRange.MaxRow + screenRange.MinRow) / 2;
				int c = (screenRange.MaxCol + screenRange.MinCol) / 2;
				Pixel tileIndex = new Pixel(r, c);
				TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
			}
		}

		private void GetRenderWorkloadHelper_InToOut(PixelRange screenRange, PyramidLevel renderPyramidLevel, ref List<RenderTask>? retn)
		{
			// Let's say we have a 5x3 grid of screen tiles:
			int w = screenRange.MaxCol - screenRange.MinCol + 1;
			int h = screenRange.MaxRow - screenRange.MinRow + 1;

			// So the top and the absolute bottom
			int halfHeight = (screenRange.MaxRow - screenRange.MinRow + 1) / 2;
			int halfWidth = (screenRange.MaxCol - screenRange.MinCol + 1) / 2;

			// So halfHeight = 1, halfWidth = 2
			int count = Math.Max(halfHeight, halfWidth);

			if (w % 2 != 0 && h % 2 != 0)
			{
				int r = (screenRange.MaxRow + screenRange.MinRow) / 2;
				int c = (screenRange.MaxCol + screenRange.MinCol) / 2;
				Pixel tileIndex = new Pixel(r, c);
				TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
			}

			// n will take values of 0, 1.
			for (int n = count - 1; n >= 0; n--)
			{
				int minRow = screenRange.MinRow + n;
				int maxRow = screenRange.MaxRow - n;
				int minCol = screenRange.MinCol + n;
				int maxCol = screenRange.MaxCol - n;

				// Go down right side: {n = 1} (r = 0, c = 4), (r = 1, c = 4)
				// Go down right side: {n = 0} (r = 0, c = 4), (r = 1, c = 4), (r = 0, c = 4), (r = 1, c = 4)
				for (int r = maxRow; r >= minRow; r--)
				{
					int c = maxCol;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}

				// Go across bottom: {n = 1} (r = 0, c = 2), (r = 0, c = 1), (r = 0, c = 0)
				// Go across bottom: {n = 0} (r = 1, c = 4), (r = 1, c = 1), (r = 1, c = 2), (r = 1, c = 3)
				for (int c = maxCol - 1; c >= minCol; c--)
				{
					int r = minRow;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}

				// {n = 1} none
				// {n = 0} (r = 0, c = 2), (r = 1, c = 0), (r = 0, c = 3), (r = 0, c = 0)
				for (int r = minRow + 1; r <= maxRow; r++)
				{
					int c = minCol;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}

				// {n = 1} none
				// {n = 0} (r = 0, c = 1), (r = 0, c = 3)
				for (int c = minCol + 1; c < maxCol; c++)
				{
					int r = maxRow;
					Pixel tileIndex = new Pixel(r, c);
					TryGetRenderWorkloadForTile(tileIndex, renderPyramidLevel, ref retn);
				}
			}
		}

		private void TryGetRenderWorkloadForTile(Pixel tileIndex, PyramidLevel renderPyramidLevel, ref List<RenderTask> retn)
		{
			if (tileIndex == this._debugTagTile && renderPyramidLevel == this._debugTagTilePyramidLevel)
			{
				this._debugTagTile = Pixel.NullPixel;
				Debugger.Break();
			}

			var searchDescriptor = new RenderTaskDescriptor(_currentRenderState, renderPyramidLevel, tileIndex);

			var active = TryFindActiveTile(renderPyramidLevel, tileIndex);

			RenderTask task = null;
			if (active != null && !active.IsNull)
			{
				task = active.RenderTask;

				if (task.IsValid(GlobalRenderState))
				{
					// Tile is good.
					return;
				}
			}

			// If we wander here, we need a new or better rendering request.
			if (this._inFlightTiles.TryGetValue(searchDescriptor, out var _))
			{
				// Nothing to do... the result of this same search render state already exists.
				return;
			}
			// Any outstanding render of this tile, from any render state, counts as in flight here
			// and prevents reusing its existing task.
			bool inFlight = this._inFlightTilesLookup.TryGetValue(new TileKey((int)renderPyramidLevel, tileIndex), out var tilingRenderCount) && tilingRenderCount > 0;

			// An existing non-temporary task from the current render state is re-queued as is,
			// instead of drawing a new one from the pool.
			if (!inFlight && task != null && !task.IsTemporary && _currentRenderState == task.GlobalRenderState)
			{
				// Plumb through an existing tile:
				task.ResetTempState();
				retn ??= new List<RenderTask>();
				retn.Add(task);

				AddInFlightTile(task);
			}
			else
			{
				// Need one.
				RenderTask result = GetNewRenderTask(renderPyramidLevel, tileIndex);

				retn ??= new List<RenderTask>();
				retn.Add(result);

				AddInFlightTile(result);
			}
		}

		private void GetAllParentTiles(Pixel tileIndex, int pl, ref List<ActiveTile> at)
		{
			// All the way to the root tiling node:.
			if (pl < 0)
			{
				return;
			}

			// Try get the tile at this pyramid level:

			if (_activeTileLookup.TryGetValue(new TileKey(pl, tileIndex), out var renderTile))
			{
				at.Add(renderTile);
			}

			// The parent index halves row and column with floor, so negative indices round down.
			// Example: -3 becomes -2.
			Pixel parent = new Pixel((int)Math.Floor((float)tileIndex.Row / 2), (int)Math.Floor((float)tileIndex.Column / 2));
			// Retry from next level:
			GetAllParentTiles(parent, pl - 1, ref at);
		}

		private void TryClearHigherQualityTiles(TileKey baseTile)
		{
			TileSystemHelpers.TryClearHigherQualityTiles(this, baseTile,
				_activeTileLookup.Keys,
				GetTilesAtPyramidLevel,
				TryRemoveAndRecover,
				22
			);
		}

		private static List<TileKey> GetTilesAtPyramidLevel<Model>(Model model, int pyramidLevel)
			where Model : PyramidedTileManager
		{
			return model._activeTilePyramidLookup![pyramidLevel];
		}

		private static bool TryRemoveAndRecover<Model>(Model model, TileKey tileKey)
			where Model : PyramidedTileManager
		{
			return model.TryRemoveAndRecover(tileKey);
		}

		private int[] CalculateExpectedTilesCountRelative(PyramidLevel level)
		{
			// The result is cached per level and the same array is returned. Callers must not
			// modify it, and a later call for another level overwrites it.
			if (level.Equals(this._lastResultPyramidLevel))
			{
				// Calls are typically invoked multiple times.
				return _expectedTilesCountRelativeScratchSpace;
			}

			const double kPyramidScalingFactor = 4;
			if (_expectedTilesCountRelativeScratchSpace == null)
			{
				_expectedTilesCountRelativeScratchSpace = new int[23];
			}

			Array.Clear(_expectedTilesCountRelativeScratchSpace);
			double pyramidScalingFactor = kPyramidScalingFactor;
			// Entries from the given level up hold 4 raised to (i - level), and lower entries stay
			// 0. Example: level 2 gives 1, 4, 16 at indices 2, 3, 4. Index 22 is never set.
			for (int i = 0; i < 22; i++)
			{
				if (i >= (int)level)
				{
					_expectedTilesCountRelativeScratchSpace[i] = (int)Math.Pow(pyramidScalingFactor, i - (int)level);
				}
			}

			this._lastResultPyramidLevel = level;
			return _expectedTilesCountRelativeScratchSpace;
		}

		private static PixelRange GetOnScreenTilesForPyramidLevel<Model>(Model model, int pyramidLevel)
			where Model : PyramidedTileManager
		{
			return model.GetBufferedOnscreenTiles(model.TileCanvas.PyramidLevels[pyramidLevel], (int)ScreenTileBuffer);
		}

		private void TryClearLowerQualityTiles(TileKey baseTile)
		{
			TileSystemHelpers.TryClearLowerQualityTilesInternal(
				this,
				baseTile,
				_activeTileLookup.Keys,
				GetTilesAtPyramidLevel,
				TryRemoveAndRecover,
				GetOnScreenTilesForPyramidLevel,
				22,
				TilingScheme.XYZ,
				true
			);
		}

		/// <summary>
		/// Finds the active tile if it exists... otherwise returns null.
		/// </summary>
		private ActiveTile? TryFindActiveTile(PyramidLevel tileIndexPyramidLevel, Pixel tileIndex)
		{
			if (_activeTileLookup.TryGetValue(new TileKey((int)tileIndexPyramidLevel, tileIndex), out var renderTile))
			{
				return renderTile;
			}
			return null;
		}

		/// <summary>
		/// Removes a tile from the lookup system and marks its render task as inactive.
		/// </summary>
		/// <param name="tile"></param>
		private void RemoveActiveTile(ActiveTile tile)
		{
			this._activeTiles.Remove(tile);
			if (!_activeTileLookup.ContainsKey(new TileKey(tile.RenderTask)))
			{
				throw new InvalidOperationException("Removed active tile that wasn't registered in _activeTileLookup");
			}
			this._activeTileLookup.Remove(new TileKey(tile.RenderTask));
			// Invalidated levels may lie outside the array after a rebase, so they are skipped in
			// the level list. Valid levels outside 0..22 throw.
			if (!tile.PyramidLevel.IsInvalidated)
			{
				if ((int)tile.PyramidLevel >= 0 && (int)tile.PyramidLevel < _activeTilePyramidLookup.Length)
				{
					this._activeTilePyramidLookup[(int)tile.PyramidLevel].Remove(new TileKey(tile.RenderTask));
				}
				else
				{
					throw new InvalidOperationException("Invalid pyramid level index on a non-invalidated pyramid level.");
				}
			}

			// Invalidate the render task:
			tile.RenderTask.IsActive = false;
		}

		private bool TryRemoveAndRecover(ActiveTile key) => TryRemoveAndRecover(new TileKey(key.RenderTask));

		/// <summary>
		/// Refuses to remove a tile whose key is still in the in-flight lookup, because its render
		/// task may still be read by a running render. Returns false in that case, and also when
		/// the key is not registered; callers that must empty the set fall back to
		/// ForceRemoveAndRecoverTile.
		/// </summary>
		private bool TryRemoveAndRecover(TileKey key)
		{
			if (this._inFlightTilesLookup.ContainsKey(key))
			{
				// Can't be edited while a change is in-flight (can't safely recover render tasks... since we may
				// be currently reading something from a mutation side.
				return false;
			}

			ActiveTile? tile;
			if (!this._activeTileLookup.TryGetValue(key, out tile))
			{
				bool lookupContainsTile = this._activeTilePyramidLookup[key.Level].Contains(key);
				int numEntries = this._activeTiles.Select(selectTile => new TileKey(selectTile.RenderTask).Equals(key)).Count();
				_logger.LogError("TryRemoveAndRecoverTile tried removing a tile that wasn't in _activeTileLookup. containedInPyramidLookup: {containedInPyramidLookup}, containedInActiveTiles: {containedInActiveTiles}", lookupContainsTile, numEntries == 1);
				return false;
			}

			ForceRemoveAndRecoverTile(tile);
			return true;
		}

		private void ForceRemoveAndRecoverTile(ActiveTile tile)
		{
			// The tile must leave every lookup before its task and tile are pooled, so no pooled
			// object stays reachable from the active set.
			RemoveActiveTile(tile);
			tile.RenderTile.Detach();
			tile.RenderTask.TryReturnToPool(false, RenderTask.SharedPool);
			tile.RenderTile.TryDisposeAndReturnToPool(false, RenderTile.SharedPool);
		}

		/// <summary>
		/// The outlines of the tiles on screen, drawn by the debug tile-outline vector.
		/// </summary>
		private object DebugTileOutlinesInternal()
			=> _activeTiles.Where(t => t.RenderTask is not null)
				.Select(t => Polygon.FromExtent(t.RenderTask!.TileRaster.Extent)).ToList();

		public void DebugToggleTileOutlines()
		{
			if (_tileBackgroundVec.IsNull())
			{
				_tileBackgroundVec = VectorManager.AddLineVector(
					new Point(0, 0),
					new VectorSymbology(System.Windows.Media.Color.FromArgb(255, 255, 115, 0), 2, default(System.Windows.Media.Color))
				);
				VectorManager.SetVectorDynamicDataSource(_tileBackgroundVec, DebugTileOutlinesInternal);
			}
			else
			{
				VectorManager.DeleteVector(_tileBackgroundVec);
				// Zero is stored as the "no vector" value, so the next toggle adds the outline
				// again.
				_tileBackgroundVec = 0;
			}
		}

		public async ValueTask DebugForceTileRenderAsync(Point queryPt)
		{
			var raster = BestPyramidLevel.WorldTileRaster;
			Pixel queryPixel = raster.CellIndex2D(queryPt);

			_debugForceTileRender = queryPixel;
			_debugForceTileRenderPyramidLevel = _bestPyramidLevel;
			await RenderAllTilesAsync();
		}

		public async ValueTask DebugTagTileForDebuggingRenderAsync(Point queryPt)
		{
			var raster = BestPyramidLevel.WorldTileRaster;
			Pixel queryPixel = raster.CellIndex2D(queryPt);

			_debugTagTile = queryPixel;
			_debugTagTilePyramidLevel = _bestPyramidLevel;

			await RenderAllTilesAsync();
		}

		public static void FreezeAllLayers(IList<IRenderLayer> layers)
		{
			for (int i = 0; i < layers.Count; i++)
			{
				var layer = layers[i];
				if (layer is IVectorRenderLayer v)
				{
					var svc = ((IVectorRenderLayer)v).GetSpatialVersionContext();
					if (svc != null) svc.FreezeOne();
				}
			}
		}

		public static void ThawAllLayers(IList<IRenderLayer> layers)
		{
			for (int i = 0; i < layers.Count; i++)
			{
				var layer = layers[i];
				if (layer is IVectorRenderLayer v)
				{
					var svc = ((IVectorRenderLayer)v).GetSpatialVersionContext();
					if (svc != null) svc.ThawOne();
				}
			}
		}

		private async ValueTask NotifyRenderTaskComplete(RenderTask task)
		{
			TileKey tileKey = new TileKey(task);
			// A completion for a key with no in-flight count is taken as a stray callback. It is
			// ignored only if the task is in no other collection and is neither active nor
			// plotting. Otherwise the bookkeeping is inconsistent and an exception is thrown.
			if (!_inFlightTilesLookup.ContainsKey(tileKey))
			{
				if (_inFlightTiles.ContainsKey(task.RenderTaskDescriptor) || _activeTileLookup.ContainsKey(tileKey) || task.IsActive || task.IsPlotting)
				{
					throw new InvalidOperationException("Something has gone poorly.");
				}
				// Just got re-rendered... probably... not a real callback.
				return;
			}
			// Checked out again.
			this._inFlightTiles.Remove(task.RenderTaskDescriptor);
			// The in-flight lookup counts outstanding renders per level and tile index, so the
			// same tile can be queued more than once. The entry is removed only when its count
			// reaches zero; removing it earlier would let TryRemoveAndRecover recycle a tile that
			// another render is still using.
			_inFlightTilesLookup[tileKey]--;
			if (_inFlightTilesLookup[tileKey] == 0)
			{
				_inFlightTilesLookup.Remove(tileKey);
			}

			// Hard cap on the active tile set. Going over 5000 throws instead of growing without
			// bound.
			if (this._activeTiles.Count > 5000)
			{
				throw new OverflowException("Too many active tiles. The current limit is 5000");
			}

			// Check if assignment should proceed... if this succeeded, store it in the runtime collection:
			if (!task.RenderSuccess)
			{
				// Dispose of this immediately.
				task.TryReturnToPool(false, RenderTask.SharedPool);
				return;
			}

			// Checked after the in-flight count is released, so a task that went stale while
			// rendering is returned to the pool and never becomes an active tile. A task is stale
			// if the render state changed, the best level changed, it scrolled off screen, or its
			// level was rebased.
			if (!IsTaskStillValid(task))
			{
				// Tile doesn't need to be kept around.
				if (!task.IsDisposed)
				{
					task.TryReturnToPool(false, RenderTask.SharedPool);
				}
				return;
			}

			// Replace any existing tile at this pyramid level / index:
			ActiveTile? existingTile = TryFindActiveTile(task.PyramidLevel, task.TileIndex);
			RenderTile retn;
			if (existingTile != null && !existingTile.IsNull)
			{
				// Reuse/Recycle an existing render tile to avoid creating a new one:
				retn = existingTile.RenderTile;

				// No need to create a new render tile/renderer... simply uses the one that's up already...
				// update its rendered canvas state...
				retn.RenderColorBufferToBitmap(task.ColorBufferFinalCopy);
				retn.SetLabels(task.PlotRequest.Labels);
				retn.SetSourceHasData(task.PlotRequest.SplatCount != 0);

				// This was already init'd... operate on it:
				RemoveActiveTile(existingTile);

				// Only return the previous task if it isn't the one being reused.
				if (task != existingTile.RenderTask)
				{
					existingTile.RenderTask.TryReturnToPool(true, RenderTask.SharedPool);
				}

				SetActiveTile(task, retn);
			}
			else
			{
				retn = GetNewTile(task.PyramidLevel, task.TileIndex);

				retn.RenderColorBufferToBitmap(task.ColorBufferFinalCopy);
				retn.SetLabels(task.PlotRequest.Labels);
				retn.EnableRendering();
				retn.Attach();
				retn.SetSourceHasData(task.PlotRequest.SplatCount != 0);

				TileCanvas.SetTilePositioningAndScale(retn);

				SetActiveTile(task, retn);
			}

			// Find and cull all invalidated tiles:
			TryClearHigherQualityTiles(tileKey);
			TryClearLowerQualityTiles(tileKey);

			// Notify that the canvas is invalidated:
			Point upLeft = task.TileRaster.Extent.UpperLeft;
			Point dnRight = task.TileRaster.Extent.LowerRight;
			Point screenUpLeft = ConvertWorldCoordinateToScreenPoint(upLeft);
			Point screenDnRight = ConvertWorldCoordinateToScreenPoint(dnRight);
			Canvas.Invalidate(screenUpLeft.X, screenUpLeft.Y, screenDnRight.X, screenDnRight.Y);

			// Process any update tasks in the queue:
			if (TryProcessQueuedUpdates())
			{
				await this.RenderAllTilesAsync();
			}
		}

		/// <summary>
		/// Creates an entirely new render tile.
		/// </summary>
		private RenderTile GetNewTile(PyramidLevel pyramidLevel, Pixel tileIndex)
		{
			var handle = RenderTile.SharedPool.Acquire();

			// Init render data.
			// It's ok to call this a bunch of times
			handle.Data.TryInitialize(TileCanvas, ImageProvider, BitmapProvider, this._labelHandler);

			// Invoke Reset after... reset can just clean up and reuse memory that was initialized and attached.
			handle.Data.Reset(tileIndex.Row, tileIndex.Column, pyramidLevel, handle);

			return handle.Data;
		}

		/// <summary>
		/// The raster of one tile: 256 by 256 cells of the level's cell size, whose upper-left
		/// corner is that of cell (row, column) of the level's tile raster.
		/// </summary>
		private static RasterDefinition GetTileRaster(PyramidLevel pyramidLevel, Pixel tileIndex)
		{
			var tiles = pyramidLevel.WorldTileRaster;
			var upperLeft = new Point(tiles.Left + tileIndex.Column * tiles.CellSize, tiles.Top - tileIndex.Row * tiles.CellSize);
			return new RasterDefinition(upperLeft, pyramidLevel.CellSize, 256, 256);
		}

		/// <summary>
		/// Creates an entirely new render task.
		/// </summary>
		private RenderTask GetNewRenderTask(PyramidLevel pyramidLevel, Pixel tileIndex)
		{
			var handle = RenderTask.SharedPool.Acquire();

			var retn = handle.Data;
			// A pooled task that is still active means it was returned while registered as a tile.
			// Reusing it would alias a live tile, so this throws.
			if (retn.IsActive)
			{
				throw new InvalidOperationException("Acquired already active task... it should have been set inactive, or not been returned.");
			}

			var tileRaster = GetTileRaster(pyramidLevel, tileIndex);
			retn.Reset(this.InstanceID, pyramidLevel, tileIndex, _currentRenderState, tileRaster, GetLayers(), handle);

			return retn;
		}

		/// <summary>
		/// Puts the performed render to use as a new active tile.
		/// </summary>
		private void SetActiveTile(RenderTask rtask, RenderTile rt)
		{
			if (rtask.IsDisposed)
			{
				throw new Exception("Re-using disposed instance - error.");
			}

			TileKey tileKey = new TileKey(rtask);
			ActiveTile newTile = new ActiveTile(rtask, rt);
			this._activeTiles.Add(newTile);
			this._activeTileLookup[tileKey] = newTile;
			// The per-level lookup is created lazily with 23 empty lists for levels 0 through 22.
			// Until then TryNormalizePyramidLevels does nothing.
			if (_activeTilePyramidLookup == null)
			{
				_activeTilePyramidLookup = new List<TileKey>[23];
				for (int i = 0; i < _activeTilePyramidLookup.Length; i++)
				{
					_activeTilePyramidLookup[i] = new List<TileKey>();
				}
			}
			this._activeTilePyramidLookup[(int)rtask.PyramidLevel].Add(tileKey);

			// Mark the render task as active:
			rtask.IsActive = true;
		}

		/// <summary>
		/// Retrieves the cell index from the bitmap in the current canvas transformation.
		/// </summary>
		public Point ConvertScreenPointToWorldCoordinate(Point screenPoint)
		{
			if (!this.IsValid()) return Point.NullPoint;
			// Screen X and Y are floored to a column and row, and the center of that screen cell
			// is returned. Sub-pixel positions within a pixel all map to the same world point.
			Pixel screenCoord = new Pixel((int)Math.Floor(screenPoint.Y), (int)Math.Floor(screenPoint.X));
			return this.LiveScreenRaster.CellCenter(screenCoord);
		}

		public Pixel ConvertWorldCoordinateToScreenPixel(Point worldCoord)
		{
			if (!this.IsValid()) return Pixel.NullPixel;

			return this.LiveScreenRaster.CellIndex2D(worldCoord);
		}

		public Point ConvertWorldCoordinateToScreenPoint(Point worldCoord)
		{
			Pixel screenPixel = ConvertWorldCoordinateToScreenPixel(worldCoord);
			// The pixel's X and Y are returned as a point, so the result is whole pixels, and a
			// null pixel when no window is set.
			return new Point(screenPixel.X, screenPixel.Y);
		}

		/// <summary>
		/// Creates the HitTestArgs object that can be passed to various 
		/// algorithms which performing hit tests to find the world coordinate
		/// and corresponding CellIndex2d.
		/// </summary>
		/// <remarks>
		/// The cell index is relative to the *screen* pixels, so (0, 0) representing the 
		/// UI control's lower left corner.
		/// The world coordinates are a best guess using the current RenderState, assuming
		/// no translations were performed since the initial render.
		/// </remarks>
		public HitTestArgs GetHitTestArgs(Geospatial.Vectors.Point screenPoint)
		{
			Point worldCoordinate = ConvertScreenPointToWorldCoordinate(screenPoint);
			return new HitTestArgs(worldCoordinate, this.LiveScreenRaster);
		}

	}
}
