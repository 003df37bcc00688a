/*
 * Base view model that owns a group of charts. Registering a chart builds its plot context, puts
 * it in a vertical chart group keyed by this controller's GUID and applies the modifiers held by
 * the state controller. BindChart puts the charts in a fresh vertical or horizontal group and then
 * links their axes through the ChartAxisBinder, whose default direction and visibility the two
 * properties expose. MetaData and LineData build new lists from every registered chart on each
 * read.
 */
using GARNEMEX.Plotting.Core.Charts;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.Core.DataModel;
using System.Windows;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;

namespace GARNEMEX.Plotting.Core.Controller
{
    public abstract class ChartController<C> : BaseViewModel
        where C : AbstractChart
    {
        /// <summary>
        /// Kept in registration order; the base Clear empties only this list and leaves the groups
        /// and modifiers already set on the charts as they are.
        /// </summary>
        private readonly List<C> _charts = new List<C>();
        /// <summary>
        /// One GUID per controller, so every chart registered here shares a vertical chart group
        /// until a vertical BindChart gives it a new one.
        /// </summary>
        private readonly Guid _controllerGuid = Guid.NewGuid();
        private readonly ChartAxisBinder<C> _axisBinder;

        protected abstract IPlotContext BuildControllerPlotContext(C chart);

        /// <summary>
        /// Unlike LinkedAxisVisibility, setting this raises no property change notification.
        /// </summary>
        public ChartDirectionality ChartDirectionality
        {
            get => _axisBinder.ChartDirectionality;
            set => _axisBinder.ChartDirectionality = value;
        }

        public Visibility LinkedAxisVisibility
        {
            get => _axisBinder.LinkedAxisVisibility;
            set
            {
                _axisBinder.LinkedAxisVisibility = value;
                NotifyPropertyChanged(nameof(LinkedAxisVisibility));
            }
        }

        public IEnumerable<IChartMetaData> MetaData
        {
            get
            {
                // A new list is built on each read, so changing the returned list does not change
                // the charts' own collections.
                List<IChartMetaData> retVal = new List<IChartMetaData>();
                foreach (C chart in _charts)
                {
                    retVal.AddRange(chart.ViewModel.MetaData);
                }
                return retVal;
            }
        }

        public IEnumerable<LineData> LineData
        {
            get
            {
                List<LineData> retVal = new List<LineData>();
                foreach (C chart in _charts)
                {
                    // OfType keeps only the items that are LineData and drops nulls and any other
                    // type.
                    retVal.AddRange(chart.ViewModel.LineData.OfType<LineData>());
                }
                return retVal;
            }
        }

        public ChartController(IChartModifierStateController<C> stateController)
        {
            // The binder must exist before the direction and visibility properties are used, since
            // both read through it.
            _axisBinder = new ChartAxisBinder<C>();
            StateController = stateController;
        }

        protected IChartModifierStateController<C> GetModifierStateController()
        {
            return StateController;
        }

        public void RegisterChart(C chart, params C[] charts)
        {
            // The params form needs at least one chart; for example, RegisterChart(a, b, c)
            // registers a, b and c in that order.
            List<C> allCharts = new List<C> { chart };
            allCharts.AddRange(charts);
            RegisterChart(allCharts);
        }

        protected void RegisterChart(IEnumerable<C> charts)
        {
            foreach (C c in charts)
            {
                // Nothing checks for duplicates, so registering a chart twice makes
                // UpdateModifiers() apply its modifiers twice.
                _charts.Add(c);
                IPlotContext plotContext = BuildControllerPlotContext(c);
                c.PlotContextProvider = plotContext;
                c.SetVerticalChartGroup(_controllerGuid.ToString());
                UpdateModifiers(c);
            }
        }

        public void UpdateModifiers()
        {
            // Reapplies the state controller's modifiers to every registered chart, for example
            // after its settings change.
            foreach (C chart in _charts)
            {
                StateController.ApplyModifiers(chart);
            }
        }

        public void UpdateModifiers(C chart)
        {
            StateController.ApplyModifiers(chart);
        }

        public IChartModifierStateController<C> StateController { get; }

        public void BindChart(ShareableAxis primaryAxis, C primaryChart, ShareableAxis secondaryAxis, C secondaryChart, params C[] tertiaryCharts)
        {
            // Uses the controller's current visibility and direction defaults.
            BindChart(LinkedAxisVisibility, ChartDirectionality, primaryAxis, primaryChart, secondaryAxis, secondaryChart, tertiaryCharts);
        }

        public void BindChart(ShareableAxis axis, C primaryChart, C secondaryChart, params C[] tertiaryCharts)
        {
            BindChart(LinkedAxisVisibility, ChartDirectionality, axis, primaryChart, secondaryChart, tertiaryCharts);
        }

        public void BindChart(Visibility linkedAxisVisibility, ChartDirectionality chartDirection, ShareableAxis primaryAxis, C primaryChart, C secondaryChart, params C[] tertiaryCharts)
        {
            // The same axis is passed for both sides.
            BindChart(linkedAxisVisibility, chartDirection, primaryAxis, primaryChart, primaryAxis, secondaryChart, tertiaryCharts);
        }

        private void BindChart(Visibility linkedAxisVisibility, ChartDirectionality chartDirection, ShareableAxis primaryAxis, C primaryChart, ShareableAxis secondaryAxis, C secondaryChart, params C[] tertiaryCharts)
        {
            // Only the primary axis chooses the grouping; the secondary axis has no effect on it.
            if (IsVerticalAxis(primaryAxis, chartDirection))
            {
                AssignVerticalGroup(primaryChart, secondaryChart, tertiaryCharts);
            }
            else
            {
                AssignHorizontalGroup(primaryChart, secondaryChart, tertiaryCharts);
            }

            _axisBinder.Bind(primaryAxis, primaryChart, secondaryAxis, secondaryChart, tertiaryCharts, linkedAxisVisibility, chartDirection);
        }

        private bool IsVerticalAxis(ShareableAxis axis, ChartDirectionality chartDirection)
        {
            // X, Both, XZ and XY count as vertical, and Contextual counts only when the direction
            // is Vertical. Y, Z, YZ and None fall through as horizontal; for example, Contextual
            // with Horizontal gives a horizontal group.
            bool result = false;
            switch (axis)
            {
                case ShareableAxis.X:
                case ShareableAxis.Both:
                case ShareableAxis.XZ:
                case ShareableAxis.XY:
                    result = true;
                    break;
                case ShareableAxis.Contextual:
                    if (chartDirection == ChartDirectionality.Vertical)
                    {
                        result = true;
                    }
                    break;
            }
            return result;
        }

        private void AssignVerticalGroup(C masterChart, C slaveChart, C[] slaves)
        {
            List<C> charts = new List<C>
            {
                masterChart,
                slaveChart
            };
            charts.AddRange(slaves);

            // A new GUID per call, which each chart in this binding gets as both its vertical
            // mouse-event group and its vertical chart group.
            Guid groupUid = Guid.NewGuid();
            foreach (C chart in charts)
            {
                chart.SetVerticalMouseEventGroup(groupUid.ToString());
                chart.SetVerticalChartGroup(groupUid.ToString());
            }
        }

        private void AssignHorizontalGroup(C masterChart, C slaveChart, C[] slaves)
        {
            List<C> charts = new List<C>
            {
                masterChart,
                slaveChart
            };
            charts.AddRange(slaves);

            // Horizontal grouping sets only the chart group; no mouse-event group is assigned.
            Guid groupUid = Guid.NewGuid();
            foreach (C chart in charts)
            {
                chart.SetHorizontalChartGroup(groupUid.ToString());
            }
        }

        public virtual void Clear()
        {
            _charts.Clear();
        }
    }
}
