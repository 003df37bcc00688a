/*
 * Exposes the chart export settings held by a SaveChartModel as bindable properties, parsing width
 * and height from text and ignoring anything outside 1 to 4096. When the aspect ratio is locked,
 * changing one dimension rescales the other using the ratio of the current width and height, read
 * before the new value is stored, and raises a change notification for the other dimension. Save
 * and CancelSave pass straight through to the model.
 */
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Saving
{
    internal class SaveChartViewModel : INotifyPropertyChanged
    {
        private const Int32 _minValue = 0;
        private const Int32 _maxValue = 4097;

        #region Properties

        public string XValue
        {
            get => Model.Width.ToString();

            set
            {
                // Both bounds are exclusive, so accepted sizes run from 1 to 4096; text that fails
                // to parse or falls outside is dropped without any notification.
                if (int.TryParse(value, out int newValue) && Validate(newValue))
                {
                    // The other dimension must be rescaled before Width is overwritten, because
                    // UpdatingWidth computes the ratio from the old width and height.
                    UpdatingWidth(newValue);
                    Model.Width = newValue;
                }
            }
        }

        public string YValue
        {
            get => Model.Height.ToString();

            set
            {
                if (int.TryParse(value, out int newValue) && Validate(newValue))
                {
                    UpdatingHeight(newValue);
                    Model.Height = newValue;
                }
            }
        }

        public SaveMethod SelectedMethod
        {
            get => Model.Method;
            set => Model.Method = value;
        }

        public string FileLocation
        {
            get => Model.FileLocation;
            set
            {
                Model.FileLocation = value;
                NotifyPropertyChanged(nameof(FileLocation));
            }
        }

        /// <summary>
        /// Only true enables ratio-preserving resizing; false and null both leave the other
        /// dimension untouched.
        /// </summary>
        public bool? IsAspectRatioLocked { get; set; }

        private SaveChartModel Model { get; set; }

        #endregion

        #region Constructor

        public SaveChartViewModel(SaveChartModel model)
        {
            Model = model;
            IsAspectRatioLocked = true;
        }

        #endregion

        #region Events and Methods

        public event PropertyChangedEventHandler? PropertyChanged;

        internal void Save()
        {
            Model.Save();
        }

        internal void CancelSave()
        {
            Model.CancelSave();
        }

        private void UpdatingHeight(int newValue)
        {
            if (IsAspectRatioLocked != true)
                return;

            float ratio = (float)Model.Width / Model.Height;
            Model.Width = Clamp((int)(newValue * ratio), 1, 4096);
            NotifyPropertyChanged(nameof(XValue));
        }

        private void UpdatingWidth(int newValue)
        {
            if (IsAspectRatioLocked != true)
                return;

            // With width 1000 and height 500 the ratio is 2, so a new width of 300 gives height
            // 150; the result is truncated to an integer and clamped to 1..4096.
            float ratio = (float)Model.Width / Model.Height;
            Model.Height = Clamp((int)(newValue / ratio), 1, 4096);
            NotifyPropertyChanged(nameof(YValue));
        }

        private int Clamp(int value, int min, int max)
        {
            return Math.Min(Math.Max(min, value), max);
        }

        protected void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        private bool Validate(int result)
        {
            return result > _minValue && result < _maxValue;
        }

        #endregion
    }
}
