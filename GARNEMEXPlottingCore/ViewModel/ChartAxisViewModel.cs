/*
 * Holds the axis display options shared by chart axis view models: tick and grid line visibility
 * and the label and title font sizes. Each setter ignores a value equal to the stored one.
 * Otherwise it stores the value, calls the matching abstract hook so the derived class can apply
 * the change to its axis, and then raises a property change notification. CopyViewModelSettings
 * moves all six options from another axis view model through these same setters.
 */
using GARNEMEX.CS.Collections;
using GARNEMEX.CS.ViewModels;
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.Core.ViewModel;
using System.Windows;
using System.Windows.Threading;

namespace GARNEMEX.Plotting.Core.ViewModel
{
    /// <summary>
    /// A view model for chart axis objects
    /// </summary>
    public abstract class ChartAxisViewModel : BaseViewModel
    {
        /// <summary>
        /// All four visibility flags start true, and the font sizes start at 10 for labels and 30
        /// for the title. Font sizes get no range check, so zero or negative sizes are stored as
        /// given.
        /// </summary>
        private bool _showMajorTicks = true;
        private bool _showMinorTicks = true;
        private bool _showMajorGridLines = true;
        private bool _showMinorGridLines = true;
        private int _axisLabelFontSize = 10;
        private int _axisTitleFontSize = 30;

        protected ChartAxisViewModel()
        {
        }

       #region Abstract Methods

        /// <summary>
        /// Each hook runs after its backing field holds the new value and before listeners are
        /// notified, so an override can read the property and listeners see the axis already
        /// updated.
        /// </summary>
        protected abstract void ShowMajorTicksChanged();
        protected abstract void ShowMinorTicksChanged();
        protected abstract void ShowMajorGridLinesChanged();
        protected abstract void ShowMinorGridLinesChanged();
        protected abstract void AxisLabelFontSizeChanged();
        protected abstract void AxisTitleFontSizeChanged();

        #endregion

        #region Properties
        public bool ShowMajorTicks
        {
            get => _showMajorTicks;
            set
            {
                // An equal value returns early, so setting an option to its current value runs
                // neither the hook nor the notification.
                if (_showMajorTicks == value)
                {
                    return;
                }

                _showMajorTicks = value;
                ShowMajorTicksChanged();
                NotifyPropertyChanged();
            }
        }


        public bool ShowMinorTicks
        {
            get => _showMinorTicks;
            set
            {
                if (_showMinorTicks == value)
                {
                    return;
                }

                _showMinorTicks = value;
                ShowMinorTicksChanged();
                NotifyPropertyChanged();
            }
        }


        public bool ShowMajorGridLines
        {
            get => _showMajorGridLines;
            set
            {
                if (_showMajorGridLines == value)
                {
                    return;
                }

                _showMajorGridLines = value;
                ShowMajorGridLinesChanged();

                NotifyPropertyChanged();
            }
        }


        public bool ShowMinorGridLines
        {
            get => _showMinorGridLines;
            set
            {
                if (_showMinorGridLines == value)
                {
                    return;
                }

                _showMinorGridLines = value;
                ShowMinorGridLinesChanged();

                NotifyPropertyChanged();
            }
        }


        public int AxisLabelFontSize
        {
            get => _axisLabelFontSize;
            set
            {
                if (_axisLabelFontSize == value)
                {
                    return;
                }

                _axisLabelFontSize = value;
                AxisLabelFontSizeChanged();
                NotifyPropertyChanged();
            }
        }


        public int AxisTitleFontSize
        {
            get => _axisTitleFontSize;
            set
            {
                if (_axisTitleFontSize == value)
                {
                    return;
                }

                _axisTitleFontSize = value;
                AxisTitleFontSizeChanged();
                NotifyPropertyChanged();
            }
        }

        #endregion

        /// <summary>
        /// Copies through the public setters, so only options that differ from this instance
        /// trigger their hooks and notifications. A null argument throws on the first read, before
        /// anything is changed.
        /// </summary>
        public virtual void CopyViewModelSettings(ChartAxisViewModel vm)
        {
            ShowMajorGridLines = vm.ShowMajorGridLines;
            ShowMajorTicks = vm.ShowMajorTicks;
            ShowMinorGridLines = vm.ShowMinorGridLines;
            ShowMinorTicks = vm.ShowMinorTicks;
            AxisLabelFontSize = vm.AxisLabelFontSize;
            AxisTitleFontSize = vm.AxisTitleFontSize;
        }
    }
}
