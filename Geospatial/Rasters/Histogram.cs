/*
 * Accumulates area per value range over a fixed number of equal-width bins spanning Minimum to
 * Maximum. The static ComputeFrom overloads share one pattern. A first pass finds the lowest and
 * highest values that are not no-data, and returns NullHistogram if there are none. Otherwise a
 * Histogram is built over that range, and a second pass adds each value's area to the bin BinIndex
 * picks. Instances also take triangle-spread or quantile-spread areas and other histograms
 * re-binned by centre, and their totals feed quantiles, cumulative curves, mean, standard
 * deviation and coarser resampling.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Utility.Extensions;

namespace Geospatial.Rasters
{
    public class Histogram
    {
        /// <summary>
        /// Area per bin; its length is the bin count, fixed at construction and kept by Reset.
        /// </summary>
        private readonly double[] _bins;

        /// <summary>
        /// Derived values that every constructor and Reset recompute from minimum, maximum and bin
        /// count. _delta is the range and _binWidth the range over the bin count. _invBinWidth is
        /// the reciprocal of the width, +∞ when minimum equals maximum. _minBinCenter is the centre
        /// of bin 0, from which BinIndex measures.
        /// </summary>
        private double _minBinCenter;
        private double _minimum;
        private double _maximum;
        private double _delta;
        private double _binWidth;
        private double _invBinWidth;

        /// <summary>
        /// Lowest value represented by the histogram. If there is only one
        /// value represented by the histogram, this will be equal to Maximum
        /// and the BinWidth will be 0.
        /// </summary>
        public double Minimum { get { return _minimum; } }
        public double Maximum { get { return _maximum; } }
        public double HistogramWidth { get { return _delta; } }
        public double BinWidth { get { return _binWidth; } }
        /// <summary>
        /// Area per bin.
        /// </summary>
        public IReadOnlyList<double> BinArea { get { return _bins; } }
        /// <summary>Area of one bin, as BinArea[index].</summary>
        public double Bin(int index) { return _bins[index]; }
        public int BinCount { get { return _bins.Length; } }

        /// <summary>
        /// The minimum value of a sorted set of values will fall here.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public double BinMinimum(int index)
        {
            // Lower edge of a bin: with minimum 10 and width 2, bin 3 starts at 16. The index is
            // not checked, so indices past either end extrapolate.
            return _minimum + _binWidth * index;
        }

        /// <summary>
        /// The maximum value of a sorted set of values will fall here.
        /// </summary>
        public double BinMaximum(int index)
        {
            // Upper edge, equal to the next bin's lower edge: bin 3 above ends at 18.
            return _minimum + _binWidth * (index + 1);
        }

        /// <summary>
        /// The midpoint value of this bin.
        /// </summary>
        /// <param name="index"></param>
        /// <returns></returns>
        public double BinCenter(int index)
        {
            // Centre, which is 17 for bin 3 above; AddHistogram, the mean and the standard
            // deviation all treat a bin's area as sitting here.
            return _minimum + _binWidth * (index + 0.5);
        }

        public bool IsNull()
        {
            return _bins.IsNullOrEmpty();
        }

        /// <summary>
        /// True when every value counted was the same: Minimum equals Maximum (bin width 0).
        /// </summary>
        public bool IsSingleValue()
        {
            return !IsNull() && _maximum == _minimum;
        }

        /// <summary>
        /// Zero bins with minimum and maximum both 0, so BinWidth is 0/0 = NaN. The ComputeFrom
        /// overloads return it when no value passes the no-data test.
        /// </summary>
        public static Histogram NullHistogram()
        {
            return new Histogram(0, 0, Array.Empty<int>(), 0);
        }

        /// <summary>
        /// The range comes from GetMinMax, then one AddArea call per valid value. Every value adds
        /// the same cellArea, so with the default of 1 the bins hold counts.
        /// </summary>
        public static Histogram ComputeFrom(float[] values, int binCt, double cellArea = 1, float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            float rMin = float.MaxValue;
            float rMax = float.MinValue;
            GetMinMax(values, noDataValue, ref rMin, ref rMax);

            // The starting extremes can only stay crossed when no value was accepted, since any
            // accepted value sets rMin to at most itself and rMax to at least itself.
            if (rMin > rMax)
                return NullHistogram();

            Histogram histo = new Histogram(rMin, rMax, binCt);

            for (int vi = 0; vi < values.Length; vi++)
            {
                float value = values[vi];

                if (value != noDataValue)
                {
                    histo.AddArea(value, cellArea);
                }
            }

            return histo;
        }

        /// <summary>
        /// Histogram of the cells of raster (values holds one value per cell) whose centres lie in
        /// polygon; each such cell that is not noDataValue adds the raster's cell area. A null
        /// polygon takes every cell.
        /// </summary>
        public static Histogram ComputeFrom(Memory<float> values, RasterDefinition raster, Polygon polygon, int binCt, float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            // Two passes as in the array overload, both over raster.CellCount entries, so values
            // must hold at least that many. When a mask is present, both passes skip the same
            // cells.
            var span = values.Span;
            bool[] mask = null;
            if (polygon != null)
            {
                mask = new bool[raster.CellCount];
                polygon.Rasterize(raster, mask, PixelRangeOptions.CenterPixelCovered);
            }

            float rMin = float.MaxValue;
            float rMax = float.MinValue;
            for (int i = 0; i < raster.CellCount; i++)
            {
                if ((mask != null && !mask[i]) || span[i] == noDataValue) continue;
                if (span[i] < rMin) rMin = span[i];
                if (span[i] > rMax) rMax = span[i];
            }
            if (rMin > rMax)
                return NullHistogram();

            Histogram histo = new Histogram(rMin, rMax, binCt);
            for (int i = 0; i < raster.CellCount; i++)
            {
                if ((mask != null && !mask[i]) || span[i] == noDataValue) continue;
                histo.AddArea(span[i], raster.CellArea);
            }
            return histo;
        }

        /// <summary>
        /// Same two passes over a 2-D array, tracking the range in double.
        /// </summary>
        public static Histogram ComputeFrom(float[,] values, int binCt, double cellArea = 1, float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            double min = double.MaxValue;
            double max = double.MinValue;

            for (int i = 0; i < values.GetLength(0); i++)
            {
                for (int j = 0; j < values.GetLength(1); j++)
                {
                    float value = values[i, j];
                    if (value != noDataValue)
                    {
                        min = Math.Min(value, min);
                        max = Math.Max(value, max);
                    }
                }
            }

            if (min > max)
                return NullHistogram();

            Histogram histo = new Histogram(min, max, binCt);

            for (int i = 0; i < values.GetLength(0); i++)
            {
                for (int j = 0; j < values.GetLength(1); j++)
                {
                    float value = values[i, j];

                    if (value != noDataValue)
                    {
                        histo.AddArea(value, cellArea);
                    }
                }
            }

            return histo;
        }

        /// <summary>
        /// The range covers all tiles before any area is added, so every tile is binned against the
        /// same Minimum and Maximum.
        /// </summary>
        public static Histogram ComputeFrom(IList<IList<float>> values, int binCt, double cellArea = 1, float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            float rMin = float.MaxValue;
            float rMax = float.MinValue;

            for (int ti = 0; ti < values.Count; ti++)
            {
                GetMinMax(values[ti], noDataValue, ref rMin, ref rMax);
            }

            if (rMin > rMax)
                return NullHistogram();

            Histogram histo = new Histogram(rMin, rMax, binCt);

            for (int ti = 0; ti < values.Count; ti++)
            {
                var tile = values[ti];

                for (int vi = 0; vi < tile.Count; vi++)
                {
                    float value = tile[vi];
                    if (value != noDataValue)
                    {
                        histo.AddArea(value, cellArea);
                    }
                }
            }

            return histo;
        }

        /// <summary>
        /// Only widens the range passed in by ref, which lets callers accumulate it across tiles.
        /// The test uses !=, so a NaN noDataValue excludes nothing, because NaN is unequal to every
        /// value.
        /// </summary>
        private static void GetMinMax(IList<float> values, float noDataValue, ref float min, ref float max)
        {
            for (int vi = 0; vi < values.Count; vi++)
            {
                float value = values[vi];

                if (value != noDataValue)
                {
                    min = Math.Min(value, min);
                    max = Math.Max(value, max);
                }
            }
        }

        /// <summary>
        /// Copies the raster into a tile list and bins it with the raster's cell area.
        /// </summary>
        public static Histogram ComputeFrom(IRaster<float> raster, int binCt, float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            var tiles = IRasterExtensionMethods.CopyData(raster);

            return ComputeFrom(tiles, binCt, raster.RasterDefinition.CellArea, noDataValue);
        }

        /// <summary>
        /// The first pass reuses one buffer through ReadTile's ref argument. The second pass adds
        /// every valid value with the provider's cell area and runs serially, so the += on the
        /// shared bins never runs on two threads at once.
        /// </summary>
        public static Histogram ComputeFrom(ITileProvider<float> tileProvider, int binCt, float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            float rMin = float.MaxValue;
            float rMax = float.MinValue;

            float[] tile = null;
            for (int i = 0; i < tileProvider.TileCount; i++)
            {
                tileProvider.ReadTile(i, ref tile);

                GetMinMax(tile, noDataValue, ref rMin, ref rMax);
            }

            if (rMin > rMax)
                return NullHistogram();

            Histogram histo = new Histogram(rMin, rMax, binCt);

            TileOperations.ProcessTiles(tileProvider, tileProvider.RasterDefinition.Extent, true, (tIdx, rdef, buf) =>
            {
                for (int vi = 0; vi < buf.Length; vi++)
                {
                    float value = buf[vi];

                    if (value != noDataValue)
                    {
                        histo.AddArea(value, tileProvider.RasterDefinition.CellArea);
                    }
                }
            }, Utility.ParallelizationIntent.Serial);

            return histo;
        }

        /// <summary>
        /// This method is NOT efficient.
        /// </summary>
        /// <param name="raster"></param>
        /// <param name="binCt"></param>
        /// <returns></returns>
        public static Histogram ComputeFrom(IResample<float> raster, double cellSize, int binCt,
            InterpolationMode interpMode = InterpolationMode.Nearest,
            float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            // Resamples the valid extent at cellSize, so each resampled cell stands for cellSize²
            // of area; a coarser cellSize reads fewer cells.
            var args = new ResampleArgs(new RasterDefinition(raster.ValidExtent, cellSize), interpMode);
            var resampled = raster.Resample(args);
            return ComputeFrom(resampled, binCt, cellSize * cellSize, noDataValue);
        }

        /// <summary>
        /// Bins the resampler's valid extent on a reduced grid from ComputeRasterDefinition and
        /// pixelCount. Each value adds 1, so bins hold cell counts rather than areas. Both passes
        /// run serially over the tiles.
        /// </summary>
        public static Histogram ComputeTiled(IResample<float> resampler, int pixelCount, int binCount)
        {
            var reducedRasterDef = RasterDefinition.ComputeRasterDefinition(resampler.ValidExtent, pixelCount);
            var raster = resampler.AsRaster(reducedRasterDef);

            float runningMax = float.MinValue;
            float runningMin = float.MaxValue;

            TileOperations.ProcessTiled(raster, resampler.ValidExtent, true, (rdef, buf) =>
            {
                float max;
                float min;
                if (resampler.NoDataValue.HasValue)
                    Utility.Buffers.MaxMin(buf, resampler.NoDataValue.Value, out max, out min);
                else
                    Utility.Buffers.MaxMin(buf, out max, out min);

                runningMax = Math.Max(runningMax, max);
                runningMin = Math.Min(runningMin, min);
            }, Utility.ParallelizationIntent.Serial);

            Histogram histo = new Histogram(runningMin,runningMax,binCount);

            // Without a NoDataValue, ndv stays NaN and the != test below lets every value through.
            float ndv = float.NaN;
            if (resampler.NoDataValue.HasValue)
                ndv = resampler.NoDataValue.Value;

            TileOperations.ProcessTiled(raster, resampler.ValidExtent, true, (rdef, buf) =>
            {
                for (int i = 0; i < buf.Length; i++)
                {
                    float value = buf[i];
                    if(value != ndv)
                    { 
                      histo.AddArea(value, 1);
                    }
                }
            }, Utility.ParallelizationIntent.Serial);

            return histo;
        }

        /// <summary>
        /// Computes a histogram from the raster resampled at the cell size of the given pyramid level.
        /// </summary>
        /// <param name="raster"></param>
        /// <param name="pyramidLevel"></param>
        /// <param name="binCt"></param>
        /// <param name="interpMode"></param>
        /// <returns></returns>
        public static Histogram ComputeFromPyramid(IRaster<float> raster, int pyramidLevel, int binCt,
            InterpolationMode interpMode = InterpolationMode.Nearest,
            float noDataValue = RasterExtensionMethods.DefaultNoDataValue)
        {
            // Each pyramid level doubles the cell size: level 2 of a raster with cell size 5 uses
            // cells of 20, which go to the resampling overload.
            double cellSize = raster.RasterDefinition.CellSize * System.Math.Pow(2, pyramidLevel);
            return ComputeFrom(raster, cellSize, binCt, interpMode, noDataValue);
        }

        /// <summary>
        /// Area Per Histogram Bin (always square units per bin).
        /// </summary>
        /// <param name="histograms"></param>
        /// <returns></returns>
        public static Histogram MergeHistograms(IList<Histogram> histograms)
        {
            // The merged range spans every input's Minimum and Maximum over 256 bins. Each input
            // is then re-binned by AddHistogram, so its total area is kept but moves to the merged
            // bin boundaries.
            double min = double.MaxValue;
            double max = double.MinValue;

            foreach(var h in histograms)
            {
                min = Math.Min(h.Minimum, min);
                max = Math.Max(h.Maximum, max);
            }

            Histogram mergedHistogram = new Histogram(min, max);

            foreach(var h in histograms)
            {
                mergedHistogram.AddHistogram(h);
            }

            return mergedHistogram;
        }

        /// <summary>
        /// Sets only the bin count, leaving minimum, maximum and width at 0 until Reset. Meanwhile
        /// BinIndex sends each value to the first bin (≤ 0) or the last.
        /// </summary>
        public Histogram(int binCount)
        {
            _bins = new double[binCount];
        }
        /// <summary>
        /// Default 256 bins.
        /// </summary>
        /// <param name="min"></param>
        /// <param name="max"></param>
        public Histogram(double minimum, double maximum)
        {
            _minimum = minimum;
            _maximum = maximum;
            _delta = _maximum - _minimum;

            // _bins is still null here, and Array.Resize creates a new array of the requested
            // length. Example: range 0 to 512 gives width 2 and a first centre of 1.
            Array.Resize<double>(ref _bins,256);

            _binWidth = (_maximum - _minimum) / _bins.Count();

            _invBinWidth = 1.0 / _binWidth;

            _minBinCenter = _minimum + _binWidth * 0.5;
        }

        public Histogram(double minimum, double maximum, int binCount)
        {
            _minimum = minimum;
            _maximum = maximum;
            _delta = _maximum - _minimum;

            Array.Resize<double>(ref _bins, binCount);

            _binWidth = (_maximum - _minimum) / _bins.Count();
            _invBinWidth = 1.0 / _binWidth;
            _minBinCenter = _minimum + _binWidth * 0.5;
        }

        /// <summary>
        /// Turns per-bin counts into areas as count × areaPerCell.
        /// </summary>
        public Histogram(double minimum, double maximum, int[] bins, double areaPerCell)
        {
            _minimum = minimum;
            _maximum = maximum;
            _delta = _maximum - _minimum;
            this._bins = new double[bins.Length];
            _binWidth = (_maximum - _minimum) / _bins.Length;
            _invBinWidth = 1.0 / _binWidth;
            _minBinCenter = _minimum + _binWidth * 0.5;

            for (int i = 0; i < bins.Length; i++)
            {
                this._bins[i] = bins[i] * areaPerCell;
            }
        }

        /// <summary>
        /// Copies binArea, so later changes to either array do not reach the other.
        /// </summary>
        public Histogram(double minimum, double maximum, double[] binArea)
        {
            _minimum = minimum;
            _maximum = maximum;
            _delta = _maximum - _minimum;
            this._bins = binArea.ToArray();
            _binWidth = (_maximum - _minimum) / _bins.Length;
            _invBinWidth = 1.0 / _binWidth;
            _minBinCenter = _minimum + _binWidth * 0.5;
        }

        /// <summary>
        /// Keeps the bin count, clears every area and recomputes the derived values for the new
        /// range; this is how a Histogram(int) receives a range.
        /// </summary>
        public void Reset(double minimum, double maximum)
        {
            _minimum = minimum;
            _maximum = maximum;
            _delta = _maximum - _minimum;

            Array.Clear(_bins, 0, _bins.Count());

            _binWidth = (_maximum - _minimum) / _bins.Count();
            _invBinWidth = 1.0 / _binWidth;

            _minBinCenter = _minimum + _binWidth * 0.5;
        }

        /// <summary>
        /// Values outside the range are clamped by BinIndex into the first or last bin.
        /// </summary>
        public void AddArea(double value, double area)
        {
            _bins[BinIndex(value)] += area;
        }

        public void AddArea(int binIndex, double area)
        {
            _bins[binIndex] += area;
        }

        /// <summary>
        /// Spreads a triangle's area by how its linearly interpolated value is distributed. Density
        /// rises linearly from the lowest vertex value to the middle, peaks at 2·area/(highest −
        /// lowest), and falls to zero at the highest. Each bin gets its clipped width times the
        /// density at the clipped midpoint, which is exact for a linear piece. Example over 0..3
        /// with three bins: area 6 and values 0, 1, 3 give bin 0 2, bin 1 3 and bin 2 1, totalling
        /// 6. A NaN vertex adds nothing.
        /// </summary>
        public void AddTriangle(double area, double v0, double v1, double v2)
        {
            if (double.IsNaN(v0) || double.IsNaN(v1) || double.IsNaN(v2))
                return;

            // Sort order according to "value"
            double lowest = v0;
            double miX = v1;
            double highest = v2;
            Utility.MathHelpers.Sort3(ref lowest, ref miX, ref highest);

            // Lowest and Highest define the valid domain of the triangle's
            // distribution density
            int indexLowest = BinIndex(lowest);
            int indexMiX = BinIndex(miX);
            int indexHighest = BinIndex(highest);

            // If all values fall into one bin, add the entire triangle area to that bin.
            if (indexHighest == indexLowest)
            {
                AddArea(indexHighest, area);
                return;
            }

            // invTriangeDomain is the peak density, and dividing it by a half's length gives that
            // half's density slope. A bin's share is therefore its width × the distance of its
            // midpoint from the zero end × this slope.
            double invTriangeDomain = (double)(2.0 * area) / (highest - lowest);
            double invPerSegmentArea;
            // A half of zero width is skipped; the bin holding miX is visited by both halves, each
            // clipped to its own side.
            if ((lowest < miX))
            {
                invPerSegmentArea = invTriangeDomain / (miX - lowest);
                for (int indexOfBin = indexLowest; (indexOfBin <= indexMiX); indexOfBin++)
                {
                    double intervalMinimum = BinMinimum(indexOfBin);
                    double intervalMaximum = BinMaximum(indexOfBin);
                    if ((intervalMinimum < lowest))
                    {
                        intervalMinimum = lowest;
                    }

                    if ((intervalMaximum > miX))
                    {
                        intervalMaximum = miX;
                    }

                    double intervalMidpoint = (double)(intervalMaximum + intervalMinimum) / 2.0;
                    AddArea(indexOfBin, (double)(intervalMaximum - intervalMinimum) * (intervalMidpoint - lowest) * invPerSegmentArea);
                }

            }

            if ((miX < highest))
            {
                invPerSegmentArea = invTriangeDomain / (highest - miX);
                for (int indexOfBin = indexMiX; (indexOfBin <= indexHighest); indexOfBin++)
                {
                    double intervalMinimum = BinMinimum(indexOfBin);
                    double intervalMaximum = BinMaximum(indexOfBin);
                    if ((intervalMinimum < miX))
                    {
                        intervalMinimum = miX;
                    }

                    if ((intervalMaximum > highest))
                    {
                        intervalMaximum = highest;
                    }

                    double intervalMidpoint = (double)(intervalMaximum + intervalMinimum) / 2.0;
                    AddArea(indexOfBin, (double)(intervalMaximum - intervalMinimum) * (highest - intervalMidpoint) * invPerSegmentArea);
                }
            }
        }

        /// <summary>
        /// Contour areas between quantiles (this produces much smoother histos).
        /// Quantiles (sorted) should contain 1st entry containing min and last entry containing max.
        /// </summary>
        /// <param name="quantiles"></param>
        public void AddQuantiles(double surfaceArea, IList<double> quantiles)
        {
            // surfaceArea is split equally among the Count − 1 gaps between consecutive quantiles.
            // Each gap's share is spread uniformly over its span, so a bin gets the share times
            // the fraction of the span it overlaps. At least two sorted entries are needed.
            // Example over 0..4 with width 1: area 10 and quantiles 0, 2, 3 put 2.5 in bins 0 and
            // 1 and 5 in bin 2.
            double areaPerQuad = surfaceArea / (quantiles.Count - 1);

            int binMinInclusiveIndex = BinIndex(quantiles[0]);

            for (int quadIndex = 1; quadIndex < quantiles.Count; quadIndex++)
            {
                int binMaxInclusiveIndex = BinIndex(quantiles[quadIndex]);

                // fill area between pairs of quantiles.
                double quantilePairMinimum = quantiles[quadIndex - 1];
                double quantilePairMaxiumum = quantiles[quadIndex];
                // quantilePairLengthInverse holds the gap's length, the divisor below that turns
                // an overlap into a fraction of the gap.
                double quantilePairLengthInverse = quantilePairMaxiumum - quantilePairMinimum;
                if (quantilePairLengthInverse == 0)
                {
                    // Equal quantiles put the whole pair's share at that single value.
                    _bins[binMaxInclusiveIndex] += areaPerQuad;
                    continue;
                }

                for (int quantilePairIndex = binMinInclusiveIndex; quantilePairIndex <= binMaxInclusiveIndex; quantilePairIndex++)
                {
                    double intervalMinimum = BinMinimum(quantilePairIndex);
                    double intervalMaximum = intervalMinimum + _binWidth;

                    double areaMin = Math.Max(intervalMinimum, quantilePairMinimum);
                    double areaMax = Math.Min(intervalMaximum, quantilePairMaxiumum);

                    double areaContribution = (areaMax - areaMin) / quantilePairLengthInverse * areaPerQuad;

                    _bins[quantilePairIndex] += areaContribution;
                }

                //Completed the area fill for this bin/quantile, so now...
                binMinInclusiveIndex = binMaxInclusiveIndex;
            }
        }

        /// <summary>
        /// Adds each bin of histogram at its centre, so bins are re-binned into this range and any
        /// centre outside it is clamped to an end bin; MergeHistograms relies on this.
        /// </summary>
        public void AddHistogram(Histogram histogram)
        {
            for (int i = 0; i < histogram.BinCount; i++)
            {
                double mass = histogram.BinArea[i];
                double value = histogram.BinCenter(i);
                AddArea(value, mass);
            }
        }

        /// <summary>
        /// Think of these as fill-out or Equal Mass Quantiles. Each quantile consists of the same amount of area/mass.
        /// </summary>
        /// <param name="quantilesCount"></param>
        /// <returns></returns>
        public double[] ComputeQuantiles(int quantilesCount = 1024)
        {
            // A single-valued histogram returns its one value as a one-element array, whatever
            // quantilesCount is; a total area of 0 returns null.
            if (_minimum == _maximum)
            {
                return new double[1] { _maximum };
            }

            double[] quantiles = new double[quantilesCount];
            quantiles[0] = _minimum;

            double areaIncrement = 1.0 / (quantilesCount - 1);
            double totalArea = ComputeArea();

            if (totalArea == 0)
            {
                return null;
            }

            // Targets are evenly spaced area fractions k/(quantilesCount − 1). Each target is
            // placed in the bin whose cumulative fraction first reaches it, interpolated linearly
            // across that bin's width. The while loop only fires in bins with positive area, since
            // the target already exceeds the previous fraction, so its divisor is never zero.
            // Example: range 0..2, areas 1 and 3, three quantiles. Targets 0.5 and 1.0 land in bin
            // 1 (fractions 0.25 to 1.0), at 1 + 0.25/0.75 ≈ 1.333 and at 2.
            double previousCumulativeSum = 0.0;
            int quantileIndex = 1;
            double targetCumulativeSum = areaIncrement;
            double cumulativeSum = 0; // Mass to the left of current quad

            for (int binIndex = 0; binIndex < _bins.Length; binIndex++)
            {
                cumulativeSum += _bins[binIndex];

                double currentCumulativeSum = cumulativeSum / totalArea;

                while (targetCumulativeSum <= currentCumulativeSum)
                {
                    quantiles[quantileIndex] = BinMinimum(binIndex) + (targetCumulativeSum - previousCumulativeSum) / (currentCumulativeSum - previousCumulativeSum) * _binWidth;
                    quantileIndex++;
                    targetCumulativeSum += areaIncrement;
                }

                previousCumulativeSum = currentCumulativeSum;
            }

            // The last entry is set to Maximum whether or not the loop reached it.
            quantiles[quantilesCount - 1] = _maximum;
            return quantiles;
        }

        /// <summary>
        /// Caclulates values along the chart. Plots each point with X=Cumulative Area Sum and Y=Value.
        /// </summary>
        /// <returns></returns>
        public PointCollection ComputeCumulativeValues()
        {
            // One point per bin: X is the area accumulated through that bin and Y is the bin's
            // lower edge.
            PointCollection vals = new PointCollection(_bins.Length, false,false);

            double cumulativeSum = 0;

            for (int i = 0; i < _bins.Length; i++)
            {
                cumulativeSum += _bins[i];
                vals.Add(new Point(cumulativeSum, BinMinimum(i)));
            }

            return vals;
        }

        /// <summary>
        /// The total Area of the histogram. Sum of BinAreas. 
        /// </summary>
        /// <returns></returns>
        public double ComputeArea()
        {
            double sum = 0;

            for (int i = 0; i < _bins.Length; i++)
            {
                sum += _bins[i];
            }

            return sum;
        }

        public double ComputeMean()
        {
            // boffset walks the bin centres as offsets from minimum, and the area-weighted average
            // offset plus minimum is the mean. Example: minimum 0, width 1 and areas 1 and 3 give
            // (0.5 + 4.5) / 4 = 1.25. A total area of zero gives NaN.
            double boffset = _binWidth * 0.5;
            double mean = 0;

            for (int i = 0; i <= _bins.Count() - 1; i++)
            {
                mean += boffset * _bins[i];
                boffset += _binWidth;
            }

            return mean / ComputeArea() + _minimum;
        }

        public double ComputeStandardDeviation()
        {
            // Population standard deviation with each bin's area at its centre. In the example
            // above, (0.5625 + 3 × 0.0625) / 4 = 0.1875, whose square root is about 0.433.
            double m = ComputeMean();
            double var = 0.0;

            for (int i = 0; i < _bins.Length; i++)
            {
                var += Math.Pow(BinCenter(i) - m, 2.0) * _bins[i];
            }

            return Math.Sqrt(var / ComputeArea());
        }

        /// <summary>
        /// Values at or below Minimum go to bin 0, and values at or above Maximum go to the last
        /// bin. Inside, rounding the distance from the first centre in bin widths gives the bin:
        /// with minimum 10 and width 2, 15 gives round(2.0) = 2, the bin [14, 16). Math.Round takes
        /// halves to even, so 12 lands in bin 0 and 14 in bin 2.
        /// </summary>
        public int BinIndex(double value)
        {
            if (value <= _minimum)
            {
                return 0;
            }

            if(value>=_maximum)
            {
                return _bins.Length - 1;
            }

            return (int)Math.Round((value - _minBinCenter) * _invBinWidth);
        }

        /// <summary>
        /// Also reports the bin's edges; at either clamped end these are the first or last bin's
        /// edges, not a bin around the value.
        /// </summary>
        public int BinIndex(double value, out double minInclusive, out double maxExclusive)
        {
            if (value <= _minimum)
            {
                minInclusive = _minimum;
                maxExclusive = _minimum + _binWidth;
                return 0;
            }

            if (value >= _maximum)
            {
                minInclusive = _maximum - _binWidth;
                maxExclusive = _maximum;
                return _bins.Length - 1;
            }

            int bin = (int)Math.Round((value - _minBinCenter) * _invBinWidth);
            minInclusive = _minimum + bin * _binWidth;
            maxExclusive = minInclusive + _binWidth;
            return bin;
        }

        /// <summary>
        /// CurrentBinCount % newBinCount == 0
        /// </summary>
        /// <param name="newBinCount"></param>
        /// <returns></returns>
        public Histogram Resample(int newBinCount)
        {
            // Only merges bins, and the new count must divide the current one exactly: 256 → 64
            // sums each run of 4. The range is unchanged, so BinWidth grows by that factor. An
            // equal count returns a copy, and a larger or non-dividing count throws.
            if (newBinCount == BinCount)
                return this.Clone();

            if (newBinCount > BinCount)
                throw new ArgumentOutOfRangeException(nameof(newBinCount));

            double[] newHisto = new double[newBinCount];

            if (BinCount % newBinCount == 0)
            {
                int multiple = BinCount / newBinCount;
                for (int i = 0; i < newBinCount; i++)
                {
                    int startIdx = i * multiple;
                    for (int k = 0; k < multiple; k++)
                    {
                        newHisto[i] += this.BinArea[startIdx + k];
                    }
                }
            }
            else
            {
                throw new ArgumentOutOfRangeException(nameof(newBinCount));
            }

            return new Histogram(this.Minimum, this.Maximum, newHisto);
        }

        public Histogram Clone()
        {
            // The double[] constructor copies again, so the clone shares no storage with this
            // histogram.
            return new Histogram(this.Minimum, this.Maximum, this.BinArea.ToArray());
        }

        /// <summary>
        /// Prints the histogram as text, one line per bin. Can be useful for debugging.
        /// 
        /// Display as:
        /// ... Min Value
        /// ooooooooooooooooooo     (Bin Center) 0
        /// oooooooooo              (Bin Center) 1
        /// oooo                    (Bin Center) 2
        /// o                       (Bin Center) 3
        /// ... Max Value
        /// 
        /// A "." represents an area that is very small relative to the biggest area.
        /// </summary>
        public string DebugDisplay(bool includeBinCenterText = true, int maxStringWidth = 16)
        {
            StringBuilder sb = new StringBuilder();

            sb.AppendLine("Min: " + Minimum);

            // Bars scale to the largest bin: with width 16, a bin holding a quarter of the largest
            // area prints 4 'o's, and bars that round below 1 print a dot. At least one bin is
            // needed, since Max of an empty sequence throws.
            double maxArea = BinArea.Max();

            for (int i = 0; i < BinCount; i++)
            {
                double binAreaPercent = BinArea[i] / maxArea;

                double barSize = binAreaPercent * maxStringWidth;
                string label = String.Empty;

                if (includeBinCenterText)
                {
                    // The centre is printed with up to six significant digits, padded to eight
                    // characters.
                    label += BinCenter(i).ToString("G6").PadRight(8);
                }

                int barWidth = (int)Math.Round(barSize);

                if (barWidth >= 1)
                    sb.AppendLine(label + new string(Enumerable.Repeat('o', barWidth).ToArray()));
                else
                    sb.AppendLine(label + '.');
            }

            sb.AppendLine("Max: " + Maximum);

            return sb.ToString();
        }
    }

    /// <summary>
    /// Carries a pixel count as a settable property.
    /// </summary>
    public class HistogramConstraint
    {
        public int PixelCount { get; set; }
    }
}
