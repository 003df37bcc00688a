/*
 * Groups multi-part polyline features with a table. AsExplodedPolylineCollection flattens the
 * parts of every feature into one PolylineCollection; missing features become empty
 * PolylineCollections.
 */
using Geospatial.Vectors;
using Utility.Memory;

namespace Geospatial.Features
{
    public class MultiPartPolylineFeatureCollection : FeatureCollection<PolylineCollection>
    {
        private IPolylineCollection? _plWrapper = null;
        public MultiPartPolylineCollection Features { get; init; }
        public MultiPartPolylineFeatureCollection(MultiPartPolylineCollection mpc,Table table) : base(mpc,table)
        {
            Features = mpc;
        }
        protected override PolylineCollection NullFeature() => new PolylineCollection();
        public IPolylineCollection AsExplodedPolylineCollection()
        {
            // The flat collection is built on the first call and the same instance is returned
            // afterwards.
            _plWrapper ??= new PolylineCollection(Features.SelectMany((f) => (f)));
            return _plWrapper;
        }
    }
}
