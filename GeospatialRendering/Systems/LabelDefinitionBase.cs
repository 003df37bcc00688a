/*
 * Shared label state: subclasses supply the text, and callers set the polyline position, the point
 * position and the rotation.
 */
using System.Numerics;
using Geospatial.Vectors;

namespace Geospatial.Rendering.Systems;

public abstract class LabelDefinitionBase : ILabelDefinition
{
    public abstract string Text { get; }
    public Memory<Point> PolylineLocation { get; set; }
    public Vectors.Point PointLocation { get; set; }
    public float PointLocationRotation { get; set; }
}
