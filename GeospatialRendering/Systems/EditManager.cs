/*
 * Exposes one settable EditLayer property and has no behavior of its own.
 */
using Geospatial.GeometryFramework;
using Geospatial.GeometryFramework.MutableGeometry;
using Geospatial.Rendering.Editing;

namespace Geospatial.Rendering.Systems;
public class EditManager
{
    public EditLayer _layer { get; set; }
}
