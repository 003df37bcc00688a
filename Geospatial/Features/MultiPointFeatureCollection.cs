/*
 * A feature collection whose items are point collections; its constructors pass the items and an
 * optional attribute table straight to the base, and its null item is the point collection's null
 * value.
 */
using System.Collections.Generic;
using Geospatial.Vectors;

namespace Geospatial.Features
{
    public class MultiPointFeatureCollection : FeatureCollection<PointCollection>
    {
        public MultiPointFeatureCollection()
            : base() { }
        public MultiPointFeatureCollection(IList<PointCollection> points)
            : base(points) { }
        public MultiPointFeatureCollection(IList<PointCollection> points, Table attrTable)
            : base(points, attrTable) { }

        protected override PointCollection NullFeature() {
            return PointCollection.NullPointCollection();
        }
    }
}
