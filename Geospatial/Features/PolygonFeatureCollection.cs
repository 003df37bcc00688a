/*
 * Narrows the feature collection to polygons, handing every constructor straight to the base
 * class, and makes SetSize pad with Polygon.NullPolygon placeholders, each with its own attribute
 * row.
 */
using System.Collections.Generic;

using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Features
{
    public class PolygonFeatureCollection : FeatureCollection<Polygon>
    {
        #region Constructors

        public PolygonFeatureCollection() : base() { }
        
        public PolygonFeatureCollection(IList<Polygon> polys) : base(polys) { }
    
        public PolygonFeatureCollection(IList<Polygon> polys, Table attrTable) : base(polys, attrTable) { }
        
        #endregion

        #region Functions

        protected override Polygon NullFeature()
        {
            return Polygon.NullPolygon();
        }

        #endregion
    }
}
