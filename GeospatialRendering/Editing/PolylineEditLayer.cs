/*
 * Specialises the generic line edit layer for polylines, wrapping each vector as an
 * EditablePolyline that shares the layer's vector manager, edit stack and point-selection cache.
 */
using Geospatial.Rendering.Layers;
using Geospatial.Vectors;
using Geospatial.Rendering.Systems;
using Geospatial.Helpers;
using System.Runtime.CompilerServices;

namespace Geospatial.Rendering.Editing
{
    public class PolylineEditLayer : GenericLineEditLayer<Polyline, IPolylineCollection>
    {

        public PolylineEditLayer(IPolylineCollection lyr, SelectedSet selected) : base(lyr, selected, false)
        {
        }
        public PolylineEditLayer(IPolylineCollection lyr) : base(lyr)
        {
        }

        public override GenericEditableLine<Polyline> InitializeEditableVector(Polyline vector)
        {
            return new EditablePolyline(vector, _vectorManager, _editStack, _pointSelectionCache);
        }
    }
}
