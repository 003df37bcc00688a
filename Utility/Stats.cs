/*
 * Accumulates summary statistics over raster cell values, counting every inserted value but
 * treating any value equal to NoData as missing. Valid values are summed twice: once shifted by a
 * fixed subtrahend and squared, and once raw and squared. Min, max and counts update on every
 * Insert, InsertRange or Remove. Mean, standard deviation and the no-data fraction are computed
 * lazily from the running sums when a property is read, then cached until the counts change. The
 * static Compute helpers fill a new instance from arrays. Combine merges several instances' sums
 * and counts into one aggregate.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Utility
{
    /// <summary>
/// Summary statistics for a grid of raster values
/// </summary>
    public class Stats
    {
        #region Private Variables

        /// <summary>
        /// Min and Max start at the opposite extremes so the first valid value replaces both; with
        /// no valid input Min stays double.MaxValue and Max stays double.MinValue, the most
        /// negative double.
        /// </summary>
        private double _min = double.MaxValue;
        private double _max = double.MinValue;
        private double _mean = 0;
        private double _stdDev = 0;
        private double _fractionNoData = 0;
        //number of values with no NODATA value inserted in the private variables.
        private long _countValid = 0;
        //total number of values inserted
        private long _countTotal = 0;
        /// <summary>
        /// Running sum and sum of squares of (value - _normalizeSubtrahend) for valid values; the
        /// variance is taken from these shifted sums.
        /// </summary>
        private double _sumNormalized = 0;
        private double _sqSumNormalized = 0;
        /// <summary>
        /// Sum of squares of the raw, unshifted values; only Combine reads it, when the inputs do
        /// not share one subtrahend.
        /// </summary>
        private double _sqSum = 0;
        /// <summary>
        /// Counts at which _mean, _stdDev and _fractionNoData were last computed; -1 matches no
        /// real count, so the first read always computes.
        /// </summary>
        long _computedAgainstCountValid = -1;
        long _computedAgainstCountTotal = -1;
        /// <summary>
        /// Constant subtracted from each valid value before it is added to the normalized sums; Sum
        /// adds CountValid times this back.
        /// </summary>
        double _normalizeSubtrahend = 0;
        public double NoData { get; private set; }
        #endregion

        #region Properties
        public double Min
        {
            get { return _min; }
        }
        public double Max
        {
            get { return _max; }
        }
        /// <summary>
        /// Returns the computed mean of all valid values entered or NaN if none was entered.
        /// </summary>
        public double Mean
        {
            // Returns NaN before touching the cache when no valid value exists, so
            // ComputeMeanAndSD never divides by a zero count here.
            get
            {
                if (CountValid == 0)
                   return double.NaN;

                ComputeStatsIfNecessary();
                return _mean;
            }
        }
        /// <summary>
        /// Returns the computed standard deviation of all valid values entered or NaN if none was entered.
        /// </summary>
        public double StdDev
        {
            get
            {
                if (CountValid == 0)
                    return double.NaN;

                ComputeStatsIfNecessary();
                return _stdDev;
            }
        }
        /// <summary>
        /// Returns the fraction no data values to all values entered.
        /// </summary>
        public double FractionNoData
        {
            // The guard is on CountTotal, not CountValid: if every inserted value was NoData,
            // ComputeMeanAndSD sets the fraction to 1.
            get
            {
                if (CountTotal == 0) return double.NaN;
                ComputeStatsIfNecessary();
                return _fractionNoData;
            }
        }
        public long CountValid
        {
            get { return _countValid; }
        }
        public long CountTotal
        {
            get { return _countTotal; }
        }
        public double Sum
        {
            get
            {
                // Undoes the shift: with subtrahend 100 and values 101 and 103, _sumNormalized is
                // 4, so Sum is 4 + 2 * 100 = 204.
                return _sumNormalized + CountValid * _normalizeSubtrahend;
            }
        }
        #endregion

        /// <summary>
        /// Private constructor for create class with pre-computed internal values, only used by the combine function.
        /// </summary>
        /// <param name="min"></param>
        /// <param name="max"></param>
        /// <param name="mean"></param>
        /// <param name="stdDev"></param>
        /// <param name="fracNoData"></param>
        /// <param name="countValid"></param>
        /// <param name="countTotal"></param>
        /// <param name="sqSum"></param>
        /// <param name="noData"></param>
        private Stats(double min, double max, double mean, double stdDev, float fracNoData, long countValid, long countTotal,
            double sum, double sqSumNormalized, double sqSum, double noData, double normalizeSubtrahend = 0)
        {
            // Stores already combined results as given; the cache markers stay -1, so the first
            // read of Mean, StdDev or FractionNoData recomputes them from the stored sums and
            // counts.
            NoData = noData;
            this._min = min;
            this._max = max;
            this._mean = mean;
            this._stdDev = stdDev;
            this._fractionNoData = fracNoData;
            this._countValid = countValid;
            this._countTotal = countTotal;
            this._sumNormalized = sum;
            this._sqSumNormalized = sqSumNormalized;
            this._sqSum = sqSum;
            this._normalizeSubtrahend = normalizeSubtrahend;
        }

        /// <summary>
        /// Copies every accumulator and cached result but not the cache markers, so the copy
        /// recomputes on its first read.
        /// </summary>
        public Stats(Stats other)
        {
            NoData = other.NoData;
            this._min = other._min;
            this._max = other._max;
            this._mean = other._mean;
            this._stdDev = other._stdDev;
            this._countValid = other._countValid;
            this._countTotal = other._countTotal;
            this._fractionNoData = other._fractionNoData;
            _sumNormalized = other._sumNormalized;
            _sqSumNormalized = other._sqSumNormalized;
            _sqSum = other._sqSum;
            _normalizeSubtrahend = other._normalizeSubtrahend;
        }

        /// <summary>
        /// Starts an empty accumulator. The value passed becomes the sentinel that Insert and
        /// InsertRange count only toward CountTotal.
        /// </summary>
        public Stats(float NoData, double normalizeSubtrahend = 0)
        {
            this.NoData = NoData;
            this._min = double.MaxValue;
            this._max = double.MinValue;
            this._mean = 0;
            this._stdDev = 0;
            this._countValid = 0;
            this._countTotal = 0;
            this._fractionNoData = 0;
            _sumNormalized = 0;
            _sqSumNormalized = 0;
            _normalizeSubtrahend = normalizeSubtrahend;
        }

        public Stats(double NoData, double normalizeSubtrahend = 0)
        {
            this.NoData = NoData;
            this._min = double.MaxValue;
            this._max = double.MinValue;
            this._mean = 0;
            this._stdDev = 0;
            this._countValid = 0;
            this._countTotal = 0;
            this._fractionNoData = 0;
            _sumNormalized = 0;
            _sqSumNormalized = 0;
            _normalizeSubtrahend = normalizeSubtrahend;
        }

        /// <summary>
        /// Shifts a value by the constructor's subtrahend; with a subtrahend of 0 the value is
        /// returned unchanged as a double.
        /// </summary>
        public double NormalizeValue(float value)
        {
            return value - _normalizeSubtrahend;
        }
        public double NormalizeValue(double value)
        {
            return value - _normalizeSubtrahend;
        }

        #region Public Methods

        public void Remove(float value)
        {
            // Clears the cache markers because a Remove followed by an Insert can restore the same
            // counts with different sums; a count check alone would then return a stale mean.
            _computedAgainstCountValid = -1;
            _computedAgainstCountTotal = -1;
            // With nothing inserted, the call only invalidates the cache and leaves every count
            // unchanged.
            if (_countTotal == 0)
                return;

            
            _countTotal--;
            // A NoData value lowers only the total count, mirroring Insert, which raises only the
            // total for NoData.
            if (value == NoData) return;

            _countValid--;
            _min = Math.Min(_min, value);
            _max = Math.Max(_max, value);
            double v = value;
            _sumNormalized -= NormalizeValue(v);
            _sqSumNormalized -= NormalizeValue(v) * NormalizeValue(v);
            _sqSum -= v * v;
        }
        public void Remove(double value)
        {
            _computedAgainstCountValid = -1;
            _computedAgainstCountTotal = -1;
            if (_countTotal == 0)
                return;

            
            _countTotal--;
            if (value == NoData) return;

            _countValid--;
            _min = Math.Min(_min, value);
            _max = Math.Max(_max, value);
            double v = value;
            _sumNormalized -= NormalizeValue(v);
            _sqSumNormalized -= NormalizeValue(v) * NormalizeValue(v);
            _sqSum -= v * v;
        }

        public void Insert(float value)
        {
            _countTotal++;
            // Exact comparison against the sentinel; a float argument is widened to double first.
            // A NaN sentinel matches nothing, because NaN is unequal to itself.
            if (value == NoData) return;
            _countValid++;
            _min = Math.Min(_min, value);
            _max = Math.Max(_max, value);
            double v = value;
            _sumNormalized += NormalizeValue(v);
            _sqSumNormalized += NormalizeValue(v) * NormalizeValue(v);
            _sqSum += v * v;
        }
        public void Insert(double value)
        {
            _countTotal++;
            if (value == NoData) return;
            _countValid++;
            _min = Math.Min(_min, value);
            _max = Math.Max(_max, value);
            double v = value;
            _sumNormalized += NormalizeValue(v);
            _sqSumNormalized += NormalizeValue(v) * NormalizeValue(v);
            _sqSum += v * v;
        }

        public void InsertRange(IList<float> values, int startIndex = 0, int count = -1)
        {
            // A count of -1 is the default and is replaced by the length of the whole list.
            if (count == -1) count = values.Count;
            // The total grows by the full count at once, NoData entries included, while the loop
            // raises the valid count only for values that differ from NoData.
            _countTotal += count;
            for (int i = startIndex; i < startIndex + count; i++)
            {
                if (values[i] != NoData)
                {
                    _countValid++;
                    _min = Math.Min(_min, values[i]);
                    _max = Math.Max(_max, values[i]);
                    double v = values[i];
                    _sumNormalized += NormalizeValue(v);
                    _sqSumNormalized += NormalizeValue(v) * NormalizeValue(v);
                    _sqSum += v * v;
                }
            }
        }
        public void InsertRange(IList<double> values, int startIndex = 0, int count = -1)
        {
            if (count == -1) count = values.Count;
            _countTotal += count;
            for (int i = startIndex; i < startIndex + count; i++)
            {
                if (values[i] != NoData)
                {
                    _countValid++;
                    _min = Math.Min(_min, values[i]);
                    _max = Math.Max(_max, values[i]);
                    double v = values[i];
                    _sumNormalized += NormalizeValue(v);
                    _sqSumNormalized += NormalizeValue(v) * NormalizeValue(v);
                    _sqSum += v * v;
                }
            }
        }
        #endregion

        #region Private Functions
        private void ComputeStatsIfNecessary()
        {
            // The counts serve as a version stamp: if neither the total nor the valid count has
            // moved since the last computation, the cached results stand.
            if (_countTotal == _computedAgainstCountTotal && _countValid == _computedAgainstCountValid)
                return;

            ComputeMeanAndSD();
        }

        private void ComputeMeanAndSD()
        {
            double v;
            // A total below the valid count means the counters are inconsistent, so the
            // computation stops with an exception instead of producing a fraction above 1.
            if (_countTotal < _countValid)
                throw new Exception("Input total count " + _countTotal.ToString()
                    + " should be at least as large as the internal counter of VALID domain values: " + _countValid.ToString());

            // Markers are stored before the zero-count branch, so an all-NoData state is also
            // cached and not recomputed on every read.
            _computedAgainstCountValid = _countValid;
            _computedAgainstCountTotal = _countTotal;

            if (_countValid == 0)
            {
                _fractionNoData = 1;
                _mean = double.NaN;
                _stdDev = double.NaN;
                return;
            }
            // The mean comes from the unshifted Sum, while the variance below uses the shifted
            // sums.
            _mean = Sum / _countValid;
            double mean = _sumNormalized / _countValid;

            // Population variance, E[x²] - E[x]², on shifted values. With subtrahend 100 and
            // values 101 and 103, the shifted values are 1 and 3, giving 10/2 - 2² = 1 and a
            // StdDev of 1; the shift keeps the squares small.
            v = (_sqSumNormalized / _countValid) - (mean * mean);
            _stdDev = Math.Sqrt(v);
            // The fraction is computed in float precision: 3 valid values out of 4 give 1 - 0.75 =
            // 0.25.
            _fractionNoData = (float)(1f - ((float)_countValid / _countTotal));
            
        }
        #endregion

        #region Static functions
        
        public static Stats Compute(float[] data, float noDataValue, int validWidth, int validHeight, int actualWidth, int actualHeight)
        {
            // The float NoData selects the float constructor overload; the normalization
            // subtrahend stays 0.
            Stats values = new Stats(noDataValue);
            for (int r = 0; r < validHeight; r++)
            {
                // Row r of the buffer starts at r * actualWidth, and only the first validWidth
                // cells are read. With actualWidth 5, validWidth 3 and validHeight 2, indices 0-2
                // and 5-7 are visited, and CountTotal becomes 6.
                values.InsertRange(data, r * actualWidth, validWidth);
            }

            return values;
        }
        public static Stats Compute(float[,] Data, float NoDataValue, int validWidth, int validHeight)
        {
            Stats values = new Stats(NoDataValue);
            // Only the top-left validHeight by validWidth block is visited; the loops run
            // row-major, matching the [row, column] indexing.
            for (int r = 0; r < validHeight; r++)
            {
                for (int c = 0; c < validWidth; c++)
                {
                    values.Insert(Data[r, c]);
                }
            }

            return values;
        }
        public static Stats Compute(double[,] Data, double NoDataValue, int validWidth, int validHeight)
        {
            Stats values = new Stats(NoDataValue);
            for (int r = 0; r < validHeight; r++)
            {
                for (int c = 0; c < validWidth; c++)
                {
                    values.Insert(Data[r, c]);
                }
            }

            return values;
        }
        public static Stats Compute(double[] data, double noDataValue)
        {
            Stats stats = new Stats(noDataValue);

            for (int i = 0; i < data.Length; i++)
            {

                stats.Insert(data[i]);

            }
            return stats;
        }
        public static Stats Compute(float[] data, float noDataValue)
        {
            Stats stats = new Stats(noDataValue);

            for (int i = 0; i < data.Length; i++)
            {

                stats.Insert(data[i]);

            }
            return stats;
        }

        /// <summary>
        /// Combine different Statistic Objects into a single aggregate statistic object 
        /// based on http://en.wikipedia.org/wiki/Standard_deviation
        /// </summary>
        /// <param name="Statistics">List of statistics class to be combined in order to make a singe aggregate class</param>
        /// <returns>A single statistics object that contains the combined results</returns>
        public static Stats Combine(IList<Stats> Statistics)
        {
            #region Variables

            //define the variables needed to calculate standard deviation
            double Sum, Mean, SquaredSum, StdDev, UnnormalizedSum, SumSquaredSum;
            long CountValid, CountTotal;
            double Min, Max;
            double fractionNodata;
            double normalizeSubtrahend;

            if (Statistics == null) throw new NullReferenceException();

            #endregion

            #region Check for zero items

            // An empty list yields a fresh empty accumulator with -9999 as its NoData value
            // instead of reading Statistics[0].
            if (Statistics.Count() == 0)
            {
                Stats noneStat = new Stats(-9999);
                return noneStat;
            }

            #endregion

            #region Check for common normalizeSubtrahend
            // -1 marks that no subtrahend has been taken yet. The first stat's subtrahend is
            // adopted; any disagreement sets it to 0, and the loop stops.
            normalizeSubtrahend = -1;
            foreach (var stat in Statistics)
            {
                if (normalizeSubtrahend == -1)
                {
                    normalizeSubtrahend = stat._normalizeSubtrahend;
                }
                else if (stat._normalizeSubtrahend != normalizeSubtrahend)
                {
                    normalizeSubtrahend = 0;
                    break;
                }
            }
            #endregion

            #region combine internal values


            //define the inital variables
            Sum = 0;
            SquaredSum = 0;
            UnnormalizedSum = 0;
            SumSquaredSum = 0;
            StdDev = 0;
            Min = double.MaxValue;
            Max = double.MinValue;
            CountValid = 0;
            CountTotal = 0;


            //iterate through the elements and compute the necessary quantities to compute the combined quantities
            foreach (Stats stat in Statistics)
            {
                // With a shared subtrahend, the shifted sums are added, so the merged shifted sums
                // stay consistent with that subtrahend. With 0, the raw Sum and _sqSum are added
                // instead. UnnormalizedSum always collects raw sums for the merged mean.
                if (stat.Sum != stat.NoData)
                {
                    //use computed Sum for normalization
                    if (normalizeSubtrahend == 0)
                        Sum += stat.Sum;
                    //use original Sum for normalization
                    else 
                        Sum += stat._sumNormalized;
                    //unnormalized sum for the combined mean
                    UnnormalizedSum += stat.Sum;
                }

                // SumSquaredSum always collects raw squared sums, so the merged instance keeps a
                // raw _sqSum for later Combine calls.
                if (stat._sqSum != stat.NoData)
                {
                    //use computed square Sum for normalization
                    if (normalizeSubtrahend == 0)
                        SquaredSum += stat._sqSum;
                    //use original Sum for normalization
                    else 
                        SquaredSum += stat._sqSumNormalized;
                    SumSquaredSum += stat._sqSum;
                }

                if (stat._min != stat.NoData)
                {
                    Min = Math.Min(Min, stat._min);
                }

                if (stat._max != stat.NoData)
                {
                    Max = Math.Max(Max, stat._max);
                }

                // Counts are summed for every input, including inputs whose sums, min or max were
                // skipped by the NoData comparisons above.
                CountValid += stat._countValid;
                CountTotal += stat._countTotal;
            }

            #endregion


            // The first input's NoData value becomes the merged sentinel; the other inputs' NoData
            // values are not compared with it.
            double noData = Statistics[0].NoData;
            //check for the special condition where nothing has been inserted
            if (CountTotal == 0)
                return new Stats(noData, noData, noData, noData, 1, 0, 0, 0, 0, 0, noData, 0);
            // The merge checks the same rule as ComputeMeanAndSD: the total count must be at least
            // the valid count.
            if (CountTotal < CountValid)
                throw new Exception("More data has been entered than exist in the domain.");
            //update fraction nodata
            fractionNodata = (1f - ((float)CountValid / CountTotal));
            
            #region Normalized values

            // Mean comes from raw sums. The variance below uses the same E[x²] - E[x]² form as
            // ComputeMeanAndSD, on whichever sums were chosen: shifted when the subtrahend is
            // shared, raw otherwise.
            Mean = UnnormalizedSum / CountValid;
            double normalizedMean = Sum / CountValid;

            double v = (SquaredSum / CountValid) - (normalizedMean * normalizedMean);
            StdDev = Math.Sqrt(v);
            #endregion



            // SquaredSum becomes the merged shifted sum of squares and SumSquaredSum its raw sum
            // of squares. These match the shift applied to Sum when normalizeSubtrahend is passed
            // through.
            return new Stats(Min, Max, Mean, StdDev, (float)fractionNodata, CountValid, CountTotal, Sum, SquaredSum, SumSquaredSum, noData, normalizeSubtrahend);
        }

        #endregion
    }
}
