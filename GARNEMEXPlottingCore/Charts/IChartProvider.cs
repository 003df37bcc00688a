/*
 * Supplies charts in sorted order; because it is covariant, a provider of derived charts can serve
 * as one of AbstractChart.
 */
namespace GARNEMEX.Plotting.Core.Charts
{
    public interface IChartProvider<out C> where C : AbstractChart
    {
        IEnumerable<C> SortedChartList { get; }
    }
}
