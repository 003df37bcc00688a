/*
 * Describes a disposable text shape bound to a label definition and a data transform.
 */
using System;
using Geospatial.Rasters.Convolution;
using Geospatial.Rendering.Systems;

namespace Geospatial.Systems.Shapes
{
    public interface IText : IShape, IDisposable
    {
        ILabelDefinition? Label { get; set; }

        Matrix3x3D DataTransform { get; set; }

        void DisposeInternalResources() { }
    }
}
