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

        /// <summary>
        /// Supplies the placeholder multipoint that the base collection uses for a feature with no
        /// geometry.
        /// </summary>
        protected override PointCollection NullFeature() {
            return PointCollection.NullPointCollection();
        }
    }
}
