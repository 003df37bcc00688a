/*
 * Label whose text is fixed at construction, optionally with a point position, storing that
 * position on the base class.
 */
using Geospatial.Vectors;

namespace Geospatial.Rendering.Systems;

public class LabelDefinition : LabelDefinitionBase
{
    public override string Text { get; }

    public LabelDefinition()
    {
    }

    public LabelDefinition(string text)
    {
        Text = text;
    }

    public LabelDefinition(string text, Point location)
    {
        Text = text;
        this.PointLocation = location;
    }
}
