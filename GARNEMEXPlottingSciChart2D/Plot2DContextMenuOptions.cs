/*
 * Exposes a Chart2DStateController as context menu options. The five interaction toggles read and
 * write straight through to the controller, so each holder of the same controller sees a change at
 * once. The three Show flags are kept only in this instance, start false and are not passed to the
 * controller.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.SciChart2D.Charts.State;

namespace GARNEMEX.Plotting.SciChart2D
{
    public class Plot2DContextMenuOptions : IContextMenuOptions
    {
        /// <summary>
        /// Never null-checked; a null controller only fails on the first toggle access.
        /// </summary>
        private readonly Chart2DStateController _stateController;

        public bool IsBobberEnabled
        {
            get => _stateController.IsBobberEnabled;
            set => _stateController.IsBobberEnabled = value;
        }

        public bool IsPanningEnabled
        {
            get => _stateController.IsPanningEnabled;
            set => _stateController.IsPanningEnabled = value;
        }

        public bool IsRectangleZoomEnabled
        {
            get => _stateController.IsRectangleZoomEnabled;
            set => _stateController.IsRectangleZoomEnabled = value;
        }

        public bool IsSelectionEnabled
        {
            get => _stateController.IsSelectionEnabled;
            set => _stateController.IsSelectionEnabled = value;
        }

        public bool ContextMenuEnabled
        {
            get => _stateController.ContextMenuEnabled;
            set => _stateController.ContextMenuEnabled = value;
        }
        
        /// <summary>
        /// Unlike the toggles above, these are plain auto-properties.
        /// </summary>
        public bool ShowZoomActions { get; set; }
        public bool ShowPanSelectActions { get; set; }
        public bool ShowBobberAction { get; set; }

        public Plot2DContextMenuOptions(Chart2DStateController stateController)
        {
            _stateController = stateController;
        }
    }
}
