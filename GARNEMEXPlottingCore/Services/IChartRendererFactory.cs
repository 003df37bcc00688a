using GARNEMEX.Plotting.Core.DataModel;

namespace GARNEMEX.Plotting.Core.Services
{
    /// <summary>
    /// An Abstract Factory from the Abstract Factory Design Pattern used to separate
    /// data parsing logic from drawing the data.
    /// </summary>
    public interface IChartRendererFactory<out TDataSeries, TRendererSeries>
    {
        /// <summary>
        /// Separates parsing of line data from drawing it.
        /// </summary>
        TDataSeries CreateDataSeries(ILineData lineData);
        TRendererSeries CreateRenderableSeries(ILineData lineData);
        /// <summary>
        /// Tells whether an existing renderable series can be updated in place instead of being
        /// created again.
        /// </summary>
        bool CanUpdateRenderableSeries(TRendererSeries renderSeries, ILineData lineData);
        void UpdateRenderableSeries(TRendererSeries renderSeries, ILineData lineData);
    }
}
