using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.SciChart2D.Properties;
using SciChart.Charting;
using System;

namespace GARNEMEX.Plotting.SciChart2D.Themes
{
    /// <summary>
    /// Plotting preferences for SciChart
    /// </summary>
    /// <seealso cref="GARNEMEX.CS.ViewModels.BaseViewModel"/>
    public class SciChartPrefRegistry : BaseViewModel
    {
        /// <summary>
        /// Held in memory and loaded from the index saved in settings; the setter writes an index
        /// back to settings.
        /// </summary>
        private RenderQuality _renderQuality;

        /// <summary>Singleton of the Pref registry class for controlling SciChart Plot Theme Preferences</summary>
        public static SciChartPrefRegistry Singleton { get; private set; }

        /// <summary>
        /// Initializes static members of the <see cref="SciChartPrefRegistry"/> class.
        /// </summary>
        static SciChartPrefRegistry()
        {
            // Created once in the static constructor; the private constructor blocks any other
            // instance.
            Singleton = new SciChartPrefRegistry();
        }

        /// <summary>
        /// Gets the SciChart settings file
        /// </summary>
        private readonly Settings _default = Settings.Default;

        /// <summary> Gets or sets the selected theme.</summary>
        public string SelectedTheme
        {
            get { return _default.SciChartTheme; }
            set 
            { 
                // Names not listed by ThemeManager are ignored without notice, leaving the
                // previous theme and raising no change notification.
                if(ThemeManager.AllThemes.Contains(value))
                {
                    _default.SciChartTheme = value;
                    NotifyPropertyChanged(nameof(SelectedTheme));
                }
            }
        }
        /// <summary>Gets or sets the preferred plot rendering quality.</summary>
        public RenderQuality PlotRenderQuality 
        {
            get => _renderQuality;
            set
            {
                if(_renderQuality == value)
                {
                    return;
                }
                _renderQuality = value;

                // Stores the value's position in Enum.GetValues order; e.g. the third declared
                // value is saved as 2. If no match were found the count would equal the number of
                // values.
                Array renderQualityValues = Enum.GetValues(typeof(RenderQuality));
                int counter = 0;
                foreach (var renderQualityValue in renderQualityValues)
                {
                    if (Equals(_renderQuality, renderQualityValue))
                    {
                        break;
                    }
                    counter++;
                }
                _default.RenderQualityIndex = counter;
                NotifyPropertyChanged(nameof(PlotRenderQuality));
            }
        }

        /// <inheritdoc cref="Settings.Default.Experimental"/>
        public bool UseExperimental
        {
            get => _default.Experimental;
            set
            {
                if (_default.Experimental == value)
                {
                    return;
                }
                _default.Experimental = value;
                NotifyPropertyChanged(nameof(UseExperimental));
            }
        }

        private SciChartPrefRegistry()
        {
            Array renderQualityValues = Enum.GetValues(typeof(RenderQuality));
            int savedIndex = _default.RenderQualityIndex;
            if (savedIndex >= 0 && savedIndex < renderQualityValues.Length)
            {
                _renderQuality = (RenderQuality)renderQualityValues.GetValue(savedIndex);
            }
        }

        /// <summary> Saves this instance.</summary>
        internal void Save()
        {
            // Setters only change the in-memory settings; nothing is persisted until Save is
            // called.
            _default.Save();
        }

        /// <summary> Resets this instance.</summary>
        internal void Reset()
        {
            _default.Reset();
        }
    }
}
