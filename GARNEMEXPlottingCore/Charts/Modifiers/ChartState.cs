/*
 * Holds one shared setting of type T and pushes it to charts of type K. Setting State runs the
 * action on each chart the provider lists, and Update reapplies the current value to a single
 * chart, such as one added later.
 */
namespace GARNEMEX.Plotting.Core.Charts.Modifiers
{
    public class ChartState<T, K> : IChartState
        where K: AbstractChart
    {
        private readonly IChartProvider<K> _provider;
        private readonly Action<K, T> _chartAction;
        private T _state;

        public T State
        {
            get => _state;
            set {
                // Equals treats two nulls as equal, so setting an unchanged value skips the loop
                // over the charts.
                if (Equals(_state, value))
                {
                    return;
                }

                _state = value;

                foreach (K chart in _provider.SortedChartList)
                {
                    _chartAction.Invoke(chart, value);
                }
            }
        }

        public ChartState(IChartProvider<K> provider, Action<K, T> action, T initialState)
        {
            _provider = provider;
            _chartAction = action;
            // The fields are assigned before this line because the setter uses them; an
            // initialState equal to default(T) returns early, so no chart is touched.
            State = initialState;
        }


        public void Update(K chart)
        {
            _chartAction.Invoke(chart, State);
        }

        public void Update(object chart)
        {
            // Charts that are not of type K are ignored without error.
            if (chart is K specificChart)
            {
                Update(specificChart);
            }
        }
    }
}
