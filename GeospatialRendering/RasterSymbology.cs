/*
 * Holds the display settings for a raster layer: surface fill, hillshade, contours, smoothing
 * radius, interpolation mode and resample ratio. Each property setter stores a new value and
 * raises PropertyChanged under its own name, but only when the value actually changes, so bound
 * views refresh. AsResampleArgs packages the interpolation mode and ratio into a resample request.
 * Clone builds a copy with cloned hillshade and contour settings.
 */
using Geospatial.Rasters;
using System;
using System.ComponentModel;
using System.Runtime.CompilerServices;

namespace Geospatial.Rendering
{
    public class RasterSymbology : INotifyPropertyChanged
    {
        #region Notifications
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            // With no subscribers the event is null and nothing is raised.
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        /// <summary>
        /// Because of the Conditional attribute, calls to this method are removed from builds where
        /// DEBUG is not defined.
        /// </summary>
        [System.Diagnostics.Conditional("DEBUG")]
        [System.Diagnostics.DebuggerStepThrough]
        public void VerifyPropertyName(string propertyName)
        {
            // Verify that the property name matches a real, public, instance property on this object.
            if (TypeDescriptor.GetProperties(this)[propertyName] == null)
                throw new Exception("Invalid property name: " + propertyName);
        }
        #endregion

        #region Default symbology

        public const float DefaultSmoothingRadius = 15;
        public const Rasters.InterpolationMode DefaultInterpolationMode = Rasters.InterpolationMode.Linear;
        public const float DefaultRenderRatio = 1f;

        private HillshadeProperties _hillshadeProps = new HillshadeProperties();
        private ContourProperties _contourProps = new ContourProperties();

        private float _smoothingRadius = DefaultSmoothingRadius;
        private float _resampleCellSizeRatio = DefaultRenderRatio;
        private Rasters.InterpolationMode _interpMode = DefaultInterpolationMode;
        private InterpolatedSurfaceFill _sfill;

        public static RasterSymbology DefaultRasterSymbology()
        {
            return new RasterSymbology();
        }

        #endregion

        /// <summary>
        /// The parameterless constructor starts from the default surface fill; every other setting
        /// comes from the field initialisers above.
        /// </summary>
        public RasterSymbology() : this (InterpolatedSurfaceFill.DefaultSurfaceFill())
        {
        }

        public RasterSymbology(InterpolatedSurfaceFill surfaceFill) 
        {
            SurfaceFill = surfaceFill;
        }

        public InterpolatedSurfaceFill SurfaceFill
        {
            get { return _sfill; }
            set
            {
                // Equal values return early, so assigning the current fill again raises no
                // notification.
                if (_sfill == value) return;

                _sfill = value;

                NotifyPropertyChanged();
            }
        }

        public Rasters.InterpolationMode InterpolationMode
        {
            get { return _interpMode; }
            set
            {
                if (_interpMode == value) return;

                _interpMode = value;

                NotifyPropertyChanged();
            }
        }

        public float ResampleCellSizeRatio
        {
            get { return _resampleCellSizeRatio; }
            set
            {
                if (_resampleCellSizeRatio == value) return;
                // A negative ratio is ignored without error and the previous value stays; zero is
                // accepted.
                if (value < 0) return;
                _resampleCellSizeRatio = value;

                NotifyPropertyChanged();
            }
        }

        public Rasters.ResampleArgs AsResampleArgs(RasterDefinition query, bool initializeBufferToNoData = true)
        {
            // InitializeBufferToNoData is true unless the caller passes false.
            return new Rasters.ResampleArgs(query, InterpolationMode)
            {
                ResampleCellSizeRatio = ResampleCellSizeRatio,
                InitializeBufferToNoData = initializeBufferToNoData
            };
        }

        /// <summary>
        /// The surface fill is painted unless the hillshade is on and set to replace it.
        /// </summary>
        public bool IsSurfaceFillEnabled => !HillshadeProperties.IsEnabled || !HillshadeProperties.OverrideSurfaceFillPaint;

        public HillshadeProperties HillshadeProperties
        {
            get { return _hillshadeProps; }
            set
            {
                if (_hillshadeProps == value) return;

                _hillshadeProps = value;

                NotifyPropertyChanged();
            }
        }

        public ContourProperties ContourProperties
        {
            get { return _contourProps; }
            set
            {
                if (_contourProps == value) return;

                _contourProps = value;

                NotifyPropertyChanged();
            }
        }



        public float SmoothingRadius
        {
            get { return _smoothingRadius; }
            set
            {
                if (_smoothingRadius == value) return;
                // As with the resample ratio, a negative radius is dropped silently.
                if (value < 0) return;
                _smoothingRadius = value;

                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// The initialiser goes through the setters, which raise PropertyChanged on the new object
        /// before anyone can subscribe. The hillshade and contour settings are cloned rather than
        /// shared, and each `as` cast gives null if Clone returns another type.
        /// </summary>
        public RasterSymbology Clone() => new RasterSymbology(_sfill.Clone())
        {
            HillshadeProperties = this.HillshadeProperties.Clone() as HillshadeProperties,
            ContourProperties = this.ContourProperties.Clone() as ContourProperties,
            SmoothingRadius = this.SmoothingRadius,
            InterpolationMode = this.InterpolationMode,
            ResampleCellSizeRatio = this.ResampleCellSizeRatio,
        };
    }
}
