/*
 * Edits the 2D plot preferences. The view model copies the theme, render quality and experimental
 * flag from the shared preference registry when it is created. Edits change only its own fields
 * until Save writes all three back and persists the registry. Resetting swaps in a new view model,
 * which drops any unsaved edits.
 */
using System;
using System.Windows;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.SciChart2D.Themes;
using SciChart.Charting;
using System.Collections.Generic;
using System.Windows.Controls;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Options
{
    /// <summary>
    /// Interaction logic for Plot2DOptionsUI.xaml
    /// </summary>
    public partial class Plot2DOptionsUI
    {
        public Plot2DOptionsUI()
        {
            InitializeComponent();

            // The new view model reads its starting values from the registry at this point.
            DataContext = new Plot2DOptionsUIViewModel();
        }

        internal void ResetValues()
        {
            // The new view model reads the registry again, so any unsaved edits are dropped.
            DataContext = new Plot2DOptionsUIViewModel();
        }

        public void Save()
        {
            ((Plot2DOptionsUIViewModel)DataContext).Save();
        }
        
    }

    class Plot2DOptionsUIViewModel : BaseViewModel
    {
        
        private SciChartPrefRegistry _registry = SciChartPrefRegistry.Singleton;

        public List<string> Themes => new List<string>(ThemeManager.AllThemes);

        /// <summary>
        /// These fields hold a copy of the registry values taken when the view model is created;
        /// the setters change only these copies.
        /// </summary>
        private bool _useExperimental = SciChartPrefRegistry.Singleton.UseExperimental;
        private string _selectedTheme = SciChartPrefRegistry.Singleton.SelectedTheme;
        private RenderQuality _quality = SciChartPrefRegistry.Singleton.PlotRenderQuality;

        public string SelectedTheme
        {
            get { return _selectedTheme; }
            set
            {
                // An equal value returns here, so no change notification is raised.
                if (Equals(SelectedTheme, value))
                {
                    return;
                }
                _selectedTheme = value;
                NotifyPropertyChanged(nameof(SelectedTheme));
            }
        }

        public Visibility DebugVisibility => Visibility.Collapsed;

        public bool? UseExperimental
        {
            get => _useExperimental;
            set
            {
                // A null, such as a three-state check box can send, is stored as false.
                _useExperimental = value == true;
                NotifyPropertyChanged(nameof(UseExperimental));
            }
        }

        public RenderQuality Quality
        {
            get { return _quality; }
            set
            {
                _quality = value;
                NotifyPropertyChanged(nameof(Quality));
            }
        }

        /// <summary>
        /// Enum.GetValues lists every RenderQuality member, in order of value.
        /// </summary>
        public RenderQuality[] QualityList => (RenderQuality[])Enum.GetValues(typeof(RenderQuality));

        internal void Save()
        {
            _registry.PlotRenderQuality = _quality;
            _registry.SelectedTheme = _selectedTheme;
            _registry.UseExperimental = _useExperimental;
            // Persists the registry after all three values have been assigned.
            _registry.Save();
        }



    }
}
