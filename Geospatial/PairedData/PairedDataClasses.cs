using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using Utility.DataStructures;
using Geospatial.Rasters;
using Utility;
using Utility.Extensions;

namespace Geospatial.PairedData
{
    #region Enums

    /// <summary>
    /// Enumeration that specifies the degree of behavior of the data queries.
    /// </summary>
    public enum ExtrapolationBehavior
    {
        /// <summary>
        /// No-data is returned when the user tries to query a point outside the bounds of the paired data.
        /// </summary>
        ReturnNoData,
        /// <summary>
        /// Zero is returned when the user tries to query a point outside the bounds of the paired data.
        /// </summary>
        ReturnZero,
        /// <summary>
        /// The closest x value's f(x) is returned when the user tries to query a point outside the bounds of the paired data.
        /// </summary>
        NearestValue,
        /// <summary>
        /// A linear extrapolation is performed when a point beyond the bounds of the data is queried.
        /// </summary>
        ExtrapolateNearestSegment,
        /// <summary>
        /// Exception is thrown when the user tries to query a point outside the bounds of the paired data.
        /// </summary>
        ThrowException
    }

    /// <summary>
    /// Enumeration that determines how multiple values are returned by queries in which there are equivalent x values in the paired data.
    /// </summary>
    public enum TimeQueryTiebreaker
    {
        /// <summary>
        /// When multiple y values are found in a query, the first one is returned first.
        /// </summary>
        First,
        /// <summary>
        /// When multiple y values are found in a query, the last one is returned first.
        /// </summary>
        Last,
        /// <summary>
        /// When multiple y values are found in a query, the midpoint of the values is returned.
        /// </summary>
        Midpoint
    }

    /// <summary>
    /// Enumeration that determines how the paired data behaves when a query is performed between two points that have dissimilar x values.
    /// </summary>
    public enum InterpolationMethod
    {
        /// <summary>
        /// The function returns a linear interpolation between two bounding known values.
        /// </summary>
        Linear,
        /// <summary>
        /// The value of the known value to the left of the x queried will determine the returned value.
        /// </summary>
        ApplyPointToPreviousSegment,
        /// <summary>
        /// The value of the known value to the right of the x queried will determine the returned value.
        /// </summary>
        ApplyPointToNextSegment
    }
    #endregion

    #region Abstracts
    /// <summary>
    /// Behavior decides how Sample values are read: as a rate, a periodic amount or a non-periodic
    /// change.
    /// </summary>
    public interface ITimeSeries
    {
        /// <summary>
        /// TimeSeries data is either a Rate, Amount (aka, periodic accumulations), or Delta (non-periodic change in value)
        /// </summary>
        TimeSeriesDataBehavior Behavior { get; }
        
        DateTime StartTime { get; }

        DateTime EndTime { get; }

        // returns the value at this time
        double Sample(DateTime time);

        // returns the value at these times.  Could likely be implemented faster by a derived class.
        double[] Sample(System.Collections.Generic.IList<DateTime> times);
    }

    /// <summary>
    /// A continuous timeseries that stores rate values, but that can be integrated in time to reveal accumulated/incremental values, and
    /// has a definition for the mean ("greenwich meridian") time
    /// </summary>
    public interface IAccumulatedTimeSeries : IDiscreteTimeSeries
    {
        /// <summary>
        /// AccumulatedValues run parallel to Times, holding the running total up to each time.
        /// </summary>
        System.Collections.Generic.IReadOnlyList<double> AccumulatedValues { get; }

        /// <summary>
        /// Given an accumulated y value (value normally lies between Values.Min() and Values.Max()), return the time at which this accumulation occurs
        /// </summary>
        DateTime TimeToAccumulate(double accumulatedYValue, TimeQueryTiebreaker tiebreaker = TimeQueryTiebreaker.First);

        // Returns value accumulated from beginning of data until this time
        double SampleAccumulated(DateTime dt);

        /// <summary>
        /// Returns the accumulation between the two times, which the two totals from
        /// SampleAccumulated also give by subtraction.
        /// </summary>
        double SampleAccumulatedDuring(DateTime start, DateTime end);

        /// <summary>
        /// Computes the "rate" averged over the time interval from the previous time in the ts to this time
        /// NOTE: this assumes rate timeseries stores values such that the first rate corresponds to rate occuring between times[0] and times[1].
        /// </summary>
        double SampleRate(DateTime dt, Utility.Units.Time rateTimeDenominator);

        /// <summary>
        /// The single value gives one spread about the mean time; the out overload splits it into
        /// spreads before and after that time.
        /// </summary>
        TimeSpan ComputeStandardDeviation();
        void ComputeStandardDeviation(out TimeSpan leftStdDev, out TimeSpan rightStdDev);

        /// <summary>
        /// Resample this series, which contains a set of Signal values that are depth-averaged Rate values in between timesteps
        /// </summary>
        PeriodAverageTimeSeries ResampleToPeriodAverage(IReadOnlyList<DateTime> newTimes, Utility.Units.Time rateTimeDenominator);

        /// <summary>
        /// Creates a copy of this AccumulatedTimeSeries
        /// </summary>
        IAccumulatedTimeSeries Clone();
    }

    /// <summary>
    /// A continuous timeseries that stores values, and whose value needs to be described using discrete points contained within it.
    /// </summary>
    public interface IDiscreteTimeSeries : ITimeSeries
    {
        /// <summary>
        /// The times in the timeseries
        /// </summary>
        IReadOnlyList<DateTime> Times { get; }

        /// <summary>
        /// The values in the timeseries
        /// </summary>
        IReadOnlyList<double> Values { get; }

        /// <summary>
        /// Moves every time by deltaTime while the values stay as they are.
        /// </summary>
        void Shift(TimeSpan deltaTime);

        /// <summary>
        /// Scales all values in this timeseries by the provided scale factor
        /// </summary>
        /// <param name="scaleFactor"></param>
        void Scale(double scaleFactor);
    }
    #endregion

    /// <summary>
    /// The interface defining routines for samplng a velocity time series.
    /// </summary>
    public interface IDiscreteVelocityTimeSeries
    {
        /// <summary>
        /// Gets the times over which the time series is defined.
        /// </summary>
        /// <value>
        /// The times.
        /// </value>
        IReadOnlyList<DateTime> Times { get; }
        /// <summary>
        /// Gets the x values of the times series.
        /// </summary>
        /// <value>
        /// The x values.
        /// </value>
        IReadOnlyList<double> XValues { get; }
        /// <summary>
        /// Gets the y values of the times series.
        /// </summary>
        /// <value>
        /// The y values.
        /// </value>
        IReadOnlyList<double> YValues { get; }

        /// <summary>
        /// The two components come back as separate out values, not as a vector.
        /// </summary>
        void Sample(DateTime time, out double vx, out double vy);
        /// <summary>
        /// The output arrays line up one to one with the times passed in.
        /// </summary>
        void Sample(IList<DateTime> times, out double[] vx, out double[] vy);
    }

    /// <summary>
    /// Represents an object that holds a set of time series gauges.
    /// </summary>
    public interface IGauged
    {
        /// <summary>
        /// The list is returned directly, so callers can add or remove gauges on it.
        /// </summary>
        List<TimeSeriesGauge> Gauges { get; }
    }

    /// <summary>
    /// The DiskName attributes give the names written to storage, so renaming a member does not
    /// change files, but changing a DiskName string does.
    /// </summary>
    public enum TimeSeriesDataType
    {
        [DiskName("Rate")]
        Rate,
        [DiskName("Amount")]
        Amount,
        [DiskName("Delta")]
        Delta
    }

    #region Interferfaces

    /// <summary>
    /// Interface for a any class that is of a 1 dimensional series with a domain and range.
    /// </summary>
    /// <typeparam name="T">represents a struct data type.</typeparam>
    public interface IProfile<T> where T : struct
    {
        /// <summary>
        /// Gets the amount of values in this data structure.
        /// </summary>
        /// <value>
        /// The count.
        /// </value>
        int Count { get; }

        /// <summary>
        /// Gets the domain array.
        /// </summary>
        /// <value>
        /// The stations representing the domain of this Profile object.
        /// </value>
        IArray<double> Stations { get; }

        /// <summary>
        /// Gets the range array.
        /// </summary>
        /// <value>
        /// The elevations representing the range of this profile object.
        /// </value>
        IArray<T> Values { get; }
        /// <summary>
        /// Sample the profile, interpolating as normal, at the specified station
        /// </summary>
        /// <param name="station">The station.</param>
        /// <returns></returns>
        T Sample(double station);
    }
    #endregion
}
