/*
 * Base view model for modifier state. It keeps a list of custom IChartState objects, and for each
 * chart it first reapplies every one of them and then runs the subclass's ApplyModifiersToChart.
 * Registering states at once applies all modifiers to every chart the provider lists; removing
 * states does not touch the charts.
 */
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.Charts.Modifiers;

namespace GARNEMEX.Plotting.Core.Controller
{
    public abstract class ChartStateController<C> : BaseViewModel, IChartModifierStateController<C>
        where C : AbstractChart
    {
        private readonly IChartProvider<C> _chartProvider;
        public bool ContextMenuEnabled { get; set; } = true;
        /// <summary>
        /// States are applied in registration order; duplicates are allowed and each copy runs.
        /// </summary>
        private readonly List<IChartState> _customChartStates = new List<IChartState>();

        protected ChartStateController(IChartProvider<C> chartProvider)
        {
            _chartProvider = chartProvider;
        }

        public void RegisterCustomChartState(IChartState state, params IChartState[] modifiers)
        {
            _customChartStates.Add(state);
            // A null params array is tolerated, and null entries inside it are stored but skipped
            // when applied.
            if (modifiers != null)
            {
                _customChartStates.AddRange(modifiers);
            }

            ApplyModifiers(_chartProvider.SortedChartList);
        }

        public void RemoveCustomChartState(IChartState state, params IChartState[] states)
        {
            // List.Remove drops only the first match, so a state registered twice stays once.
            _customChartStates.Remove(state);
            if (states != null)
            {
                foreach (IChartState tmpState in states)
                {
                    _customChartStates.Remove(tmpState);
                }
            }
        }

        public void ApplyModifiers(C chart)
        {
            // Custom states run before the subclass hook, so the hook's changes come last.
            ApplyBaseModifiers(chart);
            ApplyModifiersToChart(chart);
        }

        public void ApplyModifiers(IEnumerable<C> charts)
        {
            foreach (C chart in charts)
            {
                ApplyModifiers(chart);
            }
        }

        private void ApplyBaseModifiers(C chart)
        {
            foreach (IChartState customState in _customChartStates)
            {
                customState?.Update(chart);
            }
        }

        protected IEnumerable<C> GetCharts()
        {
            return _chartProvider.SortedChartList;
        }

        protected abstract void ApplyModifiersToChart(C chart);
    }
}
