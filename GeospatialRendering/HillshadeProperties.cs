using System;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using System.ComponentModel;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Represents all of the relevant data for rendering a hillshade on the map
    /// </summary>
    public class HillshadeProperties : INotifyPropertyChanged
    {
        #region Fields
        /// <summary>
        /// Default Azimuth
        /// </summary>
        public const float AzimuthDefault = 315f;

        /// <summary>
        /// Default Zenith
        /// </summary>
        public const float ZenithDefault = 45f;

        /// <summary>
        /// Default ZFactor
        /// </summary>
        public const float ZFactorDefault = 3f;

        private bool _isEnabled;
        private bool _overrideSurfaceFillPaint;
        /// <summary>
        /// Fields start at the public defaults, so the parameterless constructor yields z-factor 3,
        /// azimuth 315 and zenith 45.
        /// </summary>
        private float _zFactor = ZFactorDefault;
        private float _azimuth = AzimuthDefault;
        private float _zenith = ZenithDefault;

        #endregion

        #region Properties

        /// <summary>
        /// Gets or sets a value indicating whether renders should be using hillshading.
        /// </summary>
        public bool IsEnabled
        {
            get { return _isEnabled; }
            set
            {
                // Setting an equal value raises no PropertyChanged, so bound views refresh only on
                // real changes. The same holds for every setter here.
                if (_isEnabled == value)
                {
                    return;
                }

                _isEnabled = value;
                // The names are string literals, so renaming a property means updating its
                // literal, or listeners that key on the name will miss the change.
                NotifyPropertyChanged("IsEnabled");
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether rendered hillshades ignore color maps.
        /// </summary>
        public bool OverrideSurfaceFillPaint
        {
            get { return _overrideSurfaceFillPaint; }
            set
            {
                if (_overrideSurfaceFillPaint == value)
                {
                    return;
                }

                _overrideSurfaceFillPaint = value;
                NotifyPropertyChanged("OverrideSurfaceFillPaint");
            }
        }

        /// <summary>
        /// Values to be used with Z factor
        /// </summary>
        public float ZFactor
        {
            get { return _zFactor; }
            set
            {
                // Exact float comparison, so any difference, however small, raises the event.
                if (_zFactor == value)
                {
                    return;
                }

                _zFactor = value;
                NotifyPropertyChanged("ZFactor");
            }
        }

        /// <summary>
        /// Azimuth value in degrees.
        /// </summary>
        public float Azimuth
        {
            get { return _azimuth; }
            set
            {
                if (_azimuth == value)
                {
                    return;
                }

                _azimuth = value;
                NotifyPropertyChanged("Azimuth");
            }
        }

        /// <summary>
        /// Zenith value in degrees.
        /// </summary>
        public float Zenith
        {
            get { return _zenith; }
            set
            {
                if (_zenith == value)
                {
                    return;
                }

                _zenith = value;
                NotifyPropertyChanged("Zenith");
            }
        }

        #endregion

        #region Event Listeners

        /// <summary>
        /// Standard NotifyPropertyChanged pattern method for firing property changed events
        /// satisfying the recommendations outlined in
        /// http://msdn.microsoft.com/en-us/library/ms743695.aspx
        /// </summary>
        /// <param name="propertyName">The name of the property that should be included in the event</param>
        protected virtual void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Conditional("DEBUG") removes calls to this from builds without DEBUG defined. In DEBUG
        /// builds it throws for a name that is not a property of this instance.
        /// </summary>
        [Conditional("DEBUG")]
        [DebuggerStepThrough]
        public void VerifyPropertyName(string propertyName)
        {
            if (TypeDescriptor.GetProperties(this)[propertyName] == null)
            {
                throw new Exception("Invalid property name: " + propertyName);
            }
        }

        /// <summary>
        /// Event that fires when a property on this object changes. For firing this event correctly
        /// see the links on the NotifyPropertyChanged method.
        /// </summary>
        public event PropertyChangedEventHandler PropertyChanged;

        #endregion
        #region Constructors

        /// <summary>
        /// Create an instance of the hillshade from defaults.
        /// </summary>
        public HillshadeProperties()
        {
        }

        /// <summary>
        /// Create an instance of the class with specific settings other than default.
        /// </summary>
        /// <param name="enabled">Indicates whether rendering is enabled.</param>
        /// <param name="zFactor">Vertical exaggeration of hillshade</param>
        /// <param name="azimuth">Rotation angle in degrees</param>
        /// <param name="zenith">Angle between looking straight down, and the horizon. (to enhance realism)</param>
        public HillshadeProperties(bool enabled, float zFactor, float azimuth, float zenith)
        {
            // These go through the setters, but no handler can be attached during construction, so
            // no event reaches a listener.
            IsEnabled = enabled;
            ZFactor = zFactor;
            Azimuth = azimuth;
            Zenith = zenith;
        }

        #endregion

        /// <summary>
        /// Create a copy of these relevant values, but not the bitmap.
        /// </summary>
        /// <returns></returns>
        public HillshadeProperties Clone()
        {
            // The copy starts with no PropertyChanged subscribers. Handlers on this instance are
            // not carried over.
            return new HillshadeProperties(IsEnabled, ZFactor, Azimuth, Zenith)
            {
                OverrideSurfaceFillPaint = OverrideSurfaceFillPaint
            };
        }
    }
}
