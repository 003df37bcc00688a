using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility;
using Parallel = Utility.Parallel;
using Utility.Extensions;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Representation of a ramp for colorizing a surface.
    /// </summary>
    public class InterpolatedSurfaceFill
    {
        private const string SurfaceFillTag = "SurfaceFill";
        private const string ColorsTag = "Colors";
        private const string ValuesTag = "Values";
        private const string StretchedTag = "Stretched";
        private const string RegenerateForScreenTag = "RegenerateForScreen";
        private const string AlphaTag = "AlphaTag";

        #region Fields

        /// <summary>
        /// Backing field for surface fill alpha.
        /// </summary>
        private byte _alpha;

        /// <summary>
        /// Surface fill interplation values fed to rasterization process.
        /// </summary>
        private double[] _interpolationValues;

        /// <summary>
        /// Colors for this surface fill.
        /// </summary>
        private Color[] _interpolationColors;

        /// <summary>
        /// Colors for this surface fill in ARGB format.
        /// </summary>
        private Int32[] _interpolationColorsARGB;

        /// <summary>
        /// Values percentiles that users can access.
        /// </summary>
        private double[] _rawInterpVals;

        /// <summary>
        /// Color percentiles for use in hash color lookups.
        /// </summary>
        private Color[] _rawColorVals;

        /// <summary>
        /// Written only by ParallelPaint when RegenerateForScreen is set. It holds the breaks from
        /// the most recent per-screen recompute.
        /// </summary>
        private double[] _recentlyComputedHistoValues;

        #endregion

        #region Custom Properties

        /// <summary>
        /// Gets/sets a value indicating whether numerically zero values should be rendered as no-data values.
        /// </summary>
        public bool RenderZeroAsNoData { get; set; }

        /// <summary>
        /// Gets a value indicating whether recalculation of the values or breaks should occur every time the map bounds change.
        /// </summary>
        public bool RegenerateForScreen { get; }

        /// <summary>
        /// Gets or sets a value indicating the transparent-to-opaque color scaling.
        /// </summary> 
        public byte Alpha
        {
            get { return _alpha; }
            set
            {
                if (_alpha == value)
                    return;

                _alpha = value;
                // During construction Colors or ColorValues are still null here, so
                // CreateColorsArray returns early and runs again at the end of the constructor.
                CreateColorsArray();
            }
        }

        /// <summary>
        /// Gets a value indicating the underlying values that represent a color.
        /// </summary>
        public double[] ColorValues { get;  }

        /// <summary>
        /// Gets the percentile colors that represent this surface fill.
        /// </summary>
        public List<Color> Colors { get; }

        /// <summary>
        /// Gets the true minimum value of the values that represent this surface fill's full underlying range.
        /// </summary>
        public double MinValue
        {
            // First and last raw breaks. These are the true range only when ColorValues are
            // ascending.
            get { return _rawInterpVals.First(); }
        }

        /// <summary>
        /// Gets the true maximum value of the values that represent this surface fill's full underlying range. 
        /// </summary>
        public double MaxValue
        {
            get { return _rawInterpVals.Last(); }
        }

        /// <summary>
        /// Gets or sets a value indicating whether this range should be rendered as one continuous color scale.
        /// </summary>
        public bool IsStretchedRamp { get; private set; }

        #endregion

        #region Creation

        /// <summary>
        /// Create a default, monochrome color map.
        /// </summary>
        public static InterpolatedSurfaceFill DefaultSurfaceFill()
        {
            // White at 0 and black at 100, stretched, and not regenerated per screen.
            return new InterpolatedSurfaceFill(new[] { System.Windows.Media.Colors.White, System.Windows.Media.Colors.Black }, new[] { 0.0, 100 }, true, false);
        }

        /// <summary>
        /// Estimate a surface fill range for the given spatial raster and the corresponding colors to be used on its histogram.
        /// </summary>
        /// <param name="raster">Raster to estimate.</param>
        /// <param name="colors">Colors to use.</param>
        public static InterpolatedSurfaceFill EstimateFrom(IResample<float> raster, IEnumerable<Color> colors)
        {
            // Only this overload checks for a finite extent. The overloads that take an extent use
            // it as given.
            var topoExtent = raster.ValidExtent;
            if (!topoExtent.IsFinite())
                throw new ArgumentException("Input raster spans some infinite range, must call another InterpolatedSurfaceFill method to provide a range.");

            // Grows with the square root of the area over 10,000. For example, area 1e10 gives
            // sqrt(1e6) = 1000.
            var approxCells = Math.Sqrt(topoExtent.Area / (1000d * 1000d / 100)); // 0.1 mile cell size
            const int bins = 1024;
            var interpModeUsed = InterpolationMode.Nearest;
            const float noDataEstimate = -9999;  // could be problem - eh. 

            var histogram = Histogram.ComputeFrom(raster.Resample(new ResampleArgs(new RasterDefinition(topoExtent, approxCells), interpModeUsed)), bins, approxCells, noDataEstimate);

            // Create a new ramp with this info.
            return new InterpolatedSurfaceFill(colors, histogram, true, false);
        }

        /// <summary>
        /// Estimate a surface fill range for the given spatial raster and the corresponding colors to be used on its histogram.
        /// </summary>
        /// <param name="raster">Raster to estimate.</param>
        /// <param name="resampleExtent">Extent to compute.</param>
        /// <param name="colors">Colors to use.</param>
        public static InterpolatedSurfaceFill EstimateFrom(IResample<float> raster, Extent resampleExtent, IEnumerable<Color> colors)
        {
            var topoExtent = resampleExtent;
            
            var approxCells = Math.Sqrt(topoExtent.Area / (1000d * 1000d / 100)); // 0.1 mile cell size
            const int bins = 1024;
            var interpModeUsed = InterpolationMode.Nearest;
            const float noDataEstimate = -9999;  // could be problem - eh. 

            var histogram = Histogram.ComputeFrom(raster.Resample(new ResampleArgs(new RasterDefinition(topoExtent, approxCells), interpModeUsed)), bins, approxCells, noDataEstimate);

            // Create a new ramp with this info.
            return new InterpolatedSurfaceFill(colors, histogram, true, false);
        }

        /// <summary>
        /// Estimate a surface fill range for the given spatial raster and the corresponding colors to be used on its histogram.
        /// </summary>
        /// <param name="data">Raster to estimate.</param>
        /// <param name="resampleFrequency">How frequency to resample.</param>
        /// <param name="resampleExtent">Extent to compute over.</param>
        /// <param name="colors">Colors to use.</param>
        public static InterpolatedSurfaceFill EstimateFrom(ITimeSeriesResampler<float> data, TimeSpan resampleFrequency, Extent resampleExtent, IEnumerable<Color> colors)
        {
            // The first and last entries of Times bound the range. An empty Times yields
            // DateTime.MinValue here and is rejected.
            var minTime = data.Times.FirstOrDefault();
            var maxTime = data.Times.LastOrDefault();
            if (minTime == DateTime.MinValue || maxTime == DateTime.MaxValue)
                throw new ArgumentException(nameof(data));

            var resampleTimesteps = new List<DateTime>();
            var time = minTime;
            // The do-while always samples minTime, even when it equals maxTime, and the last step
            // can fall short of maxTime. For example, 00:00 to 05:00 every 2 h gives 00:00, 02:00
            // and 04:00. resampleFrequency must be positive for the loop to end.
            do
            {
                resampleTimesteps.Add(time);
                time += resampleFrequency;
            } while (time <= maxTime);

            return EstimateFrom(data, resampleTimesteps, resampleExtent, colors);
        }

        /// <summary>
        /// Estimate a surface fill range for the given spatial raster and the corresponding colors to be used on its histogram.
        /// </summary>
        /// <param name="data">Data source to estimate.</param>
        /// <param name="resampleTimesteps">Times to estimate ramp.  Will produce un-handled exceptions if times are invalid or insufficient.</param>
        /// <param name="resampleExtent">Extent to compute over.</param>
        /// <param name="colors">Colors to use.</param>
        public static InterpolatedSurfaceFill EstimateFrom(ITimeSeriesResampler<float> data, IList<DateTime> resampleTimesteps, Extent resampleExtent, IEnumerable<Color> colors)
        {
            var topoExtent = resampleExtent;

            var approxCells = Math.Sqrt(topoExtent.Area / (1000d * 1000d / 100)); // 0.1 mile cell size
            const int bins = 1024;
            var interpModeUsed = InterpolationMode.Nearest;
            const float noDataEstimate = -9999;  // could be problem - eh. 
            var resampleArgs = new RasterDefinition(topoExtent, approxCells);
            var resampledData = new List<IList<float>>();
            var resampleArg = new ResampleArgs(resampleArgs, interpModeUsed);
            // Every timestep is resampled on the same grid, so all slices feed one histogram.
            foreach ( var time in resampleTimesteps)
                resampledData.Add(data.Resample(resampleArg, time)); 

            var histogram = Histogram.ComputeFrom(resampledData, bins, approxCells, noDataEstimate); // no data estimate could be wrong.

            // Create a new ramp with this info.
            return new InterpolatedSurfaceFill(colors, histogram, true, false);
        }

        #endregion

        /// <summary>
        /// Creates a new instance of <see cref="InterpolatedSurfaceFill"/>.
        /// </summary>
        /// <param name="colors">The colors to interpolate between.</param>
        /// <param name="values">The values for each respective color.</param>
        /// <param name="isStretched">Gets a value indicating one more color value should be added to the interpolations to create non-gradual color changes.</param>
        /// <param name="regenForScreen">If set to true, this color map will be updated for every new map.</param>
        /// <param name="alpha">Transparent-to-opaque color scaling.</param>
        /// <exception cref="ArgumentNullException">
        /// Thrown if either <paramref name="colors" /> or <paramref name="values" /> are
        /// <c>null</c>.  If the <paramref name="colors" /> and <paramref name="values" /> counts differ, the values will be synthesized from the <paramref name="values" />.
        /// </exception>
        public InterpolatedSurfaceFill(IEnumerable<Color> colors, IEnumerable<double> values, bool isStretched = true, bool regenForScreen = false, byte alpha = 255)
        {
            if (colors == null)
            {
                throw new ArgumentNullException(nameof(colors));
            }

            if (values == null)
            {
                throw new ArgumentNullException(nameof(values));
            }

            Alpha = alpha;
            Colors = colors.ToList();
            IsStretchedRamp = isStretched;
            // With one value per colour, values are used as given and must be ascending for the
            // lookups in Color and ColorARGB. Otherwise the breaks are recomputed as quantiles of
            // values, one per colour.
            if ( values.Count() == Colors.Count)
            {
                ColorValues = values.ToArray();
            }
            else
            {
                // Reached only when the counts differ. values.Min() throws if values is empty
                // while colors is not.
                var histogram = new Histogram(values.Min(), values.Max());
                histogram.AddQuantiles(1, values.ToList());
                ColorValues = MakeValuesArray(histogram, colors.Count());
            }

            RegenerateForScreen = regenForScreen;
            CreateColorsArray();
        }

        /// <summary>
        /// Creates a new instance of <see cref="InterpolatedSurfaceFill"/>.
        /// </summary>
        /// <param name="colors">The colors to interpolate between.</param>
        /// <param name="histogram">The values for each respective color.</param>
        /// <param name="isStretched">Gets a value indicating one more color value should be added to the interpolations to create non-gradual color changes.</param>
        /// <param name="regenForScreen">If set to true, this color map will be updated for every new map.</param>
        /// <param name="alpha">Transparent-to-opaque color scaling.</param>
        /// <exception cref="ArgumentNullException">
        /// Thrown if either <paramref name="colors" /> or <paramref name="histogram" /> are
        /// <c>null</c>.
        /// </exception>
        public InterpolatedSurfaceFill(IEnumerable<Color> colors, Histogram histogram, bool isStretched = true, bool regenForScreen = false, byte alpha = 255)
        {
            if (colors == null)
            {
                throw new ArgumentNullException(nameof(colors));
            }
            if (histogram == null)
            {
                throw new ArgumentNullException(nameof(histogram));
            }

            Alpha = alpha;
            IsStretchedRamp = isStretched;
            RegenerateForScreen = regenForScreen;

            // One break per colour from the histogram quantiles, or evenly spaced breaks from 0
            // to 1 when the histogram IsNull.
            ColorValues = MakeValuesArray(histogram, colors.Count());
            // With a single break only the first colour is kept, so the counts match and
            // CreateColorsArray takes its one-colour path.
            if (ColorValues.Length == 1)
            {
                Colors = new List<Color>();
                Colors.Add(colors.First());
            }
            else
            {
                Colors = colors.ToList();
            }
                
            CreateColorsArray();
        }

        /// <summary>
        /// Converts the equal-sized <see cref="ColorValues"/> to two times relative length interpolated set for a smoother transition.
        /// </summary>
        /// <returns></returns>
        private double[] MakeValuesArray(Histogram histogram, int clrCount)
        {
            if (histogram.IsNull())
                return clrCount <= 2 ? new double[] {0, 1} : Enumerable.Range(0, clrCount).Select(i => i / (double)(clrCount - 1)).ToArray();

            return histogram.ComputeQuantiles(clrCount);
        }

        /// <summary>
        /// Updates internal fields with values from original user inputs.
        /// </summary>
        private void CreateColorsArray()
        {
            // With no colours or no breaks the tables keep their previous contents, which is null
            // on a new instance.
            if (Colors.IsNullOrEmpty() || ColorValues.IsNullOrEmpty())
            {
                return;
            }
            // One colour means one entry in each table, so every value maps to it. Its alpha is
            // scaled by Alpha: A=255 with Alpha=128 gives 128.
            if(Colors.Count == 1)
            {
                var origColor = Colors.First();
                var fauxColor = System.Windows.Media.Color.FromArgb((byte) Math.Round(Alpha / 255.0 * origColor.A), origColor.R, origColor.G, origColor.B);
                _interpolationValues = new double[1];
                _interpolationColors= new Color[1];
                _interpolationColorsARGB = new int[1];
                _interpolationValues[0] = ColorValues[0];
                _interpolationColors[0] = fauxColor;
                _interpolationColorsARGB[0] = fauxColor.ToARGB();
                _rawColorVals = new Color[1];
                _rawInterpVals= new double[1];
                _rawInterpVals[0] = ColorValues[0];
                _rawColorVals[0] = fauxColor;
            }
            else
            {
                // 256 entries per adjacent colour pair, plus a trailing block of 256 when not
                // stretched. For example, 3 colours give 512 entries stretched and 768 not
                // stretched.
                var interpCount = (Colors.Count - 1)*256;
                if (!IsStretchedRamp)
                    interpCount += 256;
                // Array.Resize allocates when the array is null and otherwise keeps the old
                // contents up to the new length.
                Array.Resize(ref _interpolationValues, interpCount);
                Array.Resize(ref _interpolationColors, interpCount);
                Array.Resize(ref _interpolationColorsARGB, interpCount);

                // Set raw values
                Array.Resize(ref _rawColorVals, Colors.Count);
                Array.Resize(ref _rawInterpVals, Colors.Count);
                int colorInd = 0;
                for (var i = 1; i < Colors.Count; i++)
                {
                    var colorA = Colors[i - 1];
                    var colorB = Colors[i];
                    // j reaches 255, so unitDelta reaches 1 and each segment ends exactly on the
                    // next break's value and colour. The next segment then starts with that same
                    // value. For example, breaks 0 and 10 give 0, 10/255, …, 10.
                    for (var j = 0; j <= 255; j++)
                    {
                        float unitDelta = j/255f;
                        // A non-stretched ramp holds colorA and ColorValues[i-1] across the whole
                        // block, so colours change in flat steps instead of a gradient.
                        if (!IsStretchedRamp)
                            unitDelta = 0f;
                        float unitDeltaInv = 1f - unitDelta;
                        _interpolationValues[colorInd] =
                            ColorValues[i - 1]*unitDeltaInv + ColorValues[i]*unitDelta;
                        _interpolationColors[colorInd] = System.Windows.Media.Color.FromArgb(
                            (byte) Math.Round(Alpha / 255.0 * (colorA.A*unitDeltaInv + colorB.A*unitDelta)),
                            (byte) (colorA.R*unitDeltaInv + colorB.R*unitDelta),
                            (byte) (colorA.G*unitDeltaInv + colorB.G*unitDelta),
                            (byte) (colorA.B*unitDeltaInv + colorB.B*unitDelta));
                        _interpolationColorsARGB[colorInd] = _interpolationColors[colorInd].ToARGB();

                        ++colorInd;
                    }
                }

                if (!IsStretchedRamp)
                {
                    // The trailing 256 entries all hold the last colour, with its alpha scaled by
                    // Alpha.
                    var lastColor = Colors.Last();
                    for (var j = 0; j <= 255; j++)
                    {
                        _interpolationColors[colorInd] = System.Windows.Media.Color.FromArgb(
                            (byte)Math.Round(Alpha / 255.0 * lastColor.A),
                            lastColor.R,
                            lastColor.G,
                            lastColor.B);
                        _interpolationColorsARGB[colorInd] = _interpolationColors[colorInd].ToARGB();
                        ++colorInd;
                    }
                }

                // In this branch the raw colours stay unscaled, and only the interpolated tables
                // carry Alpha.
                for (int i = 0; i < Colors.Count; i++)
                {
                    _rawColorVals[i] = Colors[i];
                    _rawInterpVals[i] = ColorValues[i];
                }
            }
        }

        /// <summary>
        /// Obtain the color, as defined by interpolated ramp.
        /// </summary>
        /// <param name="value">Value to convert to color.</param>
        /// <returns>See: Summary</returns>
        public Color Color(double value)
        {
            // Needs _interpolationValues in ascending order. On a miss the complement gives the
            // next larger entry. Values above the last entry clamp to the last colour, and values
            // below the first get index 0.
            var indexVal = Array.BinarySearch(_interpolationValues, value);
            if (indexVal < 0)
            {
                indexVal = ~indexVal;
                if (indexVal == _interpolationValues.Length)
                    --indexVal;
            }
            return _interpolationColors[indexVal];
        }

        /// <summary>
        /// Obtain the color, as defined by interpolated ramp.
        /// </summary>
        /// <param name="value">Value to convert to color.</param>
        /// <returns>See: Summary</returns>
        public int ColorARGB(double value)
        {
            // Values at or below the first break take the first colour. NaN fails every comparison
            // and ends with the last colour.
            if(value <= _rawInterpVals[0])
            {
                return _interpolationColorsARGB[0];
            }
            else
            {
                int maxInd = _interpolationColorsARGB.Length;
                for (int i = 1; i < _rawInterpVals.Length; i++)
                {
                    if(_rawInterpVals[i] >= value)
                    {
                        var upper = _rawInterpVals[i];
                        var lower = _rawInterpVals[i - 1];
                        // Because i is the first break at or above value, lower < value <= upper
                        // holds for ascending breaks. So frac is in (0, 1] and the divisor is
                        // never zero. For example, breaks 0, 10, 20 and value 15 give i=2,
                        // frac=0.5 and index 256 × 1.5 = 384.
                        var frac = (value - lower) / (upper - lower);
                        var assigned = (int)(256 * (i - 1 + frac));
                        // frac = 1 on the last segment gives one past a stretched table. For
                        // example, 3 breaks with value at the top give 512, which is clamped to
                        // 511.
                        if (assigned >= maxInd)
                            return _interpolationColorsARGB[maxInd - 1];
                        return _interpolationColorsARGB[(int)(256 * (i - 1 + frac))];
                    }
                }
                // Values above the top break take the last entry.
                return _interpolationColorsARGB[maxInd - 1];
            }
        }

        /// <summary>
        /// Gets a list of the current histo values that this color scale has been using for colorization.
        /// </summary>
        /// <returns></returns>
        public double[] GetMostRecentValuesForDisplay()
        {
            // Per-screen breaks are reported only after a paint has produced them. Until then this
            // returns the fixed ColorValues.
            if (RegenerateForScreen && _recentlyComputedHistoValues != null)
                return _recentlyComputedHistoValues;
            
            return ColorValues;
        }

        /// <summary>
        /// Paint the given items with the given data, using a thread safe in-memory buffer.  
        /// </summary>
        /// <param name="nodata">Values to ignore.</param>
        /// <param name="values">Values to plot.</param>
        /// <param name="outputColorBuf">Color output in ARGB format.</param>
        public void ParallelPaint(float nodata, Memory<float> values, Memory<int> outputColorBuf)
        {
            // The painting works on whole arrays, so pooled slices are copied in and back out.
            var outArray = outputColorBuf.ToArray();
            ParallelPaint(nodata, values.ToArray(), outArray);
            outArray.CopyTo(outputColorBuf);
        }

        public void ParallelPaint(float nodata, float[] values, int[] outputColorBuf)
        {
            // Breaks come only from the values in this buffer, one per colour. The inner fill is
            // built with regenForScreen false, so it paints directly and does not recurse.
            if (RegenerateForScreen)
            {
                // Histogram Approach
                var shortHisto = Histogram.ComputeFrom(values, _rawInterpVals.Length - 1, 1, nodata);
                var homebrew = new InterpolatedSurfaceFill(Colors, shortHisto, IsStretchedRamp, false) { RenderZeroAsNoData = RenderZeroAsNoData };
                homebrew.ParallelPaint(nodata, values, outputColorBuf);
                // Null-propagated, so a fill without ColorValues leaves the display values null
                // and GetMostRecentValuesForDisplay falls back to ColorValues.
                _recentlyComputedHistoValues = homebrew.ColorValues?.ToArray();
            }
            else
            {
                // directly assign colors
                if (RenderZeroAsNoData)
                {
                    Parallel.SmartFor(values.Count(), (start, finish) =>
                    {
                        for (int i = start; i <= finish; ++i)
                        {
                            var test = values[i];
                            // Exact float comparison. Cells equal to nodata or 0 keep whatever
                            // outputColorBuf already held.
                            if (test == nodata || test == 0f) continue;
                            outputColorBuf[i] = ColorARGB(test);
                        }
                    }, 4000);
                }
                else
                {
                    Parallel.SmartFor(values.Count(), (start, finish) =>
                    {
                        for (var i = start; i <= finish; ++i)
                        {
                            if (values[i] != nodata)
                            {
                                outputColorBuf[i] = ColorARGB(values[i]);
                            }
                        }
                    }, 4000);
                }
            }
        }

        /// <summary>
        /// Creates a copy of this surface fill.
        /// </summary>
        /// <returns>Copy of this surface fill.</returns>
        public InterpolatedSurfaceFill Clone()
        {
            // Colors and ColorValues have matching counts, so the breaks are copied rather than
            // recomputed. Both are copied into new collections, so later edits to this instance's
            // Colors do not reach the copy.
            return new InterpolatedSurfaceFill(Colors, ColorValues, IsStretchedRamp, RegenerateForScreen, Alpha) { RenderZeroAsNoData = RenderZeroAsNoData };
        }
    }
}
