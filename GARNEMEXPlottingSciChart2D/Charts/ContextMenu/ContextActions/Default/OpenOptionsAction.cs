/*
 * Menu entry that opens the global chart options window, a single instance shared by every action
 * of this type.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using GARNEMEX.Plotting.SciChart2D.Editors.Options;
using System.Windows;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions.Default
{
    internal class OpenOptionsAction : MenuItemPlotAction
    {
        /// <summary>
        /// Created once, when the class is first used, and reused for all contexts.
        /// </summary>
        private static Plot2DOptionsWindow _windowSingleton = new Plot2DOptionsWindow();

        public OpenOptionsAction(IPlotContext context) : base(context)
        {
        }

        public override string Name => "Chart Options ...";

        public override string Tooltip => "Opens the global chart options window.";

        public override void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            // An already visible window is only focused and keeps its current values. Otherwise
            // its values are reset before it is shown.
            if (_windowSingleton.IsVisible)
            {
                _windowSingleton.Focus();
                return;
            }

            _windowSingleton.ResetValues();
            _windowSingleton.Show();
        }
    }
}
