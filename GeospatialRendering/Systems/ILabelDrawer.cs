/*
 * Describes a drawer that renders label definitions and markers onto an optional canvas through a
 * transform.
 */
using Geospatial.Rasters.Convolution;
using Geospatial.Rendering.Labels;
using Geospatial.Rendering.Labels.TextHandlers;
using Geospatial.Systems.Shapes;

namespace Geospatial.Rendering.Systems
{
    public interface ILabelDrawer
    {
        ILabelMarker CreateMarker(string text);

        ICanvas? Canvas { get; }

        ITextFormatter? TextFormatter { get; set; }

        Matrix3x3D Transformation { get; set; }

        /// <summary>
        /// Draw and DrawMarker report the same four outputs, a screen reference point and a world
        /// layout size, so callers can treat labels and markers alike.
        /// </summary>
        void Draw(ILabelDefinition tLabel,
                  bool applyTransformToPosition,
                  out float outerRefScreenX,
                  out float outerRefScreenY,
                  out float worldLayoutWidth,
                  out float worldLayoutHeight);

        void DrawMarker(ILabelMarker marker,
                        bool applyTransformToPosition,
                        out float outerRefScreenX,
                        out float outerRefScreenY,
                        out float worldLayoutWidth,
                        out float worldLayoutHeight);

        Matrix3x3D MarkerTransform { get; set; }

        void ResetMarkerTransform();
    }
}
