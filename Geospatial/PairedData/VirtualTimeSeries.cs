/*
 * Builds a time series from ticks and values via the base constructor, then marks it frozen.
 */
using System.Collections.Generic;

namespace Geospatial.PairedData
{
    public class VirtualTimeSeries : TimeSeries
    {
        #region Constructors

        public VirtualTimeSeries(IList<long> ticks, IList<double> values)
            : base(false, ticks, values)
        {
            _frozen = true;
        }

        #endregion
    }
}
