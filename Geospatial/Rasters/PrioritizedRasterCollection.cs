using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rasters
{
    /// <summary>
    /// An ordered collection of rasters. This mainly makes sense for things like
    /// lidar where multiple rasters can cover the same area with each other and the
    /// order that they are queried can be meaningful. More generically, this raster implementation
    /// will apply a pre-defined sequence of rules indicating which raster in the collection
    /// to sample from for different geographic doman.
    /// </summary>
    public class PrioritizedRasterCollection : IPrioritizedRasterCollection<float>
    {

        public PrioritizedRasterCollection()
        {
            RasterCollection = new List<IRaster<float>>();
        }

        /// <summary>
        /// Constructor passing in an ordered list of the rasters.
        /// </summary>
        /// <param name="rasters"></param>
        public PrioritizedRasterCollection(params IRaster<float>[] rasters) : this()
        {
            foreach (var r in rasters)
            {
                Add(r);
            }
        }

        /// <summary>
        /// Constructor passing in an ordered list of the rasters as an enumerable
        /// </summary>
        /// <param name="rasters"></param>
        public PrioritizedRasterCollection(IEnumerable<IRaster<float>> rasters) : this()
        {
            foreach (var r in rasters)
            {
                Add(r);
            }
        }

        /// <summary>
        /// The internal raster collection.
        /// </summary>
        public List<IRaster<float>> RasterCollection { get; }

        /// <summary>
        /// For now No Data is always supported.
        /// </summary>
        public float? NoDataValue
            => -9999f;

        /// <summary>
        /// The valid extent is the union of all rasters in the collection.
        /// </summary>
        public Extent ValidExtent
        {
            get
            {
                // An empty collection returns the null extent instead of a union over no extents.
                if (RasterCollection.Count == 0) return Extent.NullExtent;
                return Extent.Union(RasterCollection.Select(ir => ir.RasterDefinition.Extent));
            }
        }

        public void Add(IRaster<float> raster)
        {
            RasterCollection.Add(raster);
        }

        public void Resample(ResampleArgs args, ref float[] outData)
        {
            // The buffer is set to the no-data value once, so an empty collection returns all
            // no-data cells.
            args.EnsureBuffer(ref outData, NoDataValue.GetValueOrDefault());
            if (RasterCollection.Count == 0) return;

            // after initializing the buffer we don't want to reinitialzie it at every iteration
            var noReinitializeArg = args.Clone();
            noReinitializeArg.InitializeBufferToNoData = false;

            for (var i = 0; i < RasterCollection.Count; i++)
            {
                RasterCollection[i].Resample(noReinitializeArg, outData);
                //this is inefficient. We should really just do the query and stitching in one iteration, but since there's
                //not really an efficient way of doing that across layers, we do one at a time.
            }
        }

        ///<inheritdoc/>
        public Histogram ComputeHistogram(int binCt)
        {
            var hist = new List<Histogram>();
            foreach (var r in RasterCollection)
            {
                // Each raster gets its own histogram before merging, so cells where rasters
                // overlap are counted once for every raster covering them.
                hist.Add(Histogram.ComputeFrom(r, binCt, NoDataValue.GetValueOrDefault()));
            }
            return Histogram.MergeHistograms(hist);
        }

        ///<inheritdoc/>
        public Histogram ComputeHistogramFromPyramidLevel(int pyramidLevel, int binCt)
        {
            var hist = new List<Histogram>();
            foreach (var r in RasterCollection)
            {
                // Cell size doubles with each pyramid level; a 0.5 cell size at level 3 becomes
                // 0.5 × 8 = 4.0.
                var cellsize = r.RasterDefinition.CellSize * Math.Pow(2, pyramidLevel);
                hist.Add(Histogram.ComputeFrom(r, cellsize, binCt, InterpolationMode.Nearest, NoDataValue.GetValueOrDefault()));
            }
            return Histogram.MergeHistograms(hist);
        }

        ///<inheritdoc/>
        public Histogram ComputeHistogram(double targetCellSize, int binCt)
        {
            var hist = new List<Histogram>();
            foreach (var r in RasterCollection)
            {
                hist.Add(Histogram.ComputeFrom(r, targetCellSize, binCt, InterpolationMode.Nearest, NoDataValue.GetValueOrDefault()));
            }
            return Histogram.MergeHistograms(hist);
        }

    }
}
