/*
 * Binds a complex-polygon collection and its attribute table into one typed feature collection.
 */
using Geospatial.Vectors;
using Geospatial.Vectors.Clipper.Internals;
using Utility.Memory;

namespace Geospatial.Features {
    public class ComplexPolygonFeatureCollection : FeatureCollection<ComplexPolygon> {
        public ComplexPolygonFeatureCollection(ComplexPolygonCollection pc, Table table) : base(pc, table) { }
        /// <summary>
        /// Builds a new default ComplexPolygon on each call, so no instance is shared.
        /// </summary>
        protected override ComplexPolygon NullFeature() => new ComplexPolygon();
    }
}
