using System;
using System.Collections.Generic;
using System.Numerics;
using Geospatial.Rasters;
using Geospatial.Rasters.Convolution;
using Geospatial.Rendering.Layers;
using Geospatial.Systems.Shapes;
using Geospatial.Vectors;

namespace Geospatial.Rendering.TiledRenderingSystem
{
    public partial class PyramidedTileCanvas : ITileCanvas
    {
        /// <summary>
        /// The stack holds PyramidLevelCount + 1 levels, indices 0 to 22 inclusive.
        /// </summary>
        public const int PyramidLevelCount = 22;

        /// <summary>
        /// Each level halves the cell size of the level before it, so level k has cell size base /
        /// 2^k.
        /// </summary>
        public const int PyramidLevelStep = 2;

        #region public fields

        public ICanvas Canvas
        {
            get;

            private init;
        }

        #endregion

        #region Raster fields

        public RasterDefinition CanvasWorldRaster { get; private set; }

        public double CellSize => CanvasWorldRaster.IsNull() ? double.NaN : CanvasWorldRaster.CellSize;

        public PyramidLevel? PyramidLevel { get; set; }

        #endregion

        #region transform fields

        /// <summary>
        /// The live zoom and pan transform. Every change to it is copied to Canvas.Transformation.
        /// </summary>
        private TransformationMatrix3x3D _transform;


        public TransformationMatrix3x3D Transform => _transform;

        #endregion

        #region Pyramid Level fields

        private List<PyramidLevel>? _pyramidLevels;

        public IReadOnlyList<PyramidLevel>? PyramidLevels => _pyramidLevels;

        /// <summary>
        /// The base cell size that all levels are derived from. It is fixed until the levels are
        /// initialised again.
        /// </summary>
        private double _originCellSize;

        /// <summary>
        /// The net shift applied since initialisation, added into the index of every newly
        /// generated level.
        /// </summary>
        private int _shiftFromOrigin;

        #endregion

        #region Construction logic

        public PyramidedTileCanvas(ICanvas canvas)
        {
            Canvas = canvas;

            _transform = new TransformationMatrix3x3D();
            // Pushes the starting transform to the canvas so the two agree from the start.
            Canvas.Transformation = _transform.AsMatrix3x3();
        }

        #endregion

        #region Pyramid Levels

        /// <summary>
        /// Shifts the stack of pyramid levels by a number of levels.
        /// </summary>
        /// <param name="shift"></param>
        public void ShiftPyramidLevels(int shift)
        {
            // A shift needs initialised levels. _pyramidLevels is dereferenced with ! below.
            if (shift == 0)
            {
                return;
            }

            // A negative shift drops levels from the coarse front and adds finer levels at the
            // end, keeping the count at 23.
            if (shift < 0)
            {
                for (int i = shift; i < 0; i++)
                {
                    _pyramidLevels!.RemoveAt(0);

                    // '_shiftOrigin + pyramidlevelscount' corresponds to the numerical index of the last pyramid level.
                    // shift may be thought of the signed distance between the current and the new stack.
                    // For example if the conceptual index of the last pyramid level in the current stack is L, and the new stack is at shift = -2S,
                    // the new conceptual index of the last everntual pyramid level is L - 2S.
                    // The offset of -i addresses the construction sub-loop of shifts, where 0 correponds to the first index after the shifted stack, and
                    // S - 1 corresponds to the last level of the new stack.
                    // the work then is to (1) offset the conceptual index by (_shiftOrigin + pyramidlevelscount), then apply (-i) relative offset, and then apply -shift absolute shift (making negative).
                    _pyramidLevels.Add(GeneratePyramidLevel(_originCellSize, shift, PyramidLevelCount - _shiftFromOrigin + i - shift + 1));
                }
            }
            else
            {
                // A positive shift drops levels from the fine end and inserts coarser levels at
                // the front, so index 0 stays the coarsest.
                for (int i = 1; i <= shift; i++)
                {
                    _pyramidLevels!.RemoveAt(_pyramidLevels.Count - 1);

                    // '-(_shiftOrigin + i)' corresponds to the conceptual stack index of the i-th pyramid level in the new stack.
                    _pyramidLevels.Insert(0, GeneratePyramidLevel(_originCellSize, shift, -(_shiftFromOrigin + i)));
                }
            }

            // This is updated only after the loops, so GeneratePyramidLevel sees the old value
            // while it builds the new levels.
            _shiftFromOrigin += shift;
        }

        /// <summary>
        /// Initialises only on the first call. Once levels exist, later extents are ignored.
        /// </summary>
        public void TryCheckInitializePyramidLevels(Extent extent)
        {
            if (PyramidLevels is not null)
            {
                return;
            }

            InitializePyramidLevels(extent);
        }

        public void InitializePyramidLevels(Extent defaultExtent)
        {
            // A zero width would make the base cell size infinite, so it returns and leaves the
            // levels null.
            if (Canvas.ActualWidth == 0)
            {
                // I need a valid canvas size.
                return;
            }

            // The base level's 1:1 pixel level corresponds to the greater of the dimensions.
            double baseCellSize = GetTargetBasePyramidCellSize(defaultExtent);

            // Resets the shift, so any earlier shifting is discarded.
            _originCellSize = baseCellSize;
            _shiftFromOrigin = 0;

            _pyramidLevels = new List<PyramidLevel>();

            for (int i = 0; i <= PyramidLevelCount; i++)
            {
                _pyramidLevels.Add(GeneratePyramidLevel(baseCellSize, 0, i));
            }
        }

        private PyramidLevel GeneratePyramidLevel(double baseCellSize, int shift, int pyramidLevelIndexOffsetRelativeToBase)
        {
            // For example, a base of 100 at offset 3 gives 100 / 2^3 = 12.5 per cell and a 3200
            // tile size.
            double cellSize = baseCellSize / Math.Pow(
                                                      PyramidLevelStep,
                                                      pyramidLevelIndexOffsetRelativeToBase);
            double tileSize = cellSize * 256;

            var tileRasterDef = new RasterDefinition(
                                                     new Point(
                                                               0,
                                                               0),
                                                     tileSize,
                                                     1,
                                                     1);

            var rasterDef = new RasterDefinition(
                                                 new Point(
                                                           0,
                                                           0),
                                                 cellSize,
                                                 1,
                                                 1);

            // Throws if the computed cell size produces an invalid raster, for example at very
            // large offsets.
            if (!tileRasterDef.IsValid() || !rasterDef.IsValid())
            {
                throw new InvalidOperationException();
            }

            // The stored level is the offset plus the requested shift plus the current total
            // shift.
            return new PyramidLevel(pyramidLevelIndexOffsetRelativeToBase + shift + _shiftFromOrigin, rasterDef, tileRasterDef);
        }

        /// <summary>
        /// Gets the cell size for the base pyramid level from the view of the layer.
        /// </summary>
        public double GetTargetBasePyramidCellSize(Extent targetExtent)
        {
            // Uses the extent grown by a factor of 4 around its centre, divided by the canvas
            // width in whole pixels.
            return targetExtent.RatioAroundCenter(4).Width / (int) Math.Round(Canvas.ActualWidth);
        }

        /// <summary>
        /// Returns the coarsest level whose cell size fits within the target cell size. Pyramid
        /// levels must be initialised first.
        /// </summary>
        public PyramidLevel GetBestPyramidLevel(RasterDefinition raster)
        {
            double targetCellSize = raster.CellSize;

            // If we want level coarser than any we have, return the coarsest we have
            if (raster.CellSize >= PyramidLevels![0].CellSize)
            {
                return PyramidLevels[0];
            }

            // Uses PyramidLevelCount rather than Count, which relies on the stack always holding
            // exactly 23 levels.
            for (int i = 0; i <= PyramidLevelCount; i++)
            {
                var level = PyramidLevels[i];
                double pyramidCellSize = level.CellSize;

                // pyramid levels are ordered coarse -> fine
                if (targetCellSize >= pyramidCellSize)
                {
                    return PyramidLevels[i];
                }
            }

            // If we want something finer than any we have, return the finest we have
            return PyramidLevels[^1];
        }

        /// <summary>
        /// Gets the raster to use to select and orient tiles in the given pyramid level.
        /// </summary>
        public RasterDefinition GetBestScreenRaster(
            RasterDefinition targetRaster,
            int pyramidLevel)
            => new(targetRaster.Extent, PyramidLevels![pyramidLevel].CellSize);

        /// <summary>
        /// Gets a value representing whether this rendering context is valid.
        /// If the rendering is valid, a layer can begin to load Tiles and its properties can be accessed.
        /// If the rendering is not valid, a layer cannot rellay load any property from the context.
        /// </summary>
        /// <returns></returns>
        public bool IsValid()
        {
            // PyramidLevel can be null here, which counts as not valid.
            if (!HasValidPyramidLevels() || PyramidLevel is null || !PyramidLevel.IsValid())
            {
                return false;
            }

            return CanvasWorldRaster.IsValid();
        }

        public bool HasValidPyramidLevels() => PyramidLevels != null;

        #endregion

        #region Zooming and Translation logic

        /// <summary>
        /// Performs an interactive zoom operation.
        /// </summary>
        /// <param name="centerOnScreenPixel">A point on the window around whicht zoom is performed.</param>
        /// <param name="scale">The factor by which to (-) zoom in/out.</param>
        public void PartialZoom(Point centerOnScreenPixel, double scale)
        {
            // Divides the screen point by the current scale so the zoom centre is in the
            // transform's unscaled coordinates.
            _transform.ExtractScale(out var scalePrev);

            double cx = centerOnScreenPixel.X / scalePrev;
            double cy = centerOnScreenPixel.Y / scalePrev;

            _transform.Scale(scale, cx, cy);
            Canvas.Transformation = _transform.AsMatrix3x3();
        }

        public void CommitZoom() { }

        /// <summary>
        /// Places the canvas on a new window: its world raster starts at upperLeft with one
        /// canvas pixel per cell of the given size, and any partial zoom or pan is dropped, since
        /// the tiles are then placed again for the new window.
        /// </summary>
        public void SetWindow(Point upperLeft, double screenRasterCellSize)
        {
            CanvasWorldRaster = new RasterDefinition(upperLeft, screenRasterCellSize,
                (int)Math.Round(Canvas.ActualHeight), (int)Math.Round(Canvas.ActualWidth));
            _transform = new TransformationMatrix3x3D();
            Canvas.Transformation = _transform.AsMatrix3x3();
        }

        /// <summary>
        /// Only the world raster moves. Screen deltas become world units as cellSize / scale, and Y
        /// is negated because the world Y axis points up.
        /// </summary>
        public void PartialTranslate(Point deltaScreenPixels)
        {
            _transform.Translate(-deltaScreenPixels.X, -deltaScreenPixels.Y);
            Canvas.Transformation = _transform.AsMatrix3x3();

            _transform.ExtractScale(out double scale);
            double deltaWorldX = deltaScreenPixels.X * (CellSize / scale);
            double deltaWorldY = -deltaScreenPixels.Y * (CellSize / scale);
            // The float cast loses precision on very large world coordinates.
            CanvasWorldRaster = CanvasWorldRaster.Translate((float) deltaWorldX, (float) deltaWorldY);
        }

        /// <summary>
        /// Moves the pan out of the canvas transform and into the tile offsets, then repositions
        /// each tile.
        /// </summary>
        public void CommitPartialTranslation(IList<ActiveTile> activeTiles)
        {
            // This must run before the translation is extracted, so the tiles are placed with the
            // reset translation values.
            ResetTranslation();
            _transform.ExtractTranslation(out double tx, out double ty);
            _transform.ExtractScale(out double scale);

            for (int i = 0; i < activeTiles.Count; i++)
            {
                SetTilePositioning(activeTiles[i].RenderTile, tx, ty, scale);
            }

            // Positions change without any shape being added or removed, so a full redraw is
            // requested.
            Canvas.Invalidate();
        }

        private void ResetTranslation()
        {
            _transform.ResetTranslation();
            Canvas.Transformation = _transform.AsMatrix3x3();
        }

        #endregion

        #region Tile properties

        /// <summary>
        /// Positions all tiles currently rendered in the containing window.
        /// </summary>
        public void RefreshAllTilePositioningAndScales(IList<ActiveTile> activeTiles)
        {
            foreach (var tile in activeTiles)
            {
                SetTilePositioningAndScale(tile.RenderTile);
            }

            // Redraws once after all tiles are positioned, not after each one.
            Canvas.Invalidate();
        }

        /// <summary>
        /// Positions the given tile relative to this renderingContext.
        /// </summary>
        public void SetTilePositioningAndScale(RenderTile tile)
        {
            SetTilePositioning(tile);
            SetTileScaling(tile);
        }

        /// <summary>
        /// Positions a tile with the current render context values for all calculations.
        /// This is useful because Tile positioning depends on the global translation and scale of a renderContext,
        /// but tile positions themselves are not updated on most zoom/translation actions.
        /// </summary>
        private void SetTilePositioning(RenderTile tile)
        {
            _transform.ExtractTranslation(out double tx, out double ty);
            _transform.ExtractScale(out double scale);

            SetTilePositioning(tile, tx, ty, scale);
        }

        private void SetTilePositioning(RenderTile tile, double translationX, double translationY, double scale) =>
            ITileCanvas.SetTilePositioning(
                                           CanvasWorldRaster,
                                           tile,
                                           translationX,
                                           translationY,
                                           scale,
                                           GetTileScale(tile));

        private void SetTileScaling(RenderTile tile)
        {
            double tileScale = GetTileScale(tile);

            tile.Image.Scale = new Vector3(
                                           (float) tileScale,
                                           (float) tileScale,
                                           1.0f);

            // Scales around the tile's top-left corner so its canvas offset stays the anchor.
            tile.Image.CenterPoint = new Vector3(0, 0, 0f);
        }

        /// <summary>
        /// For example, a tile from a level with cell size 4 shown on a level with cell size 1 gets
        /// scale 4. PyramidLevel must be set.
        /// </summary>
        private double GetTileScale(RenderTile tile) => tile.PyramidLevel.CellSize / PyramidLevel!.CellSize;

        #endregion

        /// <summary>
        /// Screen Y increases downward, so it is subtracted from Top.
        /// </summary>
        public Point ConvertScreenPointToWorldCoordinate(Point screenPixel)
        {
            _transform.ExtractScale(out double scale);

            double deltaWorldX = screenPixel.X * (CellSize / scale);
            double deltaWorldY = screenPixel.Y * (CellSize / scale);
            return new Point(
                             CanvasWorldRaster.Left + deltaWorldX,
                             CanvasWorldRaster.Top - deltaWorldY);
        }
    }
}
