/*
 * Supplies a WPF Control to be used as a menu item.
 */
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.ContextMenu.ContextActions
{
    public interface IPresenter
    {
        Control GetMenuItem();
    }
}
