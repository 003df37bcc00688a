/*
 * Code-behind for a custom legend user control whose constructor only loads its XAML-defined
 * content.
 */
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Legend
{
    /// <summary>
    /// Interaction logic for CustomLegendUserControl.xaml
    /// </summary>
    public partial class CustomLegendUserControl : UserControl
    {
        public CustomLegendUserControl()
        {
            InitializeComponent();
        }
    }
}
