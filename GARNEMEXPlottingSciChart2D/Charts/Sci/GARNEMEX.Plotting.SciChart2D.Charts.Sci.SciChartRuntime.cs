/*
 * Sets up SciChart for the process and loads its license. The static constructor runs once, before
 * any member is used. It registers a custom theme, registers three series factories and sends
 * SciChart's debug log to NLog. InitSciChart2D then takes the license text from the configured
 * file path, or from the built-in constant when that gives nothing. It loads the libraries with
 * that text and sets Initialized only after the load succeeds.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using GARNEMEX.Plotting.Core.Services;
using GARNEMEX.Plotting.SciChart2D.Charts.Sci.Factories;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap;
using GARNEMEX.Plotting.SciChart2D.Themes;
using SciChart.Charting;
using NLog;
using SciChart.Charting.Model.ChartSeries;
using SciChart.Charting.Model.DataSeries;
using SciChart.Charting.Themes;
using SciChart.Charting.Visuals;
using SciChart.Core.Utility;
using SciChart.Drawing;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci;
internal static class SciChartRuntime
{
    private static readonly Logger Logger = LogManager.GetCurrentClassLogger();
    /// <summary>
    /// Set to true only after LoadLibrariesAndLicenseAsync completes. A failed load leaves it
    /// false, so the next InitSciChart2D call tries again.
    /// </summary>
    public static bool Initialized = false;

    private const string DEFAULT_RUNTIME_LICENSE = @"YOUR_SCICHART_RUNTIME_LICENSE_KEY";
    /// <summary>
    /// Because this runs before the first member access, themes and series factories are registered
    /// before InitSciChart2D reads any license.
    /// </summary>
    static SciChartRuntime()
    {
        InitThemes();
        InitChartRenderServices();
        
        // Create the logger
        var logger = new SciChartNLogger();

        // Tell the SciChartDebugLogger to use your custom logger
        SciChartDebugLogger.Instance.SetLogger(logger);
    }

    private static void InitChartRenderServices()
    {
        // Each registration links a data type to the factory that builds its data series and
        // renderable series view model. Line data, line data with two Y values and heat map data
        // are covered.
        ChartRendererService<IDataSeries, IRenderableSeriesViewModel>.RegisterService(new XyySciLineData2DSeriesFactory(), typeof(IXyySciLineData2D));
        ChartRendererService<IDataSeries, IRenderableSeriesViewModel>.RegisterService(new SciLineData2DSeriesFactory(), typeof(SciLineData));
        ChartRendererService<IDataSeries, IRenderableSeriesViewModel>.RegisterService(new HeatMapSeriesFactory(), typeof(IHeatMapData));
    }

    private static void InitThemes()
    {
        IThemeProvider bsTheme = ThemeManager.GetThemeProvider("BrightSpark");
        // The light grey (RGB 200, 200, 200) is set on the BrightSpark provider itself. It is then
        // copied to the custom theme below.
        bsTheme.MinorGridLinesBrush = new SolidColorBrush(Color.FromRgb(200, 200, 200));
        // If adding the custom theme throws, the error is only logged. The BrightSpark change
        // above stays in place and static setup goes on to register the factories.
        try
        {
            ThemeManager.AddTheme("Rma Custom Theme", new RmaCustomTheme());
            var newTheme = ThemeManager.GetThemeProvider("Rma Custom Theme");
            // The custom theme takes both grid brushes from BrightSpark, so the two themes draw
            // the same grid lines.
            newTheme.MinorGridLinesBrush = bsTheme.MinorGridLinesBrush;
            newTheme.MajorGridLinesBrush = bsTheme.MajorGridLinesBrush;
        }
        catch(Exception ex)
        {
            Logger.Error(ex, "RMA Custom Theme was not properly formed and has not been added.  See error message.");
        }
    }

    internal static async Task InitSciChart2D()
    {
        // Does nothing once a load has succeeded. Callers may invoke it on every chart creation.
        if (!Initialized)
        {
            string licenseFileText = null;
            string licenseFileLocation = Properties.Settings.Default.RuntimeLicenseLocation;
            if (!string.IsNullOrWhiteSpace(licenseFileLocation))
            {
                Logger.Trace("Reading license file from: {SciChartLicenseFile}", licenseFileLocation);   
                licenseFileText = ReadLicenseFromLicenseLoc(licenseFileLocation);
            }

            // The text is still null when no location is configured or no file exists at the
            // configured path.
            if (licenseFileText == null)
            {
                Logger.Trace("Using default runtime license.");
                licenseFileText = DEFAULT_RUNTIME_LICENSE;
            }
            
            try
            {
                // The exception is logged and then rethrown, so the caller sees the failure and
                // Initialized stays false.
                await SciChart2DInitializer.LoadLibrariesAndLicenseAsync(licenseFileText, @"C:\Temp");
                
                Initialized = true;
            }
            catch(Exception ex)
            {
                Logger.Error(ex, "Unable to initialize license file text.  Error message contains details.");
                throw;
            }
        }
    }

    /// <summary>
    /// Attempts to read a SciChart License from the licenseLoc path.  Returns null if no file exists at the specified path.
    /// </summary>
    private static string ReadLicenseFromLicenseLoc(string licenseLoc)
    {
        // Returns null rather than throwing when the file is missing. InitSciChart2D relies on
        // this to fall back to the default license.
        string licenseFileText = null;
        if (File.Exists(licenseLoc))
        {
            Logger.Trace("Reading license file doesn't exist at {SciChartLicenseFile}");
            IEnumerable<string> lines = File.ReadLines(licenseLoc);
            // Lines are re-joined with Environment.NewLine, so the file's own line endings are
            // replaced by the platform's.
            licenseFileText = string.Join(Environment.NewLine, lines);
        }

        return licenseFileText;
    }
}
