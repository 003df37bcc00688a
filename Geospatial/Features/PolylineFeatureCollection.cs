/*
 * A feature collection of polylines that forwards its item list and optional attribute table to
 * the base, and supplies Polyline's null polyline as its null item.
 */
using System.Collections.Generic;
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Features
{
    public class PolylineFeatureCollection : FeatureCollection<Polyline>
    {
        public PolylineFeatureCollection()
            : base() { }
        public PolylineFeatureCollection(IList<Polyline> polys)
            : base(polys) { }
        public PolylineFeatureCollection(IList<Polyline> polys, Table attrTable)
            : base(polys, attrTable) { }

        protected override Polyline NullFeature() {
            return Polyline.NullPolyline();
        }
    }
}
