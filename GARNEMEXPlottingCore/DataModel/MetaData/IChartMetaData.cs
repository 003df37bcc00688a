/*
 * Named, indexed values attached to a chart, read through Count and GetValue, that announce
 * collection changes.
 */
using System.Collections.Specialized;

namespace GARNEMEX.Plotting.Core.DataModel.MetaData
{
    public interface IChartMetaData : INotifyCollectionChanged
    {
        string ChartName { get; set; }
        string MetaDataTitle { get; set; }
        bool ShowInTable { get; set; }
        int Count { get; }
        object GetValue(int index);
    }
}
