/*
 * Drives a PyramidedTileManager through timed runs. The space run sets a window from a raster
 * bounding the extent. The time run frames a layer and cycles its profile index through every
 * profile for a number of repeats. Both runs require the manager's RenderContext.
 */
using System;
using System.Threading;
using System.Threading.Tasks;
using Geospatial.Rasters;
using Geospatial.Rendering.Layers;
using Utility.Progress;

namespace Geospatial.Rendering.TiledRenderingSystem
{
    public static class TileManagerBenchmarks
    {
        #region Benchmarks

        public static async Task BenchmarkAllSpace(
            PyramidedTileManager tm,
            ProgressReporter? prog = null)
        {
            // The full valid extent is used, with 1000 frames and 25 substeps.
            await BenchmarkSpace(tm, tm.RenderContext.ValidExtent, 1000, 25, prog);
        }

        public static async Task BenchmarkSpace(
            PyramidedTileManager tm,
            Vectors.Extent fullExtent,
            int nFrames,
            int nSubsteps,
            ProgressReporter? prog = null)
        {
            prog ??= ProgressReporter.None();

            var targetContext = tm.RenderContext;
            if (targetContext is null)
            {
                // Without a render context, no window can be set, so the run stops here.
                throw new Exception("No render context - turn a map on.");
            }

            var extentRaster = RasterDefinition.ComputeBoundingRaster(fullExtent, nFrames);

            // The window is set to the extent of the first cell of the bounding raster.
            await tm.SetWindowAsync(extentRaster.CellExtent(0));

            double cellSize = tm.LiveScreenRaster.CellSize;
            var ul = extentRaster.Extent.UpperLeft;
        }

        public static async Task BenchmarkAllTime(
            PyramidedTileManager tm,
            IBandedRenderLayer layer,
            int nRepeats = 100,
            ProgressReporter? prog = null)
        {
            prog ??= ProgressReporter.None();

            var targetContext = tm.RenderContext;
            if (targetContext is null)
            {
                throw new Exception("No render context - turn a map on.");
            }

            // benchmark the whole run

            await tm.SetWindowAsync(layer.ValidExtent.RatioAroundCenter(1.1));

            for (int n = 0; n < nRepeats; n++)
            {
                for (int i = 0; i < layer.ProfileState.ProfileCount; i++)
                {
                    // The ProfileState setter returns early when the index is unchanged, so
                    // ProfileChanged fires only when i differs from the current index. With a
                    // single profile, no pass after the first raises it.
                    layer.ProfileState.CurrentProfileIndex = i;
                }
            }
        }

        /// <summary>
        /// This semaphore lets at most one holder in at a time.
        /// </summary>
        private static readonly Semaphore _semaphore = new Semaphore(
                                                                     initialCount: 1,
                                                                     maximumCount: 1);

        #endregion
    }
}
