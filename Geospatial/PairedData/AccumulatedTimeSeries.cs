using Utility;
using Utility.Units;

namespace Geospatial.PairedData
{
    /// <summary>
    /// A series whose values are the running totals themselves; the accumulated queries are those
    /// of <see cref="CumulativeTimeSeries"/>.
    /// </summary>
    public partial class AccumulatedTimeSeries : CumulativeTimeSeries, IAccumulatedTimeSeries
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="AccumulatedTimeSeries"/> class.
        /// </summary>
        public AccumulatedTimeSeries()
            : base()
        { }
    }
}
