/*
 * Exposes a 2D chart's interaction and display settings as bindable properties that hold no values
 * of their own: each one reads from and writes to a shared Chart2DStateController, then raises a
 * change notification. That state controller is built from the provider inside the
 * base-constructor call and fetched back from the base class, so this class and the base class use
 * one instance. For each chart, BuildControllerPlotContext creates a context provider that reads
 * line data and metadata from this controller. Its context menu options are built on the same
 * state controller.
 */
using System.Collections.Generic;
using System.Windows;
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.Core.Charts.Modifiers;
using GARNEMEX.Plotting.Core.Controller;
using GARNEMEX.Plotting.Core.DataModel;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.SciChart2D.Charts;
using GARNEMEX.Plotting.SciChart2D.Charts.State;

namespace GARNEMEX.Plotting.SciChart2D.Controller
{
    public class Chart2DController : ChartController<Chart2D>
    {
        /// <summary>
        /// Kept only so that each context built in BuildControllerPlotContext can be handed the
        /// same provider.
        /// </summary>
        private readonly Chart2DProvider _provider;

        /// <summary>
        /// Each property below follows this pattern: the value lives in StateController, and only
        /// writes made through these setters raise this controller's notification. A write made on
        /// StateController directly changes what the getter returns but raises no event here.
        /// </summary>
        public bool IsPanningEnabled
        {
            get
            {
                return StateController.IsPanningEnabled;
            }
            set
            {
                StateController.IsPanningEnabled = value;
                NotifyPropertyChanged(nameof(IsPanningEnabled));
            }
        }

        public bool IsBobberEnabled
        {
            get
            {
                return StateController.IsBobberEnabled;
            }
            set
            {
                StateController.IsBobberEnabled = value;
                NotifyPropertyChanged(nameof(IsBobberEnabled));
            }
        }

        public bool IsSelectionEnabled
        {
            get
            {
                return StateController.IsSelectionEnabled;
            }
            set
            {
                StateController.IsSelectionEnabled = value;
                NotifyPropertyChanged(nameof(IsSelectionEnabled));
            }
        }

        public bool IsRectangleZoomEnabled
        {
            get
            {
                return StateController.IsRectangleZoomEnabled;
            }
            set
            {
                StateController.IsRectangleZoomEnabled = value;
                NotifyPropertyChanged(nameof(IsRectangleZoomEnabled));
            }
        }

        public bool GrowExtentsOnDataChange
        {
            get
            {
                return StateController.GrowExtentsOnDataChange;
            }
            set
            {
                StateController.GrowExtentsOnDataChange = value;
                NotifyPropertyChanged(nameof(GrowExtentsOnDataChange));
            }
        }

        public bool ZoomToExtentsOnDataChange
        {
            get
            {
                return StateController.ZoomToExtentsOnDataChange;
            }
            set
            {
                StateController.ZoomToExtentsOnDataChange = value;
                NotifyPropertyChanged(nameof(ZoomToExtentsOnDataChange));
            }
        }

        public bool CollapseTableXValues
        {
            get
            {
                return StateController.CollapseTableXValues;
            }
            set
            {
                StateController.CollapseTableXValues = value;
                NotifyPropertyChanged(nameof(CollapseTableXValues));
            }
        }

        public Visibility LegendVisibility
        {
            get
            {
                return StateController.LegendVisibility;
            }
            set
            {
                StateController.LegendVisibility = value;
                NotifyPropertyChanged(nameof(LegendVisibility));
            }
        }

        public DataTemplate RolloverTooltipTemplate
        {
            get
            {
                return StateController.RolloverTooltipTemplate;
            }
            set
            {
                StateController.RolloverTooltipTemplate = value;
                NotifyPropertyChanged(nameof(RolloverTooltipTemplate));
            }
        }

        public bool UseIsotropicRendering
        {
            get
            {
                return StateController.UseIsotropicRendering;
            }
            set
            {
                StateController.UseIsotropicRendering = value;
                NotifyPropertyChanged(nameof(UseIsotropicRendering));
            }
        }

        /// <summary>
        /// Set once in the constructor. The as-cast gives null if the base class's object is not a
        /// Chart2DStateController, and every property above would then throw on access.
        /// </summary>
        internal Chart2DStateController StateController { get; }

        /// <summary>
        /// The state controller is created inside the base-call argument, so the provider is passed
        /// both to it and to the field.
        /// </summary>
        public Chart2DController(Chart2DProvider chart2DProvider) : base(new Chart2DStateController(chart2DProvider))
        {
            _provider = chart2DProvider;
            // The instance created in the base call can't be captured there, so it is read back
            // from the base class and cast to its concrete type.
            StateController = GetModifierStateController() as Chart2DStateController;
        }

        /// <summary>
        /// Builds a separate context for each chart, but every context shares this controller and
        /// the one provider.
        /// </summary>
        protected override IPlotContext BuildControllerPlotContext(Chart2D chart)
        {
            return new Chart2DControllerContextProvider(_provider, this, chart);
        }
    }

    /// <summary>
    /// Plot context whose line and metadata lists are read live from the owning controller rather
    /// than stored.
    /// </summary>
    class Chart2DControllerContextProvider : Chart2DContextProvider
    {
        private readonly Chart2DController _controller;

        /// <summary>
        /// Each read builds a new list, so callers can add to or remove from it without touching
        /// the controller's collection. The LineData objects inside are the same instances, though.
        /// </summary>
        public override List<LineData> ChartLines => new(_controller.LineData);
        public override List<IChartMetaData> MetaData => new(_controller.MetaData);

        public Chart2DControllerContextProvider(Chart2DProvider chartProvider, Chart2DController controller, Chart2D chart):base(chart)
        {
            ChartProvider = chartProvider;
            _controller = controller;

            // The menu options get the same state controller as the properties above, so both work
            // on one set of values.
            ContextMenuOptions = new Plot2DContextMenuOptions(controller.StateController);
        }
    }
}
