/*
 * Defines the feature hierarchy for spatial shapes, where each feature reports its extent and can
 * be cloned. The base Clone calls the protected CloneGeneric, and each derived class overrides
 * CloneGeneric to call its own Clone, which hides the base one with new and returns the derived
 * type. As a result, callers holding a Feature reference and callers holding the concrete type
 * reach the same body. The point-based features get their extent by delegating to the point or
 * point collection they wrap.
 */
using Geospatial.Vectors;
using System;

namespace Geospatial.Features
{
    /// <summary>
    /// Derived types implement CloneGeneric rather than overriding Clone, which leaves them free to
    /// declare a Clone with a narrower return type.
    /// </summary>
    public abstract class Feature
    {
        public abstract Extent ComputeExtent();

        protected abstract Feature CloneGeneric();
        /// <summary>
        /// Derived classes hide Clone instead of overriding it, so a call through a Feature
        /// reference runs this body and reaches the derived Clone by dispatching through
        /// CloneGeneric.
        /// </summary>
        public virtual Feature Clone() => CloneGeneric();
    }

    public class MultiPointFeature : Feature
    {
        private PointCollection _pts;
        public MultiPointFeature(PointCollection pts) {
            _pts = pts;
        }

        public PointCollection Points => _pts;

        public override Extent ComputeExtent() {
            // The extent is computed from the collection on each call rather than stored in the
            // feature.
            return _pts.ComputeExtent();
        }

        protected override Feature CloneGeneric() => Clone();
        public new PointFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class MultiPoint3DFeature : Feature
    {
        private Point3D _pt;
        public Point3D Point => _pt;

        public override Extent ComputeExtent() {
            // The extent comes directly from the single wrapped point.
            return _pt.Extent;
        }

        protected override Feature CloneGeneric() => Clone();
        public new Point3DFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class MultiPoint4DFeature : Feature
    {
        private Point4D _pt;
        public Point4D Point => _pt;

        public override Extent ComputeExtent() {
            return _pt.Extent;
        }

        protected override Feature CloneGeneric() => Clone();
        public new Point4DFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class PointFeature : Feature
    {
        private Point _pt;
        public Point Point => _pt;

        public override Extent ComputeExtent() {
            // Same delegation as the other point features: the feature's extent is that of its one
            // point.
            return _pt.Extent;
        }

        protected override Feature CloneGeneric() => Clone();
        public new PointFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class Point3DFeature : Feature
    {
        private Point3D _pt;
        public Point3D Point => _pt;

        public override Extent ComputeExtent() {
            return _pt.Extent;
        }

        protected override Feature CloneGeneric() => Clone();
        public new Point3DFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class Point4DFeature : Feature
    {
        private Point4D _pt;
        public Point4D Point => _pt;

        public override Extent ComputeExtent() {
            return _pt.Extent;
        }

        protected override Feature CloneGeneric() => Clone();
        public new Point4DFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class PolygonFeature : Feature
    {

        public override Extent ComputeExtent() {
            throw new NotImplementedException();
        }

        protected override Feature CloneGeneric() => Clone();
        public new PolygonFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class Polygon3DFeature : Feature
    {

        public override Extent ComputeExtent() {
            throw new NotImplementedException();
        }

        protected override Feature CloneGeneric() => Clone();
        public new Polygon3DFeature Clone() {
            throw new NotImplementedException();
        }
    }

    public class Polygon4DFeature : Feature
    {

        public override Extent ComputeExtent() {
            throw new NotImplementedException();
        }

        protected override Feature CloneGeneric() => Clone();
        public new Polygon4DFeature Clone() {
            throw new NotImplementedException();
        }
    }
}
