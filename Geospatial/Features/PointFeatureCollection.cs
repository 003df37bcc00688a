/*
 * Stores point features as four-dimensional points with attributes, widening two-dimensional
 * points on Add by filling missing Z and M from configurable fill values.
 */
using System.Collections.Generic;
using System.Linq;
using Utility.Memory;
using Geospatial.Vectors;

namespace Geospatial.Features
{
    public class PointFeatureCollection : FeatureCollection<Point4D>
    {
        /// <summary>
        /// NaN by default, so with unchanged fill values Add(pt) stores (pt, NaN, NaN) and Add(pt,
        /// 5) stores (pt, 5, NaN).
        /// </summary>
        public double ZFillValue { get; set; } = double.NaN;  
        public double MFillValue { get; set; } = double.NaN;  

        public PointFeatureCollection()
            : base() { }
        public PointFeatureCollection(IList<Point4D> points)
            : base(points) { }
        public PointFeatureCollection(IList<Point4D> points, Table attrTable)
            : base(points, attrTable) { }
        /// <summary>
        /// The point collection is converted into an array of its four-dimensional points before it
        /// reaches the base.
        /// </summary>
        public PointFeatureCollection(PointCollection points, Table attrTable)
            : base(points.Point4D.ToArray(), attrTable) { }

        protected override Point4D NullFeature() {
            return Point4D.NullPoint;
        }

        public void Add(Point pt) {
            base.Add(new Point4D(pt, ZFillValue, MFillValue));
        }
        public void Add(Point pt, double z) {
            base.Add(new Point4D(pt, z, MFillValue));
        }
        public void Add(Point pt, double z, double m) {
            base.Add(new Point4D(pt, z, m));
        }
    }
}
