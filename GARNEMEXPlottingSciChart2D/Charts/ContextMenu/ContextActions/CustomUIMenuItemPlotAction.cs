/*
 * A user control that presents itself as a context-menu entry. GetMenuItem takes a MenuItem from
 * the control's resources under the key MenuItemOutput and puts the control in as its header,
 * while a click only writes a log line.
 */
using GARNEMEX.Plotting.Core.Charts.ContextMenu;
using NLog;
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public class CustomUIMenuItemPlotAction : UserControl, IPlotAction, IPresenter
    {
        private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
        public int Index => 1;
        public string Tooltip => null;

        /// <summary>
        /// Settable from outside but readable only by this class and its subclasses.
        /// </summary>
        public IPlotContext Context { protected get; set; } //must set after object has its context set

        public void ActionPerformed(object sender, RoutedEventArgs e, IPlotContext context)
        {
            Logger.Info("Action performed called on a custom UI action");
        }

        public Control GetMenuItem()
        {
            // The result is null when the resource is missing or is not a MenuItem, and the menu
            // provider then builds a plain item instead.
            MenuItem item = Resources["MenuItemOutput"] as MenuItem;
            if (item != null)
            {
                item.Header = this;
            }

            return item;
        }

        public virtual bool IsValidForContext(IPlotContext context)
        {
            return true;
        }

        public virtual void ContextMenuIsOpening(IPlotContext context)
        {
        }
    }
}
