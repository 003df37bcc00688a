using System.Windows;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Annotations.Interfaces
{
    /// <summary>
    /// Interaction logic for AxisLine.xaml
    /// </summary>
    public partial class AxisLine : UserControl
    {
        /// <summary>
        /// Each line's end is set from the label margin once, after InitializeComponent, so later
        /// margin changes do not move the lines.
        /// </summary>
        public AxisLine()
        {
            this.InitializeComponent();
            // The left line ends at the label's left margin and the right line at its right
            // margin.
            this.MainLineLeft.X2 = LblText.Margin.Left;
            this.MainLineRight.X2 = LblText.Margin.Right;
        }

        /// <summary>
        /// Writes the label margin to the console
        /// </summary>
        public void LogMargin()
        {
                System.Console.WriteLine(this.LblText.Margin);
            }
        }
    }
