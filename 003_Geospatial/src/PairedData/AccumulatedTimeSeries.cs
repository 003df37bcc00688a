using Utility;
using Utility.Units;

namespace Geospatial.PairedData
{
    public partial class AccumulatedTimeSeries : TimeSeries, IAccumulatedTimeSeries
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="AccumulatedTimeSeries"/> class.
        /// </summary>
        public AccumulatedTimeSeries()
            : base()
        { }
    }
}
