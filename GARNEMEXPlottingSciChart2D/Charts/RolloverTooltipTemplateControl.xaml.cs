/*
 * Code-behind that only loads the control's XAML-defined content through InitializeComponent when
 * constructed.
 */
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts
{
    /// <summary>
    /// Interaction logic for RolloverTooltipTemplateControl.xaml
    /// </summary>
    internal partial class RolloverTooltipTemplateControl : UserControl
    {
        public RolloverTooltipTemplateControl()
        {
            InitializeComponent();
        }
    }
}
