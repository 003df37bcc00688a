// Plain stand-in for the commercial chart renderer's themes: named sets of brushes and colours, kept in a table.
using System.Windows;
using System.Windows.Media;
using SciChart.Charting.Themes;

namespace SciChart.Charting.Themes
{
    public interface IThemeProvider
    {
        Color AxisBandsFill { get; set; }
        Color Axis3DBandsFill { get; set; }
        Color AxisPlaneBackgroundFill { get; set; }
        Color ShadowEffectColor { get; set; }
        Color PlaneBorderColor { get; set; }
        Brush CursorLabelBackgroundBrush { get; set; }
        Brush CursorLabelBorderBrush { get; set; }
        Brush CursorLabelForeground { get; set; }
        Brush CursorLineBrush { get; set; }
        Brush DefaultAnnotationsGripsBackroundBrush { get; set; }
        Brush DefaultAnnotationsGripsBorderBrush { get; set; }
        Brush DefaultAxisMarkerAnnotationBackground { get; set; }
        Brush DefaultAxisMarkerAnnotationForeground { get; set; }
        Brush DefaultCandleDownBodyBrush { get; set; }
        Color DefaultCandleDownWickColor { get; set; }
        Brush DefaultCandleUpBodyBrush { get; set; }
        Color DefaultCandleUpWickColor { get; set; }
        Brush DefaultColorMapBrush { get; set; }
        Brush DefaultColumnFillBrush { get; set; }
        Color DefaultColumnOutlineColor { get; set; }
        Color DefaultDownBandFillColor { get; set; }
        Color DefaultDownBandLineColor { get; set; }
        Color DefaultLineSeriesColor { get; set; }
        Brush DefaultMountainAreaBrush { get; set; }
        Color DefaultMountainLineColor { get; set; }
        Brush DefaultTextAnnotationBackground { get; set; }
        Brush DefaultTextAnnotationForeground { get; set; }
        Color DefaultUpBandFillColor { get; set; }
        Color DefaultUpBandLineColor { get; set; }
        Brush GridBackgroundBrush { get; set; }
        Brush GridBorderBrush { get; set; }
        Brush LegendBackgroundBrush { get; set; }
        Brush MajorGridLinesBrush { get; set; }
        Brush MinorGridLinesBrush { get; set; }
        Brush OverviewFillBrush { get; set; }
        Brush RolloverLabelBackgroundBrush { get; set; }
        Brush RolloverLabelBorderBrush { get; set; }
        Brush RolloverLineStroke { get; set; }
        Brush RubberBandFillBrush { get; set; }
        Brush RubberBandStrokeBrush { get; set; }
        Brush SciChartBackground { get; set; }
        Brush ScrollbarBackgroundBrush { get; set; }
        Brush ScrollbarBorderBrush { get; set; }
        Brush ScrollbarGripsBackgroundBrush { get; set; }
        Brush ScrollbarViewportBackgroundBrush { get; set; }
        Brush ScrollbarViewportBorderBrush { get; set; }
        Brush TickTextBrush { get; set; }
    }
}

namespace SciChart.Charting
{
    /// <summary>A theme as a table of values; a theme made from a resource dictionary reads its keys.</summary>
    public class ThemeProvider : IThemeProvider
    {
        public ThemeProvider() { }

        internal ThemeProvider(ResourceDictionary dictionary)
        {
            foreach (var property in typeof(IThemeProvider).GetProperties())
            {
                if (dictionary.Contains(property.Name) && property.PropertyType.IsInstanceOfType(dictionary[property.Name]))
                    property.SetValue(this, dictionary[property.Name]);
            }
        }

        public Color AxisBandsFill { get; set; }
        public Color Axis3DBandsFill { get; set; }
        public Color AxisPlaneBackgroundFill { get; set; }
        public Color ShadowEffectColor { get; set; }
        public Color PlaneBorderColor { get; set; }
        public Brush CursorLabelBackgroundBrush { get; set; } = Brushes.White;
        public Brush CursorLabelBorderBrush { get; set; } = Brushes.Gray;
        public Brush CursorLabelForeground { get; set; } = Brushes.Black;
        public Brush CursorLineBrush { get; set; } = Brushes.Gray;
        public Brush DefaultAnnotationsGripsBackroundBrush { get; set; } = Brushes.White;
        public Brush DefaultAnnotationsGripsBorderBrush { get; set; } = Brushes.Gray;
        public Brush DefaultAxisMarkerAnnotationBackground { get; set; } = Brushes.White;
        public Brush DefaultAxisMarkerAnnotationForeground { get; set; } = Brushes.Black;
        public Brush DefaultCandleDownBodyBrush { get; set; } = Brushes.Red;
        public Color DefaultCandleDownWickColor { get; set; } = Colors.Red;
        public Brush DefaultCandleUpBodyBrush { get; set; } = Brushes.Green;
        public Color DefaultCandleUpWickColor { get; set; } = Colors.Green;
        public Brush DefaultColorMapBrush { get; set; } = Brushes.Blue;
        public Brush DefaultColumnFillBrush { get; set; } = Brushes.SteelBlue;
        public Color DefaultColumnOutlineColor { get; set; } = Colors.SteelBlue;
        public Color DefaultDownBandFillColor { get; set; } = Colors.LightPink;
        public Color DefaultDownBandLineColor { get; set; } = Colors.Red;
        public Color DefaultLineSeriesColor { get; set; } = Colors.SteelBlue;
        public Brush DefaultMountainAreaBrush { get; set; } = Brushes.LightSteelBlue;
        public Color DefaultMountainLineColor { get; set; } = Colors.SteelBlue;
        public Brush DefaultTextAnnotationBackground { get; set; } = Brushes.Transparent;
        public Brush DefaultTextAnnotationForeground { get; set; } = Brushes.Black;
        public Color DefaultUpBandFillColor { get; set; } = Colors.LightGreen;
        public Color DefaultUpBandLineColor { get; set; } = Colors.Green;
        public Brush GridBackgroundBrush { get; set; } = Brushes.White;
        public Brush GridBorderBrush { get; set; } = Brushes.Gray;
        public Brush LegendBackgroundBrush { get; set; } = Brushes.White;
        public Brush MajorGridLinesBrush { get; set; } = Brushes.LightGray;
        public Brush MinorGridLinesBrush { get; set; } = Brushes.WhiteSmoke;
        public Brush OverviewFillBrush { get; set; } = Brushes.LightGray;
        public Brush RolloverLabelBackgroundBrush { get; set; } = Brushes.White;
        public Brush RolloverLabelBorderBrush { get; set; } = Brushes.Gray;
        public Brush RolloverLineStroke { get; set; } = Brushes.Gray;
        public Brush RubberBandFillBrush { get; set; } = Brushes.LightBlue;
        public Brush RubberBandStrokeBrush { get; set; } = Brushes.Blue;
        public Brush SciChartBackground { get; set; } = Brushes.White;
        public Brush ScrollbarBackgroundBrush { get; set; } = Brushes.White;
        public Brush ScrollbarBorderBrush { get; set; } = Brushes.Gray;
        public Brush ScrollbarGripsBackgroundBrush { get; set; } = Brushes.LightGray;
        public Brush ScrollbarViewportBackgroundBrush { get; set; } = Brushes.White;
        public Brush ScrollbarViewportBorderBrush { get; set; } = Brushes.Gray;
        public Brush TickTextBrush { get; set; } = Brushes.Black;
    }

    public class ThemeAppliedEventArgs : EventArgs
    {
        public ThemeAppliedEventArgs(string newTheme) { NewTheme = newTheme; }
        public string NewTheme { get; }
    }

    /// <summary>The named themes; the one applied last is the current <see cref="ThemeProvider"/>.</summary>
    public static class ThemeManager
    {
        /// <summary>
        /// This stub knows only BrightSpark at start. SciChart also registers its other built-in
        /// themes, so here GetThemeProvider and SetTheme throw for those names unless they are
        /// added with AddTheme.
        /// </summary>
        private static readonly Dictionary<string, IThemeProvider> Themes = new()
        {
            ["BrightSpark"] = new ThemeProvider(),
        };

        public static IThemeProvider ThemeProvider { get; private set; } = Themes["BrightSpark"];

        public static event EventHandler<ThemeAppliedEventArgs> ThemeApplied;

        public static IList<string> AllThemes => Themes.Keys.ToList();

        public static IThemeProvider GetThemeProvider(string theme) =>
            Themes.TryGetValue(theme, out IThemeProvider provider) ? provider : throw new ArgumentException("Unknown theme " + theme);

        public static void AddTheme(string theme, ResourceDictionary dictionary) => Themes[theme] = new ThemeProvider(dictionary);

        /// <summary>
        /// In this stub the theme becomes the single global ThemeProvider, and the element serves
        /// only as the sender of ThemeApplied. SciChart instead sets the Theme attached property,
        /// so the theme applies to that element.
        /// </summary>
        public static void SetTheme(DependencyObject element, string theme)
        {
            ThemeProvider = GetThemeProvider(theme);
            ThemeApplied?.Invoke(element, new ThemeAppliedEventArgs(theme));
        }
    }
}
