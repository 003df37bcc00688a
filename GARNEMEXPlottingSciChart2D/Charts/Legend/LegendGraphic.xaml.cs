/*
 * Code-behind for a user control that only loads its XAML layout and holds no logic of its own.
 */
using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Legend
{
    /// <summary>
    /// Interaction logic for LegendGraphic.xaml
    /// </summary>
    public partial class LegendGraphic : UserControl
    {
        public LegendGraphic()
        {
            InitializeComponent();
        }
    }
}
