/*
 * Groups multi-part polygon features with a table. AsExplodedPolygonCollection flattens the parts
 * of every feature into one PolygonCollection; missing features become empty PolygonCollections.
 */
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Features
{
    public class MultiPartPolygonFeatureCollection:FeatureCollection<PolygonCollection>
    {
        private IPolygonCollection? _plWrapper = null;
        public MultiPartPolygonCollection Features { get; init; }
        public MultiPartPolygonFeatureCollection(MultiPartPolygonCollection mpc,Table table) : base(mpc,table)
        {
            Features = mpc;
        }
        protected override PolygonCollection NullFeature() => new PolygonCollection();
        public IPolygonCollection AsExplodedPolygonCollection()
        {
            // The flat collection is built on the first call and the same instance is returned
            // afterwards.
            _plWrapper ??= new PolygonCollection(Features.SelectMany((f) => (f)));
            return _plWrapper;
        }
    }
}
