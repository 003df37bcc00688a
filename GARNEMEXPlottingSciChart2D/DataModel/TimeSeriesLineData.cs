/*
 * Line data with DateTime X values and double Y values. It carries a time zone held in a nested
 * container that keeps a TimeZoneInfo and its id in step. XML stores only the id string, and
 * setting the id looks the zone up again. The min/max overrides scan every point and leave an
 * inverted range when there is no data. Clone and CopyStyleData carry the zone over to the target.
 */
using System;
using System.Windows.Media;
using System.Xml.Serialization;
using GARNEMEX.Plotting.Core.DataModel;

namespace GARNEMEX.Plotting.SciChart2D.DataModel
{
    /// <summary>
    /// Data class used to plot a TimeSeries line
    /// </summary>
    public class TimeSeriesLineData : SciLineData2D<DateTime, double>
    {
        /// <summary>
        /// Created holding the local zone, so a new instance has a zone until one is set.
        /// </summary>
        private TimeZoneInfoContainer InfoContainer { get; } = new TimeZoneInfoContainer();

        /// <summary>
        /// Id of the zone as written to XML; setting it resolves the zone through the container.
        /// </summary>
        public string TimeZoneId
        {
            get { return InfoContainer.TimeZoneId; }
            set
            {
                // The lookup throws TimeZoneNotFoundException for an id unknown to the machine and
                // ArgumentNullException for null. The notification names TimeZone, the value the
                // lookup replaces.
                InfoContainer.TimeZoneId = value;
                NotifyPropertyChanged(nameof(TimeZone));
            }
        }

        /// <summary>
        /// Excluded from XML; TimeZoneId carries the zone instead.
        /// </summary>
        [XmlIgnore]
        public TimeZoneInfo TimeZone
        {
            get
            {
                return InfoContainer.Info;
            }
            set
            {
                InfoContainer.Info = value;
                NotifyPropertyChanged(nameof(TimeZone));
            }
        }

        /// <summary>
        /// Purely exists for deserialization
        /// </summary>
        [Obsolete("Used for XML Serialization.")]
        public TimeSeriesLineData() { }

        [Obsolete("Use alternative CTOR")]
        public TimeSeriesLineData(DateTime[] xArray, double[] yArray, string chartName, string seriesName, Color lineColor,
            float lineWidth, Color fillColor, bool sorted, AxisAlignment xAxisAlignment, AxisAlignment yAxisAlignment, string legendName,
            bool useDigital, PlotType plotType, SymbolType symbolType, Color symbolColor, float symbolSize,
            double[] strokeDashArray, string xAxisName, string yAxisName, bool flipXAxisValues, bool flipYAxisValues,
            TimeZoneInfo timeZone) : base(xArray, yArray, chartName, seriesName, lineColor, lineWidth, fillColor, sorted,
            xAxisAlignment, yAxisAlignment, legendName, useDigital, plotType, symbolType, symbolColor, symbolSize,
            strokeDashArray,
            xAxisName, yAxisName, flipXAxisValues, flipYAxisValues)
        {
            TimeZone = timeZone;
        }

        public TimeSeriesLineData(DateTime[] xArray, double[] yArray, string chartName, string seriesName,
            string xAxisName, string yAxisName, PlotType plotType) : base(xArray, yArray, chartName, seriesName,
            xAxisName, yAxisName, plotType)
        {
            // This constructor always uses the machine's local zone.
            TimeZone = TimeZoneInfo.Local;
        }

        public TimeSeriesLineData(TimeSeriesLineData lineData) : base(lineData)
        {
            // Shares the source's TimeZoneInfo instance.
            TimeZone = lineData.TimeZone;
        }

        public override SciLineData Clone()
        {
            return new TimeSeriesLineData(this);
        }

        public override void CopyStyleData(SciLineData lineData)
        {
            // The zone is copied only from another time series; other line types keep this
            // instance's zone, and the base class copies the rest.
            if (lineData is TimeSeriesLineData timeSeriesData)
            {
                TimeZone = timeSeriesData.TimeZone;
            }
            base.CopyStyleData(lineData);
        }

        protected override void UpdateYMinMax()
        {
            // Null or empty YData leaves MinY at +∞ and MaxY at −∞. Math.Min and Math.Max return
            // NaN when either argument is NaN, so one NaN point makes both bounds NaN: for {3,
            // NaN, 1} the result is NaN, NaN.
            double minY = double.PositiveInfinity;
            double maxY = double.NegativeInfinity;
            if (YData != null)
            {
                foreach (double y in YData)
                {
                    minY = Math.Min(minY, y);
                    maxY = Math.Max(maxY, y);
                }
            }

            MinY = minY;
            MaxY = maxY;
        }

        protected override void UpdateXMinMax()
        {
            // Null or empty XData leaves the bounds inverted, with MinX at DateTime.MaxValue and
            // MaxX at DateTime.MinValue. Comparing Ticks ignores Kind, so UTC and local values are
            // ordered by raw tick count alone.
            DateTime minX = DateTime.MaxValue;
            DateTime maxX = DateTime.MinValue;
            if (XData != null)
            {
                foreach (DateTime x in XData)
                {
                    if (x.Ticks < minX.Ticks) minX = x;
                    if (x.Ticks > maxX.Ticks) maxX = x;
                }
            }

            MinX = minX;
            MaxX = maxX;
        }

        /// <summary>
        /// Keeps the zone object and its id in sync, whichever of the two is set.
        /// </summary>
        [Serializable]
        public class TimeZoneInfoContainer
        {
            private TimeZoneInfo _info;
            private string _id;

            [XmlIgnore]
            public TimeZoneInfo Info
            {
                get { return _info; }
                set
                {
                    _info = value;
                    // A null zone makes value.Id throw, after _info has already been set to null.
                    _id = value.Id;
                }
            }

            public string TimeZoneId
            {
                get { return _id; }
                set
                {
                    _id = value;
                    // Resolves the id against the time zones known to the operating system.
                    _info = TimeZoneInfo.FindSystemTimeZoneById(_id);
                }
            }

            public TimeZoneInfoContainer()
            {
                // Starts with the local zone, so a deserialized instance stays local until the id
                // is read.
                Info = TimeZoneInfo.Local;
            }
        }
    }
}
