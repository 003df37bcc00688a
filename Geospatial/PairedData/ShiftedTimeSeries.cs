/*
 * Presents another discrete time series moved in time by a TimeSpan. Values are the base series'
 * values passed straight through, and Times maps each base time through dt.Add(_shift) inside a
 * TranslatedList. Shift adds to the stored offset rather than replacing it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;
using Utility.Units;

namespace Geospatial.PairedData
{
    public class ShiftedTimeSeries : IDiscreteTimeSeries
    {
        private TimeSpan _shift;
        private readonly IDiscreteTimeSeries _baseTimeSeries;
        public IReadOnlyList<DateTime> Times { get; }
        public IReadOnlyList<double> Values => _baseTimeSeries.Values;

        /// <summary>
        /// FirstOrDefault and LastOrDefault give default(DateTime) when Times is empty.
        /// </summary>
        public DateTime StartTime => Times.FirstOrDefault();
        public DateTime EndTime => Times.LastOrDefault();
        public TimeSeriesDataBehavior Behavior => throw new NotImplementedException();

        public ShiftedTimeSeries(IDiscreteTimeSeries baseTimeSeries, TimeSpan shift)
        {
            this._baseTimeSeries = baseTimeSeries;
            this._shift = shift;
            // The lambdas read the _baseTimeSeries and _shift fields, not copies, so whenever the
            // list runs them they use the current offset, including any amount added later by
            // Shift.
            this.Times = new TranslatedList<DateTime, DateTime>(() => _baseTimeSeries.Times, (dt) => dt.Add(_shift));
        }

        public void Shift(TimeSpan deltaTime)
        {
            _shift = _shift.Add(deltaTime);
        }

        #region interface implementation

        public void Scale(double scaleFactor)
        {
            throw new NotImplementedException();
        }

        public double Sample(DateTime time)
        {
            throw new NotImplementedException();
        }

        public double Sample(int timestepIndex)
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
