/*
 * Wraps an accumulated time series together with a requested standard deviation. At construction
 * it records the base series' center of mass and current standard deviation alongside the
 * requested value. Values pass straight through to the base series.
 */
using System;
using System.Collections.Generic;
using Utility.Units;

namespace Geospatial.PairedData
{
    public class StandardDeviationShiftedTimeSeries : IAccumulatedTimeSeries
    {
        private IAccumulatedTimeSeries _baseTimeSeries;
        /// <summary>
        /// Snapshot taken in the constructor; DateTime and TimeSpan are value types, so later
        /// changes to the base series do not update _com or _origStdDev.
        /// </summary>
        private DateTime _com;
        private TimeSpan _newStdDev, _origStdDev;

        public IReadOnlyList<DateTime> Times { get; }
        /// <summary>
        /// Reads through to the base series on every access, so changes to its values show here
        /// even though _com and _origStdDev are not recomputed.
        /// </summary>
        public IReadOnlyList<double> Values => _baseTimeSeries.Values;
        public IReadOnlyList<double> AccumulatedValues => throw new NotImplementedException();
        public DateTime StartTime => throw new NotImplementedException();
        public DateTime EndTime => throw new NotImplementedException();
        public TimeSeriesDataBehavior Behavior => throw new NotImplementedException();

        /// <summary>
        /// Calls CenterOfMass and then ComputeStandardDeviation on the base series once, so both
        /// reflect the series as it is when this wrapper is built; newStandardDeviation is stored
        /// as given.
        /// </summary>
        public StandardDeviationShiftedTimeSeries(IAccumulatedTimeSeries baseTimeSeries, TimeSpan newStandardDeviation)
        {
            this._baseTimeSeries = baseTimeSeries;
            this._com = baseTimeSeries.CenterOfMass();
            this._origStdDev = baseTimeSeries.ComputeStandardDeviation();
            this._newStdDev = newStandardDeviation;
        }

        #region interface methods
        public void Shift(TimeSpan deltaTime)
        {
            throw new NotImplementedException();
        }

        public DateTime CenterOfMass()
        {
            throw new NotImplementedException();
        }

        public DateTime TimeToAccumulate(double accumulatedYValue, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            throw new NotImplementedException();
        }

        public double SampleAccumulated(DateTime dt)
        {
            throw new NotImplementedException();
        }

        public double SampleAccumulatedDuring(DateTime start, DateTime end)
        {
            throw new NotImplementedException();
        }

        public TimeSpan ComputeStandardDeviation()
        {
            throw new NotImplementedException();
        }

        public void ComputeStandardDeviation(out TimeSpan leftStdDev, out TimeSpan rightStdDev)
        {
            throw new NotImplementedException();
        }

        public IAccumulatedTimeSeries Clone()
        {
            throw new NotImplementedException();
        }

        public double SampleRate(DateTime dt, Time rateTimeDenominator)
        {
            throw new NotImplementedException();
        }

        public PeriodAverageTimeSeries ResampleToPeriodAverage(IReadOnlyList<DateTime> newTimes, Time rateTimeDenominator)
        {
            throw new NotImplementedException();
        }

        public DateTime TimeToAccumulateRatio(double ratio, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First)
        {
            throw new NotImplementedException();
        }

        public void Scale(double scaleFactor)
        {
            throw new NotImplementedException();
        }

        public double Sample(DateTime time)
        {
            throw new NotImplementedException();
        }

        public double Sample(int pfIdx)
        {
            throw new NotImplementedException();
        }

        public double[] Sample(IList<DateTime> times)
        {
            throw new NotImplementedException();
        }
        #endregion
    }
}
