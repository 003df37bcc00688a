using System.Collections.Specialized;

namespace GARNEMEX.Plotting.Core.DataModel.MetaData
{
    /// <summary>
    /// Provides the base class implementation of IChartMetaData
    /// </summary>
    public abstract class AbstractChartMetaData : IChartMetaData
    {
        /// <summary>
        /// The Name of the Chart.
        /// Use for Chart specific meta data that is related
        /// to is individual chart displayed in a plotting host
        /// </summary>
        public string ChartName { get; set; } = "";

        /// <summary>
        /// Designates if the ChartMetaData should also be sent to a plotting table.
        /// This also enabled the data to be saved to a csv.
        /// </summary>
        public bool ShowInTable { get; set; } = true;

        /// <summary>
        /// Provides the Title name used in various IChartMetaData Consumers
        /// Such as Saving Out Data To Csv
        /// </summary>
        public string MetaDataTitle { get; set; } = "";

        /// <summary>
        /// Specifies that there has been changes to this specific MetaData
        /// </summary>
        public abstract event NotifyCollectionChangedEventHandler CollectionChanged;

        /// <summary>
        /// Convenience Property
        /// </summary>
        public abstract int Count { get; }

        /// <summary>
        /// Provides a non-generic method of getting generic data
        /// </summary>
        /// <param name="index">An Index into the list of ChartMetaData</param>
        public abstract object GetValue(int index);
    }
}
