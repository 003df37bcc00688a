/*
 * Draws a thin black frame around the chart's modifier surface. After a render, a transparent
 * rectangle is added to the surface once, and its width and height are bound to the surface's
 * actual size so it follows resizes.
 */
using System.Windows;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Shapes;

using SciChart.Charting.ChartModifiers;
using SciChart.Charting.Utility;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.Modifiers
{
    public class BorderModifier : ChartModifierBase
    {
        private readonly Rectangle _rect;

        public override void OnParentSurfaceRendered(SciChartRenderedMessage e)
        {
            base.OnParentSurfaceRendered(e);

            // The Contains check makes this run once, not on every render; the size bindings are
            // only set on that first pass.
            if (!ModifierSurface.Children.Contains(_rect))
            {
                ModifierSurface.Children.Add(_rect);

                if (ModifierSurface is UIElement surface)
                {
                    Binding widthBinding = new Binding("ActualWidth") { Source = surface };
                    Binding heightBinding = new Binding("ActualHeight") { Source = surface };

                    _rect.SetBinding(Rectangle.WidthProperty, widthBinding);
                    _rect.SetBinding(Rectangle.HeightProperty, heightBinding);
                }
            }
        }

        public BorderModifier()
        {
            _rect = new Rectangle
            {
                Fill = Brushes.Transparent,
                Stroke = Brushes.Black,
                StrokeThickness = 0.5,
            };
        }
    }
}
