/*
 * Contract ChartController uses to apply modifiers to its charts, with change notification; being
 * contravariant, one built for AbstractChart also serves derived chart types.
 */
using System.ComponentModel;
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.Plotting.Core.Charts.Modifiers;

namespace GARNEMEX.Plotting.Core.Controller
{
    public interface IChartModifierStateController<in C> : INotifyPropertyChanged
        where C : AbstractChart
    {
        bool ContextMenuEnabled { get; set; }

        void RegisterCustomChartState(IChartState state, params IChartState[] modifiers);
        void RemoveCustomChartState(IChartState state, params IChartState[] states);
        void ApplyModifiers(C chart);
        void ApplyModifiers(IEnumerable<C> charts);
    }
}
