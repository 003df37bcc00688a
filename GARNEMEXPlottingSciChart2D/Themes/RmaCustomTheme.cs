/*
 * Builds a resource dictionary of SciChart theme keys, mostly copied from the BrightSpark theme
 * provider. A few entries are replaced: a transparent axis band fill, a lighter minor grid brush
 * and a fixed label foreground. Every value is read from the provider once, in the constructor, so
 * later reassignment of a provider property does not change this dictionary.
 */
using SciChart.Charting;
using SciChart.Charting.Themes;
using System.Windows;
using System.Windows.Media;

namespace GARNEMEX.Plotting.SciChart2D.Themes
{
    /// <summary>
    /// A custom theme based on the BrightSpark theme
    /// </summary>
    public class RmaCustomTheme : ResourceDictionary
    {
        /// <summary>
        /// Initializes a new instance of the <see cref="RmaCustomTheme"/> class.
        /// </summary>
        public RmaCustomTheme()
        {
            // The provider is looked up by its registered theme name.
            IThemeProvider brightTheme = ThemeManager.GetThemeProvider("BrightSpark");
            // This must stay before the MinorGridLinesBrush entry, which reads the provider
            // property back. Moving it after that Add would store the theme's default brush
            // instead. The value is RGB (200, 200, 200), a light grey.
            brightTheme.MinorGridLinesBrush = new SolidColorBrush(Color.FromRgb(200, 200, 200));

            // The first FromArgb argument is alpha, so 0 gives a fully transparent value. It is
            // stored as a Color, not as a brush.
            Add("AxisBandsFill", Color.FromArgb(0, 0, 0, 0)); // changed from brightTheme.AxisBandsFill to transparent 
            // Each key is added exactly once. ResourceDictionary.Add throws on a key that is
            // already present, so to change an entry, edit its existing Add rather than adding
            // another.
            Add("Axis3DBandsFill", brightTheme.Axis3DBandsFill);
            Add("AxisPlaneBackgroundFill", brightTheme.AxisPlaneBackgroundFill);
            Add("ShadowEffectColor", brightTheme.ShadowEffectColor);
            Add("PlaneBorderColor", brightTheme.PlaneBorderColor);
            Add("CursorLabelBackgroundBrush", brightTheme.CursorLabelBackgroundBrush);
            Add("CursorLabelBorderBrush", brightTheme.CursorLabelBorderBrush);
            Add("CursorLabelForeground", brightTheme.CursorLabelForeground);
            Add("CursorLineBrush", brightTheme.CursorLineBrush);
            Add("DefaultAnnotationsGripsBackroundBrush", brightTheme.DefaultAnnotationsGripsBackroundBrush);
            Add("DefaultAnnotationsGripsBorderBrush", brightTheme.DefaultAnnotationsGripsBorderBrush);
            Add("DefaultAxisMarkerAnnotationBackground", brightTheme.DefaultAxisMarkerAnnotationBackground);
            Add("DefaultAxisMarkerAnnotationForeground", brightTheme.DefaultAxisMarkerAnnotationForeground);
            Add("DefaultCandleDownBodyBrush", brightTheme.DefaultCandleDownBodyBrush);
            Add("DefaultCandleDownWickColor", brightTheme.DefaultCandleDownWickColor);
            Add("DefaultCandleUpBodyBrush", brightTheme.DefaultCandleUpBodyBrush);
            Add("DefaultCandleUpWickColor", brightTheme.DefaultCandleUpWickColor);
            Add("DefaultColorMapBrush", brightTheme.DefaultColorMapBrush);
            Add("DefaultColumnFillBrush", brightTheme.DefaultColumnFillBrush);
            Add("DefaultColumnOutlineColor", brightTheme.DefaultColumnOutlineColor);
            Add("DefaultDownBandFillColor", brightTheme.DefaultDownBandFillColor);
            Add("DefaultDownBandLineColor", brightTheme.DefaultDownBandLineColor);
            // Reuses the same provider properties as the two Default band entries above, so both
            // key pairs hold the same values. Giving one key a different value needs its own Add
            // argument.
            Add("DownBandSeriesFillColor", brightTheme.DefaultDownBandFillColor);
            Add("DownBandSeriesLineColor", brightTheme.DefaultDownBandLineColor);
            Add("DefaultLineSeriesColor", brightTheme.DefaultLineSeriesColor);
            Add("DefaultMountainAreaBrush", brightTheme.DefaultMountainAreaBrush);
            Add("DefaultMountainLineColor", brightTheme.DefaultMountainLineColor);
            Add("DefaultTextAnnotationBackground", brightTheme.DefaultTextAnnotationBackground);
            Add("DefaultTextAnnotationForeground", brightTheme.DefaultTextAnnotationForeground);
            Add("DefaultUpBandFillColor", brightTheme.DefaultUpBandFillColor);
            Add("DefaultUpBandLineColor", brightTheme.DefaultUpBandLineColor);
            // Mirrors the down-band pair: the Up series keys share values with
            // DefaultUpBandFillColor and DefaultUpBandLineColor.
            Add("UpBandSeriesFillColor", brightTheme.DefaultUpBandFillColor);
            Add("UpBandSeriesLineColor", brightTheme.DefaultUpBandLineColor);
            Add("GridBackgroundBrush", brightTheme.GridBackgroundBrush);
            Add("GridBorderBrush", brightTheme.GridBorderBrush);
            Add("LegendBackgroundBrush", brightTheme.LegendBackgroundBrush);
            // A fixed RGB (80, 80, 80) dark grey brush, created here instead of taken from the
            // theme, so it stays the same whatever the provider defines.
            Add("LabelForegroundBrush", new SolidColorBrush(Color.FromRgb(80, 80, 80)));
            Add("MajorGridLinesBrush", brightTheme.MajorGridLinesBrush);
            // Picks up the grey brush assigned to the provider above.
            Add("MinorGridLinesBrush", brightTheme.MinorGridLinesBrush);
            Add("OverviewFillBrush", brightTheme.OverviewFillBrush);
            Add("RolloverLabelBackgroundBrush", brightTheme.RolloverLabelBackgroundBrush);
            Add("RolloverLabelBorderBrush", brightTheme.RolloverLabelBorderBrush);
            Add("RolloverLineStroke", brightTheme.RolloverLineStroke);
            Add("RubberBandFillBrush", brightTheme.RubberBandFillBrush);
            Add("RubberBandStrokeBrush", brightTheme.RubberBandStrokeBrush);
            Add("SciChartBackground", brightTheme.SciChartBackground);
            Add("ScrollbarBackgroundBrush", brightTheme.ScrollbarBackgroundBrush);
            Add("ScrollbarBorderBrush", brightTheme.ScrollbarBorderBrush);
            Add("ScrollbarGripsBackgroundBrush", brightTheme.ScrollbarGripsBackgroundBrush);
            Add("ScrollbarViewportBackgroundBrush", brightTheme.ScrollbarViewportBackgroundBrush);
            Add("ScrollbarViewportBorderBrush", brightTheme.ScrollbarViewportBorderBrush);
            Add("TickTextBrush", brightTheme.TickTextBrush);
            Add("UpWickColor", brightTheme.DefaultCandleDownWickColor); // Anomalous
            Add("DownWickColor", brightTheme.DefaultCandleDownWickColor); // Anomalous
            Add("LineSeriesColor", brightTheme.DefaultCandleDownWickColor); // Anomalous
            Add("MountainLineColor", brightTheme.DefaultCandleDownWickColor); // Anomalous
            // Takes the provider's default mountain area brush, the same value stored under
            // DefaultMountainAreaBrush.
            Add("MountainAreaBrush", brightTheme.DefaultMountainAreaBrush);
            Add("ColumnLineColor", brightTheme.DefaultCandleDownWickColor);
            Add("ColumnFillColor", brightTheme.DefaultCandleDownWickColor); // Anomalous
        }
    }
}
