/*
 * Stores a list of 2D points with optional Z and M lists that run in parallel with it, index for
 * index, and must stay the same length as the points. Initialize builds the read views Points, Z
 * and M over whichever lists are present. An untracked Z or M reads as its fill value at every
 * index, so callers can always index Z and M. Most mutating methods update all tracked lists
 * together and finish with PointDataModified, which bumps UpdateVersion and raises DataModified.
 * Eventless helpers such as AddInternal let batch operations raise the event once at the end.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using Geospatial.Transformers;
using Utility;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Hashing;
using Utility.Systems;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Provides a way to specify 2D point lists 
    /// </summary>
    [System.Diagnostics.DebuggerDisplay("{Count} Points")]
    public partial class PointCollection : IList<Point>, IReadOnlyList<Point>, IExtent, IMutableSpatialVersion, IPointCollection, ISpatiallyIndexedPointCollection
    {
        #region Construction

        public const int DefaultStartingCapacity = 4;
        public const double DefaultFillValue = double.NaN;

        /// <summary>
        /// Not read or written by any member shown here; freezing goes through FreezeOne and
        /// ThawOne instead.
        /// </summary>
        public bool IsFrozen;

        /// <summary>
        /// Reads the point list directly; Count gives the same number through the Points wrapper.
        /// </summary>
        public int PointCount => _points.Count;

        public static PointCollection NullPointCollection()
        {
            // An empty collection with neither Z nor M and the default capacity of 4.
            return new PointCollection(false, false);
        }

        /// <summary>
        /// Construct a point collection with the default starting capacity of 4.
        /// </summary>
        public PointCollection(bool hasZ = false, bool hasM = false) :
            this(DefaultStartingCapacity, hasZ, hasM)
        {
        }

        /// <summary>
        /// The default fill value for Z and M.  This value gets used when/if the point collection later (on demand) 
        /// gets a Z or M array for the first time.  For example, in the array wraper internal to PointCollection.
        /// </summary>
        public double ZFillValue { get; private set; } = double.NaN;
        /// <summary>
        /// These fill values seed new Z and M entries: for every existing point when TrackZ or
        /// TrackM starts tracking, and for each appended point that brings no Z or M of its own.
        /// They are NaN unless changed, and only this class can change them.
        /// </summary>
        public double MFillValue { get; private set; } = double.NaN;

        /// <summary>
        /// Construct a point collection with a specified initial capacity. Use has Z/M to set a capacity 
        /// for Z and M values.
        /// </summary>
        public PointCollection(int capacity, bool hasZ = false, bool hasM = false)
        {
            // A zero or negative capacity falls back to 4 instead of making List throw on a
            // negative value.
            if (capacity <= 0)
                capacity = DefaultStartingCapacity;

            _points = new List<Point>(capacity);
            // A Z or M list exists only when asked for; Initialize then sets HasZ and HasM from
            // whether the list is null.
            if (hasZ) _z = new List<double>(capacity);
            if (hasM) _m = new List<double>(capacity);

            Initialize();
        }

        /// <summary>
        /// Construct a collection by copying an enumerable list of points
        /// </summary>
        public PointCollection(IEnumerable<Point> points)
        {
            // The points are copied, so later changes to the source do not reach this collection;
            // no Z or M is tracked.
            this._points = points.ToList();
            Initialize();
        }

        /// <summary>
        /// Construct a collection from paired coordinate lists: point i is (xs[i], ys[i]).
        /// </summary>
        public PointCollection(IReadOnlyList<double> xs, IReadOnlyList<double> ys)
        {
            // Unequal lengths are rejected up front, so the loop below cannot read past either
            // list.
            if (xs.Count != ys.Count)
                throw new ArgumentException("The x and y lists differ in length.");
            _points = new List<Point>(xs.Count);
            for (int i = 0; i < xs.Count; i++)
                _points.Add(new Point(xs[i], ys[i]));
            Initialize();
        }

        /// <summary>
        /// Construct a collection by copying an enumerable list of points
        /// </summary>
        public PointCollection(IList<Point> points, IList<double> z)
        {
            _points = points.ToList();
            // Both inputs are copied; Initialize throws if z has a different count from points.
            _z = z.ToList();
            Initialize();
        }

        /// <summary>
        /// Construct a collection by copying an enumerable list of points
        /// </summary>
        public PointCollection(IList<Point> points, IList<double> z, IList<double> m)
        {
            _points = points.ToList();
            _z = z.ToList();
            // Initialize checks Z first, then M, against the point count and throws on the first
            // mismatch.
            _m = m.ToList();
            Initialize();
        }

        /// <summary>
        /// Construct a collection by copying an enumerable list of 3D points
        /// </summary>
        public PointCollection(IList<Point3D> points)
        {
            this._points = new List<Point>(points.Count);
            this._z = new List<double>(points.Count);
            for (int i = 0; i < points.Count; i++)
            {
                // Each 3D point is split: X and Y go to the point list and Z goes to the parallel
                // Z list at the same index, so Z is always tracked.
                this._points.Add(points[i].AsPoint2D());
                this._z.Add(points[i].Z);
            }

            Initialize();
        }
        /// <summary>
        /// Construct a collection by copying an enumerable list of 3D points
        /// </summary>
        public PointCollection(IEnumerable<Point3D> points)
        {
            // The count is not known ahead for a general enumerable, so the lists grow as the
            // points are read.
            this._points = new List<Point>();
            this._z = new List<double>();
            foreach (var pt in points)
            {
                this._points.Add(pt.AsPoint2D());
                this._z.Add(pt.Z);
            }

            Initialize();
        }

        /// <summary>
        /// Construct a collection by copying an enumerable list of points
        /// </summary>
        public PointCollection(PointCollection pointCollection)
        {
            this._points = pointCollection._points.ToList();
            // The null-conditional copy keeps an untracked Z or M untracked in the clone rather
            // than creating an empty list.
            this._z = pointCollection._z?.ToList();
            this._m = pointCollection._m?.ToList();

            Initialize();
        }

        #endregion

        #region 3d/4d data management

        #region z & m support

        /// <summary>
        /// Must run after any of _points, _z or _m is replaced, because the wrappers hold the lists
        /// themselves. An untracked Z or M gets a FuncArrayWrapper that returns the current fill
        /// value and takes its length from the live point count, so it follows adds and removes
        /// without being rebuilt.
        /// </summary>
        private void Initialize()
        {
            _pWrap = new ArrayWrapper<Point>(_points);
            if (_z != null)
            {
                // This length check is the only place the equal-length rule is enforced for
                // supplied Z lists, so it guards constructors, AssignBuffers and Transform alike.
                if (_z.Count != _points.Count)
                    throw new ArgumentException("Points/Z input buffers cannot be different lengths.");

                _zWrap = new ArrayWrapper<double>(_z);
                HasZ = true;
            }
            else
            {
                _zWrap = new FuncArrayWrapper<double>(() => ZFillValue, () => _points.Count);
                HasZ = false;
            }

            if (_m != null)
            {
                if (_m.Count != _points.Count)
                    throw new ArgumentException("Points/M input buffers cannot be different lengths.");

                _mWrap = new ArrayWrapper<double>(_m);
                HasM = true;
            }
            else
            {
                _mWrap = new FuncArrayWrapper<double>(() => MFillValue, () => _points.Count);
                HasM = false;
            }
        }

        /// <summary>
        /// The wrapper over _points; it is rebuilt by Initialize whenever _points is replaced, for
        /// example by Transform.
        /// </summary>
        public IArray<Point> Points => _pWrap;

        public Point First() => this[0];
        /// <summary>
        /// Throws on an empty collection, as First does, since the index is out of range.
        /// </summary>
        public Point Last() => this[PointCount - 1];

        protected List<Point> _points;
        private IArray<Point> _pWrap;

        /// <summary>
        /// Setting the capacity resizes the point list and any tracked Z and M lists together. As
        /// with List, a value below Count throws.
        /// </summary>
        public int Capacity
        {
            get => _points.Capacity;
            set
            {
                _points.Capacity = value;
                if (HasZ) _z.Capacity = value;
                if (HasM) _m.Capacity = value;
            }
        }

        public IArray<double> Z => _zWrap;
        public bool HasZ { get; private set; }
        protected List<double> _z;
        private IArray<double> _zWrap;

        /// <summary>
        /// Turn on point tracking. Normally, point collections do not allocate space for point tracking
        /// until TrackZ is called. This function turns on the tracking
        /// </summary>
        public void TrackZ()
        {
            // Calling this again is a no-op, so existing Z values are never overwritten.
            if (HasZ) return;
            _z = new List<double>();
            // Each existing point gets one ZFillValue entry so the lengths match before Initialize
            // swaps in a real wrapper. For example, 3 points give 3 NaN entries by default.
            _z.AddRange(Enumerable.Repeat(ZFillValue, _points.Count));
            Initialize();
        }

        /// <summary>
        /// Supply a Z value array. Must be same size as point array.
        /// </summary>
        public void TrackZ(IList<double> zValues)
        {
            // The buffer must hold exactly Count values. It is copied, so the caller's list stays
            // separate from this collection.
            if (zValues == null || zValues.Count != Count)
                throw new Exception("Incorrect z values buffer.");

            _z = zValues.ToList();
            // Only the Z wrapper is rebuilt here; _points and the other wrappers are unchanged, so
            // a full Initialize is not needed.
            _zWrap = new ArrayWrapper<double>(_z);
            HasZ = true;
        }
        /// <summary>
        /// Reads count values starting at offset start, that is zValues[start] through
        /// zValues[start + count - 1]; count must equal the point count.
        /// </summary>
        public unsafe void TrackZ(double* zValues, int start, int count)
        {
            if (zValues == null || count != Count)
                throw new Exception("Incorrect z values buffer.");

            _z = new List<double>();
            for (int i = start; i < start + count; i++)
                _z.Add(zValues[i]);
            _zWrap = new ArrayWrapper<double>(_z);
            HasZ = true;
        }

        public IArray<double> M => _mWrap;
        public bool HasM { get; private set; }
        protected List<double> _m;
        private IArray<double> _mWrap;

        /// <summary>
        /// Turn on point tracking. Normally, point collections do not allocate space for point tracking
        /// until TrackM is called. This function turns on the tracking
        /// </summary>
        public void TrackM()
        {
            // Mirrors TrackZ for M: it does nothing if M is already tracked, and otherwise fills
            // one MFillValue per existing point.
            if (HasM) return;
            _m = new List<double>();
            _m.AddRange(Enumerable.Repeat(MFillValue, _points.Count));
            Initialize();
        }
        /// <summary>
        /// Supply a M value array. Must be same size as point array.
        /// </summary>
        public void TrackM(IList<double> mValues)
        {
            if (mValues == null || mValues.Count != Count)
                throw new Exception("Incorrect m values buffer.");

            _m = mValues.ToList();
            _mWrap = new ArrayWrapper<double>(_m);
            HasM = true;
        }
        /// <summary>
        /// Supply M values from an array of the point count (e.g. Z).
        /// </summary>
        public void TrackM(IArray<double> mValues)
        {
            // Copies the wrapper's values into an array so that the IList overload can check the
            // count and take its own copy.
            var m = new double[mValues.Count];
            for (int i = 0; i < m.Length; i++) m[i] = mValues[i];
            TrackM(m);
        }

        /// <summary>
        /// Appends the points, with their Z and M where this collection tracks them; an empty
        /// collection first takes on the tracking of the other.
        /// </summary>
        public void AddRange(PointCollection points)
        {
            // An empty collection first adopts the other's tracking, so appending into a fresh
            // collection keeps Z and M. Once points exist, this collection's own tracking decides
            // what is kept.
            if (Count == 0)
            {
                if (points.HasZ) TrackZ();
                if (points.HasM) TrackM();
            }
            for (int i = 0; i < points.Count; i++)
            {
                // The view chosen follows this collection's tracking. For example, if this tracks
                // Z but not M and the source tracks both, Point3D is used and the source's M
                // values are dropped.
                if (HasZ && HasM) Add(points.Point4D[i]);
                else if (HasZ) Add(points.Point3D[i]);
                else Add(points[i]);
            }
        }

        /// <summary>
        /// Same contract as the pointer overload of TrackZ: values are read from mValues[start]
        /// onward, and count must equal the point count.
        /// </summary>
        public unsafe void TrackM(double* mValues, int start, int count)
        {
            if (mValues == null || count != Count)
                throw new Exception("Incorrect m values buffer.");

            _m = new List<double>();
            for (int i = start; i < start + count; i++)
                _m.Add(mValues[i]);
            _mWrap = new ArrayWrapper<double>(_m);
            HasM = true;
        }
        #endregion

        #region Events

        public event EventHandler<EventArgs> DataModified;

        /// <summary>
        /// A version number incremented whenever the data changes
        /// </summary>
        public long UpdateVersion => _version;
        /// <summary>
        /// Changed only through Interlocked, so a 64-bit version can be updated and read atomically
        /// from several threads.
        /// </summary>
        private long _version;
        private int _dataModifiedSuspended;

        private Freezer _freezer;

        /// <summary>
        /// The spatial version: UpdateVersion, or the version at the first freeze while frozen.
        /// </summary>
        public long VersionXY => _freezer.IsFrozen ? _freezer.FrozenVersionXY : Interlocked.Read(ref _version);

        public void FreezeOne() => _freezer.FreezeOne(this);

        public void ThawOne() => _freezer.ThawOne();

        /// <summary>
        /// Sets the version outright (a version tracker giving a swapped-in collection a number
        /// above the one it replaces); later edits count up from it.
        /// </summary>
        public void ForceSetVersion(long value) => Interlocked.Exchange(ref _version, value);

        /// <summary>
        /// The version is bumped on every call, even while the event is suspended, so readers of
        /// UpdateVersion still see the change. The event itself is raised only when the suspend
        /// counter is zero or below.
        /// </summary>
        protected virtual void PointDataModified()
        {
            Interlocked.Increment(ref _version);
            if (_dataModifiedSuspended <= 0)
                DataModified?.Invoke(this, null);
        }

        public class SuspendDataChanged : IDisposable
        {
            public void Dispose()
            {
            }
        }

        #endregion Events

        /// <summary>
        /// The given lists become the storage itself, not copies, so the caller and this collection
        /// share them. Initialize then rebuilds the wrappers and checks that Z and M have the point
        /// count.
        /// </summary>
        protected void AssignBuffers(List<Point> pts, List<double> z, List<double> m)
        {
            _points = pts;
            _z = z;
            _m = m;
            Initialize();
        }

        protected void AssignBuffers(PointCollection pc)
        {
            // Shares the other collection's lists: point edits through either collection show in
            // both, while each keeps its own wrappers and HasZ and HasM flags.
            AssignBuffers(pc._points, pc._z, pc._m);
        }

        /// <summary>The given list becomes the point storage, with no Z or M.</summary>
        protected void AssignBuffers(List<Point> pts)
        {
            AssignBuffers(pts, null, null);
        }

        /// <summary>Arrays read from a file: they are taken into lists once; z and m may be null.</summary>
        protected void AssignBuffers(Point[] pts, double[] z, double[] m)
        {
            // Null z or m stays null, so the matching dimension becomes untracked instead of an
            // empty list whose length would fail the check.
            AssignBuffers(new List<Point>(pts), z == null ? null : new List<double>(z), m == null ? null : new List<double>(m));
        }

        /// <summary>
        /// The point storage itself, not a copy. It is valid only until the collection next grows
        /// or shrinks, and it cannot be pinned.
        /// </summary>
        public Memory<Point> GetPointBufferUnsafe()
        {
            // CollectionsMarshal.AsSpan exposes the list's backing array. The Memory length is
            // fixed when it is created, and each Span read asks the manager for a fresh span.
            return new ListMemory<Point>(_points).Memory;
        }

        private sealed class ListMemory<T> : System.Buffers.MemoryManager<T>
        {
            private readonly List<T> _list;
            public ListMemory(List<T> list) { _list = list; }
            public override Span<T> GetSpan() => System.Runtime.InteropServices.CollectionsMarshal.AsSpan(_list);
            /// <summary>
            /// Pinning is refused because the backing array belongs to the List and can be replaced
            /// when it grows.
            /// </summary>
            public override System.Buffers.MemoryHandle Pin(int elementIndex = 0) => throw new NotSupportedException();
            public override void Unpin() { }
            protected override void Dispose(bool disposing) { }
        }

        public static PointCollection CreateWithBuffer(List<Point> points)
        {
            // Starts as a default collection and then swaps its buffers, so the list passed in
            // becomes the storage without being copied.
            PointCollection pc = new PointCollection(false, false);
            pc.AssignBuffers(points, null, null);
            return pc;
        }

        public static PointCollection CreateWithBuffer(PointCollection points)
        {
            PointCollection pc = new PointCollection(false, false);
            pc.AssignBuffers(points);
            return pc;
        }

        public static PointCollection CreateWithBuffer(Point[] points, double[] z, double[] m)
        {
            PointCollection pc = new PointCollection(false, false);
            pc.AssignBuffers(points, z, m);
            return pc;
        }

        #endregion

        #region Extent & Centroid support

        /// <summary>
        /// Recomputed on every access by scanning all points; nothing is stored.
        /// </summary>
        public Extent CachedExtent => ComputeExtent();

        public virtual Extent ComputeExtent()
        {
            // Starting values are inverted, so the first point sets all four bounds. With no
            // points the extent is returned as min MaxValue and max MinValue. NaN coordinates fail
            // every comparison and are skipped.
            double minX = double.MaxValue, maxX = double.MinValue, minY = double.MaxValue, maxY = double.MinValue;
            for (int i = 0; i < Count; i++)
            {
                var ptm = this[i];
                if (ptm.X < minX) minX = ptm.X;
                if (ptm.X > maxX) maxX = ptm.X;
                if (ptm.Y < minY) minY = ptm.Y;
                if (ptm.Y > maxY) maxY = ptm.Y;
            }
            return new Extent(minX, maxX, minY, maxY);
        }

        public Point ComputeCentroid()
        {
            // The result is the plain mean of the vertices. For example, (0,0), (2,0) and (4,6)
            // give (2,2). With no points it is 0/0, which gives NaN.
            double cx = 0, cy = 0;
            for (int i = 0; i < Count; i++)
            {
                Point pt = Points[i];
                cx += pt.X;
                cy += pt.Y;
            }

            return new Point(cx / Count, cy / Count);
        }

        /// <summary>Multiplies every X by factor, in place; Y, Z and M are kept.</summary>
        public void RatioX(double factor)
        {
            // Writes _points directly, so Z and M are untouched and only one event is raised. For
            // example, factor 2 turns (3,5) into (6,5).
            for (int i = 0; i < _points.Count; i++)
                _points[i] = new Point(_points[i].X * factor, _points[i].Y);
            PointDataModified();
        }

        /// <summary>
        /// Same scan as the instance method, for any list of points; an empty list gives the same
        /// inverted extent.
        /// </summary>
        public static Extent ComputeExtent(IList<Point> points)
        {
            double minX = double.MaxValue, maxX = double.MinValue, minY = double.MaxValue, maxY = double.MinValue;
            for (int i = 0; i < points.Count; i++)
            {
                var ptm = points[i];
                if (ptm.X < minX) minX = ptm.X;
                if (ptm.X > maxX) maxX = ptm.X;
                if (ptm.Y < minY) minY = ptm.Y;
                if (ptm.Y > maxY) maxY = ptm.Y;
            }

            return new Extent(minX, maxX, minY, maxY);
        }

        #endregion

        #region Union/ Resemblance support
        public void MD5HashAppend(Hash hash)
        {
            // X and Y are interleaved into one buffer, so point i sits at indexes 2i and 2i+1. For
            // example, (1,2),(3,4) becomes 1,2,3,4.
            double[] buffer = new double[_points.Count * 2];
            for (int i = 0; i < _points.Count; i++)
            {
                buffer[i * 2] = _points[i].X;
                buffer[i * 2 + 1] = _points[i].Y;
            }

            hash.Add(buffer);

            // Z and then M are appended only when tracked, so a collection with Z feeds different
            // input to the hash than the same XY without Z.
            if (HasZ)
            {
                hash.Add(_z.ToArray());
            }
            if (HasM)
            {
                hash.Add(_m.ToArray());
            }
        }
        #endregion

        #region Adding points

        /// <summary>
        /// Keeps Z and M in step with fill values but does not raise the event or bump the version;
        /// callers must call PointDataModified themselves.
        /// </summary>
        private void AddInternal(Point item)
        {
            _points.Add(item);

            if (HasZ) _z.Add(ZFillValue);
            if (HasM) _m.Add(MFillValue);
        }

        private void AddInternal(double x, double y)
        {
            _points.Add(new Point(x, y));

            if (HasZ) _z.Add(ZFillValue);
            if (HasM) _m.Add(MFillValue);
        }

        /// <summary>
        /// start is a point index, not a value index: point i is read from arr[2i] and arr[2i+1].
        /// For example, start 2 with pointCount 3 reads arr[4] through arr[9].
        /// </summary>
        public unsafe void AddRangeXY(double* arr, int start, int pointCount, bool raiseEvent)
        {
            for (int i = start; i < start + pointCount; i++)
                _points.Add(new Point(arr[i * 2], arr[i * 2 + 1]));


            // Tracked Z and M lists receive one fill value per added point so their lengths keep
            // matching the point list.
            if (HasZ && HasM)
            {
                for (int i = 0; i < pointCount; i++)
                {
                    _z.Add(ZFillValue);
                    _m.Add(MFillValue);
                }
            }
            else if (HasZ)
            {
                for (int i = 0; i < pointCount; i++)
                    _z.Add(ZFillValue);
            }
            else if (HasM)
            {
                for (int i = 0; i < pointCount; i++)
                    _m.Add(MFillValue);
            }

            // A false raiseEvent also skips the version bump, so a caller batching several calls
            // must raise PointDataModified afterwards.
            if (raiseEvent) PointDataModified();
        }

        public void Add(double x, double y)
        {
            Add(new Point(x, y));
        }
        public void Add(Point item)
        {
            _points.Add(item);
            if (HasZ) _z.Add(ZFillValue);
            if (HasM) _m.Add(MFillValue);
            PointDataModified();
        }

        /// <summary>
        /// Appends without bumping the version or raising DataModified.
        /// </summary>
        public void AddEventless(Point item)
        {
            AddInternal(item);
        }

        public void Add(double x, double y, double z)
        {
            _points.Add(new Point(x, y));
            // The z argument is stored only if Z is tracked and is otherwise discarded. An
            // untracked M gets its fill value either way.
            if (HasZ) _z.Add(z);
            if (HasM) _m.Add(MFillValue);
            PointDataModified();
        }
        public void Add(Point3D item)
        {
            // The point's X and Y go to the point list, and its Z is kept only when this
            // collection tracks Z.
            _points.Add(item.AsPoint2D());

            if (HasZ) _z.Add(item.Z);
            if (HasM) _m.Add(MFillValue);
            PointDataModified();
        }

        public void Add(Point pt, double z)
        {
            _points.Add(pt);
            if (HasZ) _z.Add(z);
            if (HasM) _m.Add(MFillValue);
            PointDataModified();
        }

        public void Add(double x, double y, double z, double m)
        {
            _points.Add(new Point(x, y));
            if (HasZ) _z.Add(z);
            if (HasM) _m.Add(m);
            PointDataModified();
        }

        /// <summary>
        /// Each of Z and M from the 4D point is kept only if that dimension is tracked here.
        /// </summary>
        public void Add(Point4D item)
        {
            _points.Add(item.AsPoint2D());
            if (HasZ) _z.Add(item.Z);
            if (HasM) _m.Add(item.M);
            PointDataModified();
        }

        public void Add(Point pt, double z, double m)
        {
            _points.Add(pt);
            if (HasZ) _z.Add(z);
            if (HasM) _m.Add(m);
            PointDataModified();
        }

        /// <summary>
        /// Keeps polylines free of near-duplicate and nearly straight-line vertices. If the new
        /// point is within tolerance of the last point, it replaces that point. Otherwise, if the
        /// last point lies within tolerance of the segment from the second-to-last point to the new
        /// one, the last point is replaced. Replacing through the indexer keeps the old Z and M.
        /// </summary>
        public void AddWithinTolerance(Point point, double colinearTolerance)
        {
            if (Count <= 1)
                AddInternal(point);
            else if (this[Count - 1].CloseToXY(point, colinearTolerance))
                this[Count - 1] = point;
            else
            {
                // For example, with points (0,0),(5,0.01) and new point (10,0) at tolerance 0.1,
                // (5,0.01) is 0.01 from the segment, so it is replaced by (10,0).
                Segment s = new Segment(this[Count - 2], point);
                if (s.DistanceToPoint(this.Last()) < colinearTolerance)
                    this[Count - 1] = point;
                else
                    AddInternal(point);
            }

            // Raised even when a point was only replaced, since the point data still changed.
            PointDataModified();
        }

        public void AddNew(Point Point)
        {
            if (Count == 0)
            {
                Add(Point);
                return;
            }

            // A point equal in X and Y to the last point is skipped silently, with no event; Z and
            // M play no part in the comparison.
            if (!Last().EqualXY(Point))
                Add(Point);
        }

        public void AddRange(List<Point> points)
        {
            AddRange((IList<Point>) points);
        }

        public void AddRange(IList<Point> points)
        {
            // Tracked Z and M get one fill value per appended point, not values from the source.
            _points.AddRange(points);
            if (HasZ)
            {
                double zFV = this.ZFillValue;
                for (int i = 0; i < points.Count; i++) _z.Add(zFV);
            }
            if (HasM)
            {
                double mFV = this.MFillValue;
                for (int i = 0; i < points.Count; i++) _m.Add(mFV);
            }

            PointDataModified();
        }
        public void AddRange(IList<Point> points, double[] z)
        {
            _points.AddRange(points);
            if (HasZ)
            {
                // z is appended as it is and must hold one value per point, or Z falls out of step
                // with the points; z is ignored when Z is untracked.
                _z.AddRange(z);
            }
            if (HasM)
            {
                double mFV = this.MFillValue;
                for (int i = 0; i < points.Count; i++) _m.Add(mFV);
            }

            PointDataModified();
        }
        public void AddRange(IList<Point> points, double[] z, double[] m)
        {
            _points.AddRange(points);
            // Each array is used only if its dimension is tracked here, and must then match points
            // in length.
            if (HasZ) _z.AddRange(z);
            if (HasM) _m.AddRange(m);

            PointDataModified();
        }
        public void AddRange(IArray<Point> points)
        {
            _points.AddRange(points);
            if (HasZ)
            {
                double zFV = this.ZFillValue;
                for (int i = 0; i < points.Count; i++) _z.Add(zFV);
            }
            if (HasM)
            {
                double mFV = this.MFillValue;
                for (int i = 0; i < points.Count; i++) _m.Add(mFV);
            }

            PointDataModified();
        }

        public void AddRange(IList<Point> points, double nearTolerance)
        {
            // Capacity is raised once for the worst case to avoid repeated growth. Points that end
            // up skipped leave that space unused.
            if (Capacity < Count + points.Count)
                Capacity = Count + points.Count;

            bool changed = false;
            for (int i = 0; i < points.Count; i++)
            {
                Point ptm = points[i];
                // Each candidate is compared with the current last point, which may be one added
                // earlier in this same loop. For example, at tolerance 1, (0,0),(0.5,0),(2,0)
                // keeps (0,0) and (2,0).
                if (Count == 0)
                {
                    AddInternal(ptm);
                    changed = true;
                }
                else if (!Last().CloseToXY(ptm, nearTolerance))
                {
                    AddInternal(ptm);
                    changed = true;
                }
            }

            // No event and no version bump when every point was skipped.
            if (changed) PointDataModified();
        }

        /// <summary>
        /// Copies the part of a polyline between two positions on it. For example, a start on
        /// segment 1 and an end on segment 3 add the start point, points[2], points[3] and then the
        /// end point.
        /// </summary>
        public void AddRange(IList<Point> points, PointOnPolyline startPoint, PointOnPolyline endPoint)
        {
            AddInternal(startPoint.Point);
            for (int i = startPoint.SegmentIndex + 1; i <= endPoint.SegmentIndex; i++)
                AddInternal(points[i]);
            // The end point is added only when its Fraction is above zero.
            if(endPoint.Fraction > 0) AddInternal(endPoint.Point);
            PointDataModified();
        }

        public void AddRange(double[] x, double[] y)
        {
            // The x array sets the count; y must be at least as long.
            for (int i = 0; i < x.Length; i++)
                AddInternal(x[i], y[i]);

            PointDataModified();
        }

        public void AddRange(int startIndex, int count, double[] x, double[] y)
        {
            // Reads x and y from startIndex through startIndex + count - 1.
            for (int i = startIndex; i < startIndex + count; i++)
                AddInternal(x[i], y[i]);

            PointDataModified();
        }

        public void AddRangeReverse(IList<Point> ptMs)
        {
            if (Capacity < Count + ptMs.Count)
                Capacity = Count + ptMs.Count;

            // Appends from the last element back to the first, so the source order is reversed
            // after the existing points.
            for (int i = ptMs.Count - 1; i >= 0; i--)
                AddInternal(ptMs[i]);

            PointDataModified();
        }

        #endregion

        #region Removing points

        public bool Remove(Point item)
        {
            // Equality searches are not supported: Remove, IndexOf and Contains all throw.
            throw new NotSupportedException();
        }

        public void RemoveAt(int index)
        {
            RemoveAtInternal(index);

            PointDataModified();
        }

        /// <summary>
        /// Removes the same index from every tracked list so the parallel lists stay aligned; it
        /// raises no event.
        /// </summary>
        private void RemoveAtInternal(int index)
        {
            _points.RemoveAt(index);
            if (HasZ) _z.RemoveAt(index);
            if (HasM) _m.RemoveAt(index);
        }

        /// <summary>
        /// Compacts in one pass: kept points slide down by the number removed so far, and the
        /// leftover tail is then trimmed. For example, with flags F,T,F,T,F, point 2 moves to 1,
        /// point 4 moves to 2, and two tail entries go, leaving 3 points.
        /// </summary>
        public void RemovePoints(bool[] remove)
        {
            if (remove.IsNullOrEmpty() || remove.Length != Count) throw new ArgumentException("Incorrectly allocated 'remove' byte array");

            int shift = 0;
            for (int i = 0; i < Count; i++)
            {
                if (remove[i])
                    shift++;
                else if (i != shift) 
                {
                    _points[i - shift] = _points[i];
                    if (HasZ) _z[i - shift] = _z[i];
                    if (HasM) _m[i - shift] = _m[i];
                }
            }

            // Nothing removed means nothing moved, so no event or version bump.
            if (shift == 0)
                return;

            // Trimming from the end each time keeps each RemoveAt cheap, since no elements have to
            // shift.
            while (shift-- != 0)
                RemoveAtInternal(Count - 1);

            PointDataModified();
        }

        public void RemoveRange(int startIndex)
        {
            // Removes everything from startIndex to the end.
            RemoveRange(startIndex, Count - startIndex);
        }

        public void RemoveRange(int startIndex, int count)
        {
            _points.RemoveRange(startIndex, count);
            if (HasZ) _z.RemoveRange(startIndex, count);
            if (HasM) _m.RemoveRange(startIndex, count);

            PointDataModified();
        }

        /// <summary>
        /// Keeps only the listed indexes, in ascending order. Once sorted, with no duplicates,
        /// keepIndex[i] is at least i, so each source is read before anything overwrites it. For
        /// example, keeping 1 and 3 of 5 points moves 1 to 0 and 3 to 1, then removes from index 2
        /// on. Each MovePoint raises its own event.
        /// </summary>
        public void CompressList(List<int> keepIndex, bool keepListIsSorted = false)
        {
            if (!keepListIsSorted)
                keepIndex.Sort();
            for (int i = 0; i < keepIndex.Count; i++)
                if (i != keepIndex[i])
                    MovePoint(keepIndex[i], i);
            RemoveRange(keepIndex.Count);
        }

        public void MovePoint(int fromIndex, int toIndex)
        {
            // Copies the point and its tracked Z and M together; the source slot is left as it is.
            _points[toIndex] = _points[fromIndex];
            if (HasZ) _z[toIndex] = _z[fromIndex];
            if (HasM) _m[toIndex] = _m[fromIndex];

            PointDataModified();
        }

        #endregion

        #region Transform

        public void Translate(Vector vec)
        {
            Translate(vec.DeltaX, vec.DeltaY);
        }

        public void Translate(double x, double y)
        {
            // Goes through the indexer, which changes X and Y only, so Z and M stay as they were;
            // one event is raised after the whole loop.
            for (int i = 0; i < this.Count; i++)
            {
                Point p = this[i];
                p.X += x;
                p.Y += y;
                this[i] = p;
            }

            PointDataModified();
        }

        public void Transform(ISpatialTransformer transformer)
        {
            // The transformer returns the new point list. Initialize then rebuilds the wrappers
            // and throws if the point count no longer matches a tracked Z or M list.
            _points = transformer.Transform(_points);
            Initialize();
            PointDataModified();
        }

        #endregion

        #region Accessors

        public void CopyTo(PointCollection target)
        {
            // The view is chosen by this collection's tracking. The target's Add overloads then
            // keep Z and M only where the target tracks them.
            if (HasZ && HasM)
                for (int i = 0; i < Count; i++)
                    target.Add(Point4D[i]);
            else if (HasZ)
                for (int i = 0; i < Count; i++)
                    target.Add(Point3D[i]);
            else
                for (int i = 0; i < Count; i++)
                    target.Add(this[i]);
        }

        public void CopyTo(IList<Point> target)
        {
            for (int i = 0; i < Count; i++)
                target.Add(this[i]);
        }

        public void CopyTo(ref double[] x, ref double[] y)
        {
            // An empty collection yields null arrays rather than empty ones.
            if (Count > 0)
            {
                x = new double[Count];
                y = new double[Count];
                for (int i = 0; i < Count; i++)
                {
                    Point pt = this[i];
                    x[i] = pt.X;
                    y[i] = pt.Y;
                }
            }
            else
            {
                x = null;
                y = null;
            }
        }

        public void CopyTo(Point[] array, int arrayIndex)
        {
            // Copies X and Y only; Z and M are not included.
            _points.CopyTo(array, arrayIndex);
        }

        public void CopyTo(Point3D[] array, int arrayIndex)
        {
            if (HasZ)
                for (int i = 0; i < Count; i++)
                    array[arrayIndex + i] = new Point3D(_points[i], _z[i]);
            else
            {
                // With Z untracked, each 3D point gets ZFillValue as its Z.
                var zfv = this.ZFillValue;
                for(int i = 0; i < Count; i++)
                    array[arrayIndex + i] = new Point3D(_points[i], zfv);
            }
        }

        public void CopyTo(Point4D[] array, int arrayIndex)
        {
            // Each untracked dimension is filled with its fill value, so every case produces
            // complete 4D points.
            if (HasZ && HasM)
                for (int i = 0; i < Count; i++)
                    array[arrayIndex + i] = new Point4D(_points[i], _z[i], _m[i]);
            else if (HasZ)
            {
                var mfv = this.MFillValue;
                for (int i = 0; i < Count; i++)
                    array[arrayIndex + i] = new Point4D(_points[i], _z[i], mfv);
            }
            else if (HasM)
            {
                var zfv = this.ZFillValue;
                for (int i = 0; i < Count; i++)
                    array[arrayIndex + i] = new Point4D(_points[i], zfv, _m[i]);
            }
            else
            {
                var zfv = this.ZFillValue;
                var mfv = this.MFillValue;

                for (int i = 0; i < Count; i++)
                    array[arrayIndex + i] = new Point4D(_points[i], zfv, mfv);
            }
        }
        #endregion

        /// <summary>
        /// Each out index is -1 when there are no points or when that axis contains a NaN.
        /// </summary>
        public void MaxMinIndexes(out int minX, out int maxX, out int minY, out int maxY)
        {
            MaxMinIndexes(this, out minX, out maxX, out minY, out maxY);
        }
        public static void MaxMinIndexes(IList<Point> vals, out int minX, out int maxX, out int minY, out int maxY)
        {
            // Indexes start at -1 as a "none yet" marker, which MaxMinValue uses to accept the
            // first value.
            maxX = -1; minX = -1; maxY = -1; minY = -1;
            double maxXv, minXv, maxYv, minYv;
            maxXv = double.MinValue; minXv = double.MaxValue; maxYv = double.MinValue; minYv = double.MaxValue;

            for (int i = 0; i < vals.Count; i++)
            {
                Point pt = vals[i];
                MaxMinValue(i, pt.X, ref maxX, ref maxXv, ref minX, ref minXv);
                MaxMinValue(i, pt.Y, ref maxY, ref maxYv, ref minY, ref minYv);
            }
        }

        private static void MaxMinValue(int i, double v, ref int maxIndex, ref double maxValue, ref int minIndex, ref double minValue)
        {
            // A NaN sets both values to NaN. The check below then fails for every later value, so
            // a NaN anywhere leaves that axis at -1.
            if (Double.IsNaN(v))
            {
                maxIndex = -1;
                minIndex = -1;
                maxValue = Double.NaN;
                minValue = Double.NaN;
                return;
            }

            // Values equal to -9999 are skipped. Ties keep the earlier index because the
            // comparisons are strict.
            if (v != -9999 && !double.IsNaN(maxValue))
            {
                if (maxIndex == -1 || v > maxValue)
                {
                    maxIndex = i;
                    maxValue = v;
                }

                if (minIndex == -1 || v < minValue)
                {
                    minIndex = i;
                    minValue = v;
                }
            }
        }

        /// <summary>
        /// Returns -1 on an empty collection; on equal distances the first point wins because the
        /// comparison is strict.
        /// </summary>
        public int NearestPoint(Point pt)
        {
            double d, minD = double.MaxValue;
            int minI = -1;
            for (int i = 0; i < Count; i++)
            {
                d = this[i].DistanceTo(pt);
                if (d < minD) { minD = d; minI = i; }
            }

            return minI;
        }

        /// <summary>
        /// Returns the indexes of points with a NaN or infinite X or Y, in ascending order; Z and M
        /// are not checked.
        /// </summary>
        public List<int> FindBadPoints()
        {
            List<int> toC = new List<int>();
            for (int i = 0; i < PointCount; i++)
            {
                var pt = Points[i];
                if (Double.IsNaN(pt.X) || Double.IsNaN(pt.Y) || Double.IsInfinity(pt.X) || Double.IsInfinity(pt.Y))
                    toC.Add(i);
            }

            return toC;
        }

        public void Stream(BinaryWriter bw)
        {
            Stream(bw, this);
        }

        /// <summary>
        /// Writes one flat array of interleaved X and Y values through Pipe; Z and M are not
        /// written.
        /// </summary>
        public static void Stream(BinaryWriter bw, IList<Point> points)
        {
            double[] buffer = new double[points.Count * 2];
            for (int i = 0; i < points.Count; i++)
            {
                buffer[i * 2] = points[i].X;
                buffer[i * 2 + 1] = points[i].Y;
            }

            Pipe.WriteArray(bw, buffer);
        }

        /// <summary>
        /// Returns null, not an empty collection, when the array is empty. The point count is half
        /// the array length, so an odd trailing value is ignored.
        /// </summary>
        public static PointCollection Stream(BinaryReader br)
        {
            double[] buffer = Pipe.ReadArray<double>(br);
            if (buffer.Count() == 0)
                return null;

            int count = buffer.Length / 2;
            PointCollection pc = new PointCollection(count);
            for (int i = 0; i < count; i++)
                pc.Add(new Point(buffer[i * 2], buffer[i * 2 + 1]));

            return pc;
        }

        public void StreamIn(BinaryReader br)
        {
            // A null from an empty stream leaves this collection untouched. The streamed points
            // have no Z or M, so tracked dimensions here get fill values.
            PointCollection streamed = Stream(br);
            if (streamed != null)
                AddRange(streamed);
        }

        /// <summary>Writes the X,Y pairs as StreamIn reads them (see Stream).</summary>
        public void StreamOut(BinaryWriter bw)
        {
            Stream(bw);
        }

        /// <summary>A hash of the X,Y values in order.</summary>
        public int GetDataHash()
        {
            // Seeded with the count and then folded over X and Y in order, so order matters.
            // HashCode.Combine is seeded per process, so the value cannot be stored and compared
            // across runs.
            int code = Count;
            for (int i = 0; i < Count; i++)
                code = HashCode.Combine(code, this[i].X, this[i].Y);
            return code;
        }

        /// <summary>
        /// Appends to any list of points using the same layout as Stream, and adds nothing when the
        /// array is empty.
        /// </summary>
        public static void StreamIn(BinaryReader br, IList<Point> points)
        {
            double[] buffer = Pipe.ReadArray<double>(br);
            if (buffer.Count() == 0)
                return;

            int count = buffer.Length / 2;
            for (int i = 0; i < count; i++)
                points.Add(new Point(buffer[i * 2], buffer[i * 2 + 1]));
        }

        #region List Access

        public int IndexOf(Point item)
        {
            throw new NotSupportedException();
        }

        public void Insert(int index, Point item)
        {
            // The inserted point gets fill values in tracked Z and M at the same index, keeping
            // the lists aligned.
            _points.Insert(index, item);
            if (HasZ) _z.Insert(index, ZFillValue);
            if (HasM) _m.Insert(index, MFillValue);
            PointDataModified();
        }

        /// <summary>
        /// Inserts count points of points, from start, at index; tracked Z and M get NaN there.
        /// </summary>
        public void InsertRange(int index, IList<Point> points, int start, int count)
        {
            // Takes points[start] through points[start + count - 1]. Tracked Z and M receive NaN
            // here rather than their fill values.
            _points.InsertRange(index, Enumerable.Range(start, count).Select(i => points[i]));
            if (HasZ) _z.InsertRange(index, Enumerable.Repeat(double.NaN, count));
            if (HasM) _m.InsertRange(index, Enumerable.Repeat(double.NaN, count));
            PointDataModified();
        }

        public List<Point> GetRange(int index, int count)
        {
            // A new list of the points in that range; Z and M are not included.
            return _points.GetRange(index, count);
        }

        public void Clear()
        {
            _points.Clear();
            if (HasZ) _z.Clear();
            if (HasM) _m.Clear();
            PointDataModified();
        }

        public virtual void Reverse()
        {
            // Z and M are reversed along with the points, so each stays with its point.
            _points.Reverse();
            if (HasZ) _z.Reverse();
            if (HasM) _m.Reverse();
            PointDataModified();
        }

        #endregion list access

        #region IList<Point> Members

        public bool Contains(Point item)
        {
            throw new NotSupportedException();
        }

        public IEnumerator<Point> GetEnumerator()
        {
            // Enumerates the point list directly; changing the collection during enumeration makes
            // the List enumerator throw.
            return _points.GetEnumerator();
        }

        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
        {
            return _points.GetEnumerator();
        }

        public PointCollection Clone()
        {
            // Copies the point, Z and M lists through the copy constructor, so the clone shares no
            // storage with this collection.
            return new PointCollection(this);
        }

        public int Count => Points.Count;

        /// <summary>True when both hold the same number of points, equal in X and Y in order.</summary>
        public bool EqualsXY(PointCollection other)
        {
            // Compares X and Y only; Z and M values do not affect the result.
            if (other == null || other.Count != Count) return false;
            for (int i = 0; i < Count; i++)
                if (!this[i].EqualXY(other[i])) return false;
            return true;
        }

        /// <summary>
        /// Delegates to the point wrapper.
        /// </summary>
        public bool IsReadOnly => ((IList<Point>)Points).IsReadOnly;

        public Point this[int index]
        {
            get { return _points[index]; }
            // Writes X and Y only: Z and M at that index are kept, and no event is raised and no
            // version bumped.
            set { _points[index] = value; }
        }

        private IReadOnlyList<Point3D> _p3d;
        /// <summary>
        /// A view over this collection that pairs each point with its Z, created once by
        /// AllocateOnce and held in _p3d.
        /// </summary>
        public IReadOnlyList<Point3D> Point3D => LazyThreadsafe<IReadOnlyList<Point3D>>.AllocateOnce(ref _p3d, this, () => new VirtualPoint3DCollection(this));

        private IReadOnlyList<Point4D> _p4d;
        public IReadOnlyList<Point4D> Point4D => LazyThreadsafe<IReadOnlyList<Point4D>>.AllocateOnce(ref _p4d, this, () => new VirtualPoint4DCollection(this));

        /// <summary>
        /// Recomputed from all points on every access, like CachedExtent.
        /// </summary>
        public virtual Extent Extent => this.ComputeExtent();

        /// <summary>
        /// The point indices binned by location, built from the points as they are now.
        /// </summary>
        public Geospatial.DataStructures.SpatialIndex<int> PointSpatialIndex
        {
            get
            {
                // The index is built fresh on every get, costing a full pass over the points each
                // time.
                Extent ext = Extent;
                // With no points, or an extent reported as null, the default index is returned
                // instead of binning anything.
                if (Count == 0 || ext.IsNull())
                    return Geospatial.DataStructures.SpatialIndex<int>.DefaultSpatialIndex();
                var index = new Geospatial.DataStructures.SpatialIndex<int>(ext, Count);
                for (int i = 0; i < Count; i++)
                    index.Add(this[i], i);
                return index;
            }
        }

        #endregion IList<Point> Members
    }
}
