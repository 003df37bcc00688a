using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

using Utility.Extensions;

using Geospatial.DataStructures;
using Geospatial.Rasters;

using Utility;

namespace Geospatial.Vectors
{
  /// <summary>
  /// The debugger display calls ComputeLength rather than Length, so inspecting an instance never
  /// fills the memoized length.
  /// </summary>
  [DebuggerDisplay("{PointCount} points, Length={ComputeLength()}")]
  public class Polyline : PointCollection, IReadOnlyList<Segment>
  {
    // Memoize the polyline's length.

    private readonly object _propertyLock = new object();
    /// <summary>
    /// NaN means "not computed yet". Any change to the points resets it to NaN through
    /// PointDataModified.
    /// </summary>
    private double _len = double.NaN;

    public static bool IsValidPolyline (Polyline pl)
    {
      // A line needs at least two points to have a segment.
      return pl != null && !(pl.Points.Count < 2);
    }

    public bool IsValidPolyline ()
    {
      return IsValidPolyline (this);
    }

    public static Polyline NullPolyline ()
    {
      return new Polyline ();
    }

    public Polyline () : base (false, false) { }
    public Polyline (int capacity) : base (capacity, false, false) { }
    public Polyline (PointCollection points) : base (points) { }
    public Polyline (IList<Point> points) : base ((IEnumerable<Point>) points) { }
    public Polyline (IList<Point> points, IList<double> z) : base (points, z) { }
    public Polyline (IList<Point> points, IList<double> z, IList<double> m) : base (points, z, m) { }
    public Polyline (IEnumerable<Point> points) : base (points) { }

    /// <summary>
    /// The lines joined end to start in order; where a line starts on the previous line's last
    /// point, that point is kept once.
    /// </summary>
    public static Polyline Concatenate (IEnumerable<Polyline> lines)
    {
      var pts = new List<Point> ();
      foreach (var line in lines)
      {
        if (line == null) continue;
        for (int i = 0; i < line.Count; i++)
        {
          if (i == 0 && pts.Count > 0 && pts[pts.Count - 1].EqualXY (line[0])) continue;
          pts.Add (line[i]);
        }
      }
      return new Polyline (pts);
    }

    /// <summary>
    /// Moves the first point to newStart and the last to newEnd in place (a null point leaves
    /// that end where it is); the points between follow, each by the two end moves weighted by
    /// its share of the length along the line.
    /// </summary>
    public void Warp (Point newStart, Point newEnd)
    {
      int n = Count;
      if (n == 0) return;
      Vector dA = newStart.IsNull () ? new Vector (0, 0) : newStart - this[0];
      Vector dB = newEnd.IsNull () ? new Vector (0, 0) : newEnd - this[n - 1];
      var along = new double[n];
      for (int i = 1; i < n; i++)
        along[i] = along[i - 1] + this[i - 1].DistanceTo (this[i]);
      double total = along[n - 1];
      for (int i = 0; i < n; i++)
      {
        double t = total > 0 ? along[i] / total : (n == 1 ? 0 : (double)i / (n - 1));
        this[i] = this[i] + dA * (1 - t) + dB * t;
      }
      PointDataModified ();
    }

    public static Polyline CreateWithBuffer (PointCollection points)
    {
      var pl = new Polyline ();
      pl.AssignBuffers (points);
      return pl;
    }

    /// <summary>The lists become the polyline's storage without copying; z and m may be null.</summary>
    public static Polyline CreateWithBuffer (List<Point> points, List<double> z, List<double> m)
    {
      var pl = new Polyline ();
      pl.AssignBuffers (points, z, m);
      return pl;
    }

    public static Polyline CreateWithBuffer (List<Point> points)
    {
      var pl = new Polyline ();
      pl.AssignBuffers (points);
      return pl;
    }

    public static Polyline CreateWithBuffer (Point[] points, double[] z, double[] m)
    {
      var pl = new Polyline ();
      pl.AssignBuffers (points, z, m);
      return pl;
    }

    protected override void PointDataModified ()
    {
      base.PointDataModified ();
      // Resets the memoized length so the next read of Length recomputes it from the changed
      // points.
      _len = double.NaN;
    }

    public virtual int SegmentCount
    {
      // This is -1 for an empty polyline, so loops bounded by SegmentCount do not run.
      get { return _points.Count - 1; }
    }

    public bool Intersects (Polyline polyline)
    {
      return GetFirstIntersection (polyline).HasValue;
    }

    private IReadOnlyList<Segment> _s2d;
    private IReadOnlyList<Segment3D> _s3d;
    private IReadOnlyList<Segment4D> _s4d;

    public IReadOnlyList<Segment> Segments
    {
      get
      {
        // The segment view is created at most once per instance and then reused.
        return
          LazyThreadsafe<IReadOnlyList<Segment>>
          .AllocateOnce (ref _s2d, this, CreateSegmentCollection);
      }
    }

    public IReadOnlyList<Segment3D> Segment3D
    {
      get
      {
        return
          LazyThreadsafe<IReadOnlyList<Segment3D>>
          .AllocateOnce (ref _s3d, this, CreateSegment3DCollection);
      }
    }

    public IReadOnlyList<Segment4D> Segment4D
    {
      get
      {
        return
          LazyThreadsafe<IReadOnlyList<Segment4D>>
          .AllocateOnce (ref _s4d, this, CreateSegment4DCollection);
      }
    }

    /// <summary>
    /// Through IReadOnlyList&lt;Segment&gt;, indexing and enumeration go to Segments, while the
    /// class's own indexer returns points.
    /// </summary>
    Segment IReadOnlyList<Segment>.this [int index] { get { return Segments [index]; } }

    private IReadOnlyList<Segment> CreateSegmentCollection ()
    {
      return new VirtualSegmentCollection (this);
    }

    private IReadOnlyList<Segment3D> CreateSegment3DCollection ()
    {
      return new VirtualSegment3DCollection (this);
    }

    private IReadOnlyList<Segment4D> CreateSegment4DCollection ()
    {
      return new VirtualSegment4DCollection (this);
    }

    /// <summary>
    /// Returns the first intersection found.
    /// </summary>
    /// <param name="pline"></param>
    /// <returns></returns>
    public LineIntersection? GetFirstIntersection (Polyline pline)
    {
      // Enumeration is lazy, so this stops at the first crossing found.
      foreach (var seg in GetAllIntersections (pline))
        return seg;
      return null;
    }

    // Thread safe.
    public IEnumerable<LineIntersection> GetAllIntersections (Polyline pline)
    {
      var prevIntersection = Point.NullPoint;
      double x, y, riThis, riOther;
      for (int i = 0; i < SegmentCount; i++) {
        var segI = Segments [i];
        for (int j = 0; j < pline.SegmentCount; j++) {
          if (segI.Intersects (pline.Segments [j], out x, out y, out riThis, out riOther, 1e-6)) {
            // Only the previously yielded point is compared. This drops the duplicate produced
            // when a crossing lands on a shared vertex and is reported by both neighbouring
            // segments of this line or of pline.
            if (prevIntersection.X != x || prevIntersection.Y != y) {
              prevIntersection = new Point (x, y);
              yield return new LineIntersection (x, y, i, riThis, j, riOther);
            }
          }
        }
      }
    }

    /// <summary>
    /// O(n * log_4m).
    /// </summary>
    /// <returns>
    /// Returns a list of intersections computed while avoiding duplicate intersections generated by adjacent
    /// line segments:
    /// 
    /// ...-> [i-2] [i-1] [i] [i+1] [i+2] -> ...
    /// 
    /// Only computes the intersections of [i] to [i+2], 
    /// skips to [i+3], etc.
    /// 
    /// where [i-2], [i-1], [i+1] and [i+2] are points.
    /// </returns>
    public List<LineIntersection> GetAllSelfIntersections ()
    {
      var intersections = new List<LineIntersection> ();
      var spatialIndex = GenerateSegmentSpatialIndex ();
      var existingIndices = new HashSet<Tuple<int, int>> ();

      var tlLineIntersectionList = new ThreadLocal<List<LineIntersection>> (
        () => new List<LineIntersection> (), true);

      // Each worker appends only to its own thread-local list, so the bins are scanned in parallel
      // without locking. The lists are created with trackAllValues so they can all be read after
      // the loop.
      System.Threading.Tasks.Parallel.ForEach (spatialIndex.Bins, (bin) => {
        var intersectionList = tlLineIntersectionList.Value;
        for (int i = 0; i <= bin.Count - 2; i++) {
          var segIdxI = bin [i];
          var segI = Segments [segIdxI];
          for (int j = i + 1; j < bin.Count; j++) {
            var segIdxJ = bin [j];
            if (segIdxJ == segIdxI)
              continue;
            // Adjacent segments share a vertex, so they always touch there. Skipping them keeps
            // those shared vertices out of the result.
            if (segIdxJ == segIdxI - 1 || segIdxJ == segIdxI + 1)
              continue;

            double x, y, riThis, riOther;
            var segJ = Segments [segIdxJ];
            if (segI.Intersects (segJ, out x, out y, out riThis, out riOther, 1e-6)) {
              intersectionList.Add (
                      new LineIntersection (x, y, segIdxI, riThis, segIdxJ, riOther));
            }
          }
        }
        return;
      });

      // A segment pair that falls in several bins is found once per bin. The key orders the two
      // indices so (3, 7) and (7, 3) collapse, and only the first copy enumerated is kept.
      foreach (var list in tlLineIntersectionList.Values) {
        foreach (var intersection in list) {
          var seg = intersection;
          var min = seg.AIntersection.SegmentIndex;
          var max = seg.BIntersection.SegmentIndex;

          Tuple<int, int> key;
          if (min < max)
            key = new Tuple<int, int> (min, max);
          else
            key = new Tuple<int, int> (max, min);

          if (existingIndices.Add (key)) {
            intersections.Add (seg);
          }
        }
      }

      return intersections;
    }

    public bool Intersects (Segment seg)
    {
      return GetFirstIntersection (seg).HasValue;
    }

    public LineIntersection? GetFirstIntersection (Segment seg)
    {
      foreach (var sec in GetAllIntersections (seg))
        return sec;
      return null;
    }

    public IEnumerable<LineIntersection> GetAllIntersections (Segment seg)
    {
      double x, y, riThis, riOther;
      for (int i = 0; i < SegmentCount; i++) {
        var intSeg = Segments [i];
        if (intSeg.Intersects (seg, out x, out y, out riThis, out riOther, 1e-6)) {
          // The other side is a lone segment, not a polyline, so its segment index is -1.
          yield return new LineIntersection (x, y, i, riThis, -1, riOther);
        }
      }
    }

    public bool Intersects (Polyline polyline, double nearDistance)
    {
      for (int i = 0; i < polyline.SegmentCount; i++) {
        if (Intersects (polyline.Segments [i], nearDistance))
          return true;
      }
      return false;
    }


    /// <summary>
    /// True when the segments cross, or when any endpoint of either segment lies strictly closer
    /// than nearDistance to the other segment.
    /// </summary>
    public bool Intersects (Segment seg, double nearDistance)
    {
      for (int i = 0; i < SegmentCount; i++) {
        var intSeg = Segments [i];
        if (intSeg.Intersects (seg, 1e-6))
          return true;
        var ptA = seg.A;
        var ptB = seg.B;
        var intPtA = intSeg.A;
        var intPtB = intSeg.B;
        if (intSeg.DistanceToPoint (ptA) < nearDistance)
          return true;
        if (intSeg.DistanceToPoint (ptB) < nearDistance)
          return true;
        if (seg.DistanceToPoint (intPtA) < nearDistance)
          return true;
        if (seg.DistanceToPoint (intPtB) < nearDistance)
          return true;
      }

      return false;
    }

    public bool Intersects (Point pt, double nearDistance)
    {
      for (int i = 0; i < SegmentCount; i++) {
        if (Segments [i].CloseTo (pt, nearDistance))
          return true;
      }

      return false;
    }

    public virtual int PreviousSegmentIndex (int segIdx)
    {
      return segIdx - 1;
    }

    public virtual int NextSegmentIndex (int segIdx)
    {
      var idx = segIdx + 1;
      if (idx >= SegmentCount)
        return -1;
      return idx;
    }

    public bool MBROverlaps (Extent ext)
    {
      return this.ComputeExtent ().Overlaps (ext);
    }

    public double Length
    {
      get
      {
        // The first check runs without the lock. The second check inside the lock makes sure only
        // one thread computes the length while the others wait and reuse it.
        if (!double.IsNaN (_len))
          return _len;
        lock (_propertyLock) {
          if (!double.IsNaN (_len))
            return _len;
          _len = ComputeLength ();
          return _len;
        }
      }
    }

    /// <summary>
    /// Doesn't memoize length.
    /// </summary>
    /// <returns></returns>
    public double ComputeLength ()
    {
      double len = 0;
      for (int i = 0; i < Segments.Count; i++) {
        len += Segments [i].Length;
      }

      return len;
    }

    /// <summary>
    /// Entry i is the length through the end of segment i. For example, segment lengths 3, 4, 5
    /// give [3, 7, 12].
    /// </summary>
    public double[] CumulativeSegmentLengths ()
    {
      var cumulativeLength = new double[SegmentCount];
      double len = 0;
      for (int i = 0; i < cumulativeLength.Length; i++) {
        len += Segments [i].Length;
        cumulativeLength [i] = len;
      }

      return cumulativeLength;
    }

    /// <summary>
    /// Returns distance along a polyline to a point on the polyline.
    /// </summary>
    /// <param name="ptOnPoly"></param>
    /// <returns></returns>
    public double DistanceAlong (PointOnPolyline ptOnPoly)
    {
      double dist = 0;
      for (int i = 0; i < ptOnPoly.SegmentIndex; i++) {
        dist += Segments [i].Length;
      }

      dist += Segments [ptOnPoly.SegmentIndex].Length * ptOnPoly.Fraction;

      return dist;
    }

    /// <summary>
    /// Returns distances along a polyline to a sorted list of points on the polyline.  This is O(n) rather than 
    /// O(nm) where n = number of points, m = number of segments.
    /// </summary>
    /// <param name="pts"></param>
    /// <returns></returns>
    public double[] DistancesAlongSorted (IList<PointOnPolyline> pts)
    {
      if (pts == null)
        return null;

      var distances = new double[pts.Count];

      if (pts.Count == 0)
        return distances;

      // distance to start of current segment
      double distSeg = 0;
      int k = 0;
      var pop = pts.First ();
      for (int i = 0; i < SegmentCount; i++) {
        var seg = Segments [i];
        var segLen = seg.Length;

        // The points must be ordered by segment index. A point whose index is lower than the
        // current segment never matches, which stalls the walk and leaves it and every later entry
        // at 0.
        while (pop.SegmentIndex == i) {
          var f = pop.Fraction;
          distances [k] = distSeg + f * segLen;
          k++;
          if (k == pts.Count)
            break;

          pop = pts [k];
        }
        distSeg += segLen;
      }

      return distances;
    }

    /// <summary>
    /// Computes length along line pline to a state station (i.e., start station + length along).
    /// </summary>
    /// <param name="startPtOnPoly">Point on polyline line to measure length.  Measured relative to polyline pline.</param>
    /// <param name="stopPtOnPoly">Point to stop measuring length along line line.</param>
    /// <returns></returns>
    public double LengthAlong (PointOnPolyline startPtOnPoly, PointOnPolyline stopPtOnPoly)
    {
      var startStation = DistanceAlong (startPtOnPoly);
      var stopStation = DistanceAlong (stopPtOnPoly);
      return stopStation - startStation;
    }

    /// <summary>
    /// Provides faster access to distance along given the hydration of cumulative segment lengths.
    /// </summary>
    /// <param name="ptOnPoly"></param>
    /// <param name="cumulativeSegmentLengths"></param>
    /// <returns></returns>
    public double DistanceAlongFast (PointOnPolyline ptOnPoly, ref double[] cumulativeSegmentLengths)
    {
      // The array is computed on first use and handed back through ref so later calls can reuse
      // it. Reusing it after the points change gives stale distances. For example, with segment
      // lengths 3, 4, 5 the array is [3, 7, 12], and segment 2 at fraction 0.5 gives 7 + 5 * 0.5 =
      // 9.5.
      if (cumulativeSegmentLengths.IsNullOrEmpty ())
        cumulativeSegmentLengths = CumulativeSegmentLengths ();

      double dist = 0;
      if (ptOnPoly.SegmentIndex > 0)
        dist += cumulativeSegmentLengths [ptOnPoly.SegmentIndex - 1];

      dist += Segments [ptOnPoly.SegmentIndex].Length * ptOnPoly.Fraction;

      return dist;
    }

    /// <summary>
    /// Returns true if there are 2 consecutive points whose X and Y are identical.
    /// </summary>
    /// <returns></returns>
    public virtual bool HasConsecutiveIdenticalPoints (double tol = 0.0)
    {
      // No points or 1 point are both considered invalid polylines.  Validity check should fail.
      if (!this.IsValidPolyline ())
        return false;

      // A zero tolerance uses exact XY equality. Otherwise the distance must be strictly less than
      // tol.
      if (tol == 0) {
        for (int i = 1; i < PointCount; i++) {
          var prevPt = Points [i - 1];
          var pt = Points [i];
          if (prevPt.EqualXY (pt))
            return true;
        }
      }
      else {
        for (int i = 1; i < PointCount; i++) {
          var prevPt = Points [i - 1];
          var pt = Points [i];
          if (prevPt.DistanceTo (pt) < tol)
            return true;
        }
      }

      return false;
    }

    /// <summary>
    /// This is the sign of the cross product AB x AC. Collinear points give 0 and return false.
    /// </summary>
    public bool CLeftOfAB (int a, int b, int c)
    {
      var abx = Points [b].X - Points [a].X;
      var aby = Points [b].Y - Points [a].Y;

      var acx = Points [c].X - Points [a].X;
      var acy = Points [c].Y - Points [a].Y;
      var area = (abx * acy) - (aby * acx);

      return (area > 0d);
    }

    public List<Point> DouglasPeuckerReduction (double tolerance)
    {
      if (_points == null || _points.Count < 3 || tolerance <= 0)
        return _points.ToList ();

      var firstPoint = 0;
      var lastPoint = _points.Count - 1;

      var pointIndexesToKeep = new List<int> ();
      pointIndexesToKeep.Add (firstPoint);
      pointIndexesToKeep.Add (lastPoint);

      DouglasPeuckerReduction (firstPoint, lastPoint, tolerance, pointIndexesToKeep);

      var returnPoints = new List<Point> ();
      // The recursion appends indices in visiting order, so they are sorted back into path order.
      pointIndexesToKeep.Sort ();
      foreach (int index in pointIndexesToKeep) {
        returnPoints.Add (_points [index]);
      }

      return returnPoints;
    }

    private void DouglasPeuckerReduction (int firstPoint, int lastPoint, double tolerance, List<int> pointIndexesToKeep)
    {
      double maxDistance = 0;
      int indexFarthest = 0;

      for (int index = firstPoint; index <= lastPoint - 1; index++) {
        // The scan includes firstPoint itself, whose distance is 0, so it can never be selected.
        double dist = PerpendicularDistance (_points [firstPoint], _points [lastPoint], _points [index]);
        if (dist <= maxDistance)
          continue;
        maxDistance = dist;
        indexFarthest = index;
      }

      if (maxDistance > tolerance && indexFarthest != 0) {
        pointIndexesToKeep.Add (indexFarthest);

        DouglasPeuckerReduction (firstPoint, indexFarthest, tolerance, pointIndexesToKeep);
        DouglasPeuckerReduction (indexFarthest, lastPoint, tolerance, pointIndexesToKeep);
      }
    }

    /// <summary>
    /// Height is twice the triangle area divided by the base length. For example, a(0,0), b(4,0),
    /// c(1,3) give area 6, base 4 and height 3.
    /// </summary>
    private double PerpendicularDistance (Point a, Point b, Point c)
    {
      //Area = |(1/2)(x1y2 + x2y3 + x3y1 - x2y1 - x3y2 - x1y3)|   *Area of triangle
      //Base = v((x1-x2)²+(x1-x2)²)                               *Base of Triangle*
      //Area = .5*Base*H                                          *Solve for height
      //Height = Area/.5/Base

      var area = Math.Abs (.5 * (a.X * b.Y + b.X * c.Y + c.X * a.Y - b.X * a.Y - c.X * b.Y - a.X * c.Y));
      var bottom = a.DistanceTo (b);

      return (area / bottom * 2);
    }

    public List<Point> LangSimplificaiton (double tolerance, int lookAhead)
    {
      if (_points == null || _points.Count < 3 || tolerance <= 0 || lookAhead < 1)
        return _points.ToList ();

      var returnPoints = new List<Point> ();
      // The look-ahead is capped at the last index.
      if (lookAhead > _points.Count - 1) lookAhead = _points.Count - 1;
      returnPoints.Add (_points [0]);

      for (int i = 0; i < _points.Count; i++) {
        if (i + lookAhead >= _points.Count)
          lookAhead = _points.Count - i - 1;

        var keepPoint = recursiveTolerance (i, lookAhead, tolerance);

        // keepPoint is how far ahead the kept point lies. After i += keepPoint - 1 and the loop's
        // increment, the next chord starts from that point. Kept points are rebuilt from X and Y
        // only.
        if (keepPoint > 0 & (i + keepPoint) < _points.Count) {
          returnPoints.Add (new Point (_points [i + keepPoint].X, _points [i + keepPoint].Y));
          i += (keepPoint - 1);
        }

      }

      return returnPoints;
    }

    //Using the tolerance equation from the langsimp algorithm it takes the lookAhean value using it as a parameter so if the recursion hits the base case it returns 0
    //only if it hits the base case will the recursion return 0.
    private int recursiveTolerance (int i, int lookAhead, double tolerance)
    {

      int baseCase = lookAhead;

      Point P1 = _points [i];

      if (i + baseCase >= _points.Count)
        return baseCase;

      //finding the vector between the base case point and p1
      Point P2Form = new Point (_points [i + baseCase].X - P1.X, _points [i + baseCase].Y - P1.Y);

      //finds vectro P3 and the angle and height for the tolerance calcualtion

      for (int q = 1; q <= baseCase; q++) {

        //calculate points and vectors for P3
        Point p3starter = _points [i + q];
        Point p3form = new Point (p3starter.X - P1.X, p3starter.Y - P1.Y);

        // This is the angle between the chord and the vector to the point. Its sine times the
        // vector length is the perpendicular distance to the chord line. For example, chord (10,0)
        // and vector (3,4) give sin 0.8, times 5, which is 4.
        double p3Angle = Math.Acos (((P2Form.X * p3form.X + P2Form.Y * p3form.Y) /
          (Math.Sqrt (Math.Pow (P2Form.Y, 2) + Math.Pow (P2Form.X, 2)) *
           Math.Sqrt (Math.Pow (p3form.Y, 2) + Math.Pow (p3form.X, 2)))));

        Point p3Final = new Point (p3starter.X - P1.X, p3starter.Y - P1.Y);
        double p3Length = Math.Sqrt (Math.Pow (p3Final.X, 2) + Math.Pow (p3Final.Y, 2));

        // Any point at or beyond the tolerance shortens the look-ahead by one and retries.
        // Reaching 0 means no chord from i fits.
        if (Math.Sin (p3Angle) * p3Length >= tolerance) {
          baseCase--;
          if (baseCase > 0)
            return recursiveTolerance (i, baseCase, tolerance);
          else
            return 0;
        }
      }
      //if the recursion does not go to the base case then return the newly set look ahead.
      return baseCase;
    }

    /// <summary>
    /// This repeatedly removes the interior point whose triangle with its neighbours has the
    /// smallest area. The first and last points are never removed. Ties go to the earliest point
    /// because the comparison is strict. Nothing is removed when numToKeep is at least the point
    /// count.
    /// </summary>
    public List<Point> VisvaligamWhyattSimplify (int numToKeep)
    {
      var returnList = new List<Point> (_points);

      var numToRemove = returnList.Count - numToKeep;

      for (int i = 0; i < numToRemove; i++) {

        var indexRemoved = 1;

        var triangleArea = Triangle.ComputeArea (returnList [0], returnList [1], returnList [2]);

        for (int j = 2; j <= (returnList.Count - 2); j++) {

          var pointTA = Triangle.ComputeArea (returnList [j - 1], returnList [j], returnList [j + 1]);

          if (pointTA < triangleArea) {
            indexRemoved = j;
            triangleArea = pointTA;
          }
        }

        returnList.RemoveAt (indexRemoved);
      }

      return returnList;
    }

    public Polyline CloneFiltered (double tolerance)
    {
      var filtered = this.Clone ();
      filtered.Filter (tolerance);
      return filtered;
    }

    public Polyline CloneDedupe (double tol = 1e-3)
    {
      var pl = new Polyline ();
      if (this.Count == 0)
        return pl;

      var pt = Points [0];
      pl.Add (pt);
      for (int i = 1; i < Count; i++) {
        var nextPt = Points [i];
        // Each point is measured against the last kept point, not its immediate predecessor. For
        // example, with tol 1e-3 and points at 0, 0.0006 and 0.0012 along a line, the middle point
        // is dropped and the third is kept.
        if (nextPt.DistanceTo (pt) < tol)
          continue;
        pt = nextPt;
        pl.Add (nextPt);
      }

      return pl;
    }

    public virtual void Densify (double maxSegmentLength)
    {
      // Do nothing.
      if (!this.IsValidPolyline ())
        return;

      // The Points array is going to change and we need the segments for the computation.  Clone
      // the original polyline and perform the computation with the clone.
      var clone = new Polyline ();
      clone.Add (First ());

      for (int i = 0; i < SegmentCount; i++) {
        var seg = Segments [i];
        clone.AddRange (seg.Densify (maxSegmentLength));
        clone.Add (seg.B);
      }

      // Copy the cloned points back into the path's points.  The path's segments will be identified
      // on-the-fly on first access in properties Segments, Segment3D and Segment4D.
      if (clone.Count > this.Count) {
        this.Clear ();
        this.AddRange (clone);
      }
    }

    public virtual void Filter (double tolerance)
    {
      Filter (tolerance, 0, PointCount - 1);
    }

    public virtual void Filter (double tolerance, int first, int last)
    {
      // Filter invoked here most likely with xyTol.
      if (double.IsNaN (tolerance))
        return;

      var count = last - first + 1;

      if (count > 2) {
        var keepIndex = new List<int> ();
        // Every index up to and including first is kept, along with last, since the reduction only
        // removes points strictly between them.
        for (int i = 0; i <= first; ++i)
          keepIndex.Add (i);
        keepIndex.Add (last);

        // The pline might be closed and the Douglas-Peucker algorithm fails when the fc first and last point
        // are identical.
        for (int j = last; j >= first; --j) {
          if (!Points [first].EqualXY (Points [j])) {
            last = j;
            break;
          }
        }

        FilterDouglasPeucker (first, last, tolerance, keepIndex);

        // Copy the unmodified rest of the points into keep index.
        for (int k = last + 1; k < PointCount; k++) {
          keepIndex.Add (k);
        }

        if (keepIndex.Count < PointCount) {
          CompressList (keepIndex, false);
        }
      }

    }

    /// <summary>
    /// Filters the polyline toward targetPointCount points, bisecting the tolerance with iterationCount iterations.
    /// </summary>
    /// <param name="iterationCount"></param>
    /// <param name="targetPointCount"></param>
    public void FilterXYIterative (int iterationCount, int targetPointCount)
    {
      // A larger tolerance keeps fewer points. The search starts at 1.0, halves or doubles until
      // the count crosses the target, then bisects between the two bounding tolerances. If no
      // tolerance hits the target exactly, lo, the last result with fewer points than the target,
      // is adopted.
      if (Count <= targetPointCount)
        return;

      const double start = 1.0;
      Polyline lo;

      // Bisect to the closest solution.  Thread safe.
      var clone = this.Clone ();
      var tol = start;
      clone.Filter (tol);
      if (clone.PointCount == targetPointCount) {
        // Takes over the clone's buffers directly instead of copying point by point.
        _points = clone._points;
        _z = clone._z;
        _m = clone._m;
        PointDataModified ();
        return;
      }
      // Tolerance 1.0 already removed too many points, so the tolerance is halved until at least
      // targetPointCount points survive.
      if (clone.PointCount < targetPointCount) {
        var lb = tol;
        lo = clone;

        var d = start;
        var npts = 0;
        do {
          d /= 2;
          npts++;
          var test = Clone ();
          test.Filter (d);

          if (test.PointCount == targetPointCount) {
            this.Clear ();
            test.CopyTo (this);
            return;
          }

          if (test.PointCount < targetPointCount) {
            lb = d;
            lo = test;
            continue;
          }

          // hb is the tolerance that left too many points and lb the one that left too few.
          // Bisection narrows the gap between them.
          var hb = d;
          var nbisect = iterationCount;
          for (int j = 0; j < nbisect; j++) {
            tol = (hb + lb) / 2;
            test = Clone ();
            test.Filter (tol);

            if (test.PointCount == targetPointCount) {
              this.Clear ();
              test.CopyTo (this);
              return;
            }

            if (test.PointCount > targetPointCount) {
              hb = tol;
            }
            else {
              lb = tol;
              lo = test;
            }
          }

          this.Clear ();
          lo.CopyTo (this);
          return;
        } while (npts != 100);
      }
      else {
        // Can't get there with this extent_xy because it comes in lower than the target.  Need to dial the
        // tolerance back up until we can start bisecting.
        var hb = start;

        var d = start;
        int count = 0;
        do {
          d *= 2;
          count++;
          var test = Clone ();
          test.Filter (d);

          if (test.PointCount == targetPointCount) {
            this.Clear ();
            test.CopyTo (this);
            return;
          }

          if (test.PointCount > targetPointCount) {
            hb = d;
            continue;
          }

          var lb = d;
          lo = test;
          // NB: const before for loop just causes longer loops.
          var nbisect = iterationCount;
          for (int j = 0; j < nbisect; j++) {
            tol = (hb + lb) / 2;
            test = Clone ();
            test.Filter (tol);

            if (test.PointCount == targetPointCount) {
              this.Clear ();
              test.CopyTo (this);
              return;
            }

            if (test.PointCount > targetPointCount) {
              hb = tol;
            }
            else {
              lb = tol;
              lo = test;
            }
          }

          this.Clear ();
          lo.CopyTo (this);
          return;
        } while (count != 100);
      }
    }

    private void FilterDouglasPeucker (int first, int last, double tolerance, List<int> keepIndex)
    {
      // With no point strictly between first and last, there is nothing to drop.
      if (last - first <= 1)
        return;

      double dmax = 0;
      int index = 0;
      double lineLen;
      double dx, dy;

      // Line must go from start to end point.
      dx = Points [last].X - Points [first].X;
      dy = Points [last].Y - Points [first].Y;

      for (int i = first + 1; i < last; i++) {

        // Compute the distance from the line from start to end point to the other points between
        // those points.  These are points that fall between the first and last point--not the passed
        // first and last index.
        double d = Math.Abs (dx * (Points [i].Y - Points [first].Y) - dy * (Points [i].X - Points [first].X));
        if (d > dmax) {
          dmax = d;
          index = i;
        }
      }

      lineLen = Math.Sqrt (Math.Pow (dx, 2) + Math.Pow (dy, 2));

      // If the distance is farther than the tolerance, then keep.
      if (dmax / lineLen > tolerance) {
        keepIndex.Add (index);

        FilterDouglasPeucker (first, index, tolerance, keepIndex);
        FilterDouglasPeucker (index, last, tolerance, keepIndex);
      }
    }

    public List<PointOnPolyline> SplitLineEvenly (double approxSplitLength, out double actualSplitLength)
    {
      var len = ComputeLength ();
      // For example, length 100 and approxSplitLength 30 give 100 / 30 = 3.33, which rounds to 3
      // pieces of 33.33 and 4 expected points.
      var splitCount = (int) Math.Round (len / approxSplitLength);

      // Zero or one piece returns just the two ends, and actualSplitLength becomes the full
      // length.
      if (splitCount <= 1) {
        actualSplitLength = len;
        return new PointOnPolyline[] { FirstPointOnPolyline (), LastPointOnPolyline () }.ToList ();
      }

      actualSplitLength = (len / splitCount);
      var points = SplitLineExactly (actualSplitLength);
      // Rounding can leave the final split just past the end, so the last point is appended when
      // it is missing.
      if (points.Count != splitCount + 1)
        points.Add (LastPointOnPolyline ());

      return points;
    }

    public List<PointOnPolyline> SplitLineExactly (double splitLength, bool addLastPoint = false)
    {
      if (splitLength <= 0)
        return new List<PointOnPolyline> ();

      var len = ComputeLength ();
      var pts = new List<PointOnPolyline> ((int) Math.Ceiling (len / splitLength) + 1);

      pts.Add (FirstPointOnPolyline ());

      double lenSeg = 0;
      double prevLenSeg = 0;
      double nextSplit = splitLength;
      for (int i = 0; i < SegmentCount; i++) {
        prevLenSeg = lenSeg;
        var seg = Segments [i];
        var segLen = seg.Length;
        lenSeg = lenSeg + segLen;
        // Points are placed every splitLength from the start. The leftover tail gets no point
        // unless addLastPoint is set. For example, length 10 and split 3 give 0, 3, 6, 9, plus 10
        // with addLastPoint.
        while (lenSeg >= nextSplit) {
          var f = (nextSplit - prevLenSeg) / segLen;
          pts.Add (new PointOnPolyline (seg.PointAtFraction (f), i, f));
          nextSplit += splitLength;
          // test to get out of while loop after splitting
          if (nextSplit > len)
            break;
        }
      }

      if (addLastPoint) {
        var last = pts.Last ();
        // If true, the user requested the last point but there was a floating point discrepancy between
        // the last point and the one we computed on the line.  In this case, the last point and last 
        // computed point might be off by a partial mm.  If we find this case, then replace the last
        // computed point with the last point (shape was created with point resolution of approxSplitLength / 2).
        if (last.Point.DistanceTo (LastPointOnPolyline ().Point) > 1e-4) {
          pts.Add (LastPointOnPolyline ());
        }
      }

      return pts;
    }

    public Polyline DiscretizeLine (double targetSegmentLength)
    {
      double tmpLen;
      return DiscretizeLine (targetSegmentLength, out tmpLen);
    }

    /// <summary>
    /// Returns nice discretization option of a line where the last segment is
    /// "close" to the other segments.  Otherwise, the algorithm will compute a
    /// remainder that could be a really tiny last segment.
    /// </summary>
    /// <param name="lineLength">The approximate length of the line based on the sum of segments in line.</param>
    /// <param name="targetSegmentLength"></param>
    /// <returns></returns>
    public Polyline DiscretizeLine (double targetSegmentLength, out double lineLength)
    {
      if (!this.IsValidPolyline ()) {
        lineLength = double.NaN;
        return null;
      }

      lineLength = ComputeLength ();
      if (lineLength == 0.0)
        return null;

      // The ceiling means no piece is longer than the target. For example, length 100 and target
      // 30 give 4 pieces of 25, with points at 25, 50, 75 and 100.
      var segCount = (int) Math.Ceiling (lineLength / targetSegmentLength);

      var segmentLength = (lineLength) / segCount;
      var ptLength = new Polyline ();
      ptLength.Add (Points.First ());

      // distance to start of current segment
      double distSeg = 0;
      double distPt = segmentLength;
      for (int i = 0; i < SegmentCount; i++) {
        var seg = Segments [i];
        var segLen = seg.Length;
        // Zero-length segments are skipped so the fraction below never divides by zero.
        if (segLen == 0)
          continue;
        while (distPt <= distSeg + segLen) {
          var f = (distPt - distSeg) / segLen;
          ptLength.Add (seg.PointAtFraction (f));
          distPt += segmentLength;
        }

        distSeg += segLen;
      }

      // Add the last point unless the last computed point already lies on it.
      if (Last ().DistanceTo (ptLength.Last ()) > segmentLength * 0.01)
        ptLength.Add (Last ());

      return ptLength;
    }

    public PointOnPolyline PointOnLine (int segIndex, double fraction)
    {
      return new PointOnPolyline (Segments [segIndex].PointAtFraction (fraction), segIndex, fraction);
    }

    public int NearestPointIndex (PointOnPolyline ptOnPoly, out double distance)
    {
      int k = 0;
      // Fraction exactly 0.5 resolves to the segment's end vertex.
      if (ptOnPoly.Fraction < 0.5) {
        k = ptOnPoly.SegmentIndex;
      }
      else {
        k = ptOnPoly.SegmentIndex + 1;
      }

      distance = Points [k].DistanceTo (ptOnPoly.Point);
      return k;
    }

    public PointOnPolyline FirstPointOnPolyline ()
    {
      return new PointOnPolyline (Points.First (), 0, 0);
    }

    /// <summary>
    /// The end of the line nearer to pt; the first end when both are as near.
    /// </summary>
    public PointOnPolyline NearestEndpoint (Point pt)
    {
      var first = FirstPointOnPolyline ();
      var last = LastPointOnPolyline ();
      return last.Point.DistanceTo (pt) < first.Point.DistanceTo (pt) ? last : first;
    }

    public PointOnPolyline LastPointOnPolyline ()
    {
      // The end is expressed as fraction 1 of the last segment, since there is no segment that
      // starts at the last point.
      return new PointOnPolyline (Points.Last (), SegmentCount - 1, 1);
    }

    public PointOnPolyline PointAtFraction (double fractionAlongLine)
    {
      if (!this.IsValidPolyline () || double.IsNaN (fractionAlongLine) || fractionAlongLine < 0 || fractionAlongLine > 1)
        return PointOnPolyline.NullPointOnPolyline;

      // The range check above already rejected values outside [0, 1], so only exactly 0 and
      // exactly 1 reach these two shortcuts.
      if (fractionAlongLine <= 0.0)
        return FirstPointOnPolyline ();

      if (fractionAlongLine >= 1)
        return LastPointOnPolyline ();

      // This uses ComputeLength, so it does not fill the memoized length.
      return PointAtDistance (fractionAlongLine * ComputeLength ());
    }

    /// <summary>
    /// Returns a PointOnPolyline at distance dist along the polyline.
    /// </summary>
    /// <param name="dist"></param>
    /// <returns></returns>
    public PointOnPolyline PointAtDistance (double dist)
    {
      if (!this.IsValidPolyline () || double.IsNaN (dist) || dist < 0)
        return PointOnPolyline.NullPointOnPolyline;

      // Hints:
      // 
      // lenAccum is the accumulated length of the polyline along the way including the current segment.
      // lenSeg is the accumulated length of the polyline along the way excluding the current segment.
      // 
      // lenAccum = lenSeg + current segment length;

      double lenAccum = 0;

      for (int i = 0; i < SegmentCount; i++) {
        var seg = Segments [i];
        var segLen = seg.Length;

        // A distance landing exactly on a vertex returns fraction 0 of the following segment
        // rather than fraction 1 of the previous one.
        if (dist == lenAccum)
          return new PointOnPolyline (seg.A, i, 0);

        if (dist < lenAccum + segLen) {
          var r = (dist - lenAccum) / segLen;
          return new PointOnPolyline (seg.PointAtFraction (r), i, r);
        }

        lenAccum += segLen;
      }

      // A distance past the total length gives the null point, but exactly the total length gives
      // the last point.
      if (dist == lenAccum)
        return LastPointOnPolyline ();
      else
        return PointOnPolyline.NullPointOnPolyline;
    }

    public PointOnPolyline MidPointOnPolyline ()
    {
      return PointAtFraction (.5);
    }

    public List<PointOnPolyline> PointsAtDistancesSorted (IList<double> distances)
    {
      if (distances.IsNullOrEmpty ())
        return null;

      var returnList = new List<PointOnPolyline> (distances.Count);
      double distToSegEnd = 0;
      double distToSegBeg = 0;
      int k = 0;
      var dist = distances.First ();

      for (int i = 0; i < SegmentCount; i++) {
        distToSegBeg = distToSegEnd;
        var seg = Segments [i];
        var segLen = seg.Length;
        distToSegEnd += segLen;

        // The distances must be ascending. A distance that equals a vertex gets fraction 1 on the
        // earlier segment here, whereas PointAtDistance returns fraction 0 on the later one.
        while (k < distances.Count && distToSegEnd >= dist) {
          var r = (dist - distToSegBeg) / segLen;
          returnList.Add (new PointOnPolyline (seg.PointAtFraction (r), i, r));
          k++;
          if (k == distances.Count)
            break;

          dist = distances [k];
        }
      }

      var last = LastPointOnPolyline ();
      // Distances beyond the total length are filled with the last point.
      while (distances.Count > returnList.Count)
        returnList.Add (last);

      return returnList;
    }

    public double DistanceToPoint (Point pt)
    {
      // With fewer than two points there are no segments, and double.MaxValue is returned.
      double distPrev = double.MaxValue;
      for (int i = 0; i < SegmentCount; i++) {
        var d = Segments [i].DistanceToPoint (pt);
        if (d < distPrev)
          distPrev = d;
      }

      return distPrev;
    }

    public PointOnPolyline NearestPointOnPolyline (Point pt)
    {
      double d;
      return NearestPointOnPolyline (pt, out d);
    }

    public PointOnPolyline NearestPointOnPolyline (Point pt, out double actualDistance)
    {
      // An empty line gives NaN and the null point. A single point gives the distance to it. Ties
      // between segments go to the lowest index.
      if (PointCount == 0) {
        actualDistance = double.NaN;
        return PointOnPolyline.NullPointOnPolyline;
      }

      if (PointCount == 1) {
        actualDistance = pt.DistanceTo (First ());
        return FirstPointOnPolyline ();
      }

      actualDistance = double.MaxValue;
      int index = -1;

      for (int i = 0; i < SegmentCount; i++) {
        var seg = Segments [i];
        double d = seg.DistanceToPoint (pt);
        if (d < actualDistance) {
          actualDistance = d;
          index = i;
        }
      }

      double r;
      return new PointOnPolyline (Segments [index].NearestPoint (pt, out r), index, r);
    }

    /// <summary>
    /// The nearest point on the segments that the ranges name (segment indices, both ends counted);
    /// the null point and NaN when they name no segment of the line.
    /// </summary>
    public PointOnPolyline NearestPointOnPolyline (Point pt, IList<Range1D> segmentRanges, out double actualDistance)
    {
      actualDistance = double.NaN;
      var retn = PointOnPolyline.NullPointOnPolyline;
      for (int i = 0; i < segmentRanges.Count; i++) {
        for (int s = Math.Max (0, segmentRanges [i].Start); s <= Math.Min (SegmentCount - 1, segmentRanges [i].End); s++) {
          var d = Segments [s].DistanceToPoint (pt);
          if (!(d >= actualDistance)) {
            actualDistance = d;
            retn = new PointOnPolyline (Segments [s].NearestPoint (pt, out double r), s, r);
          }
        }
      }
      return retn;
    }

    public PointOnPolyline NearestPointOnPolyline (Point pt, Vector vec, double tolerance = 1e-6)
    {
      // The vector is turned into a very long segment starting at pt, which acts as a forward ray.
      // riOther is the fraction along that ray, so the smallest riOther is the nearest crossing
      // ahead of pt. Crossings behind pt are not found.
      const double scale = 1e300;
      var unitVec = vec.UnitVector ().Ratio (scale);

      // Keep everything as a Point and do all computations with the vector only.
      var ptB = pt.Translate (unitVec);
      var seg = new Segment (pt, ptB);

      // Find the intersection (if any) with a voracity for the closest.
      var pop = PointOnPolyline.NullPointOnPolyline;
      var minLen = double.MaxValue;

      for (int i = 0; i < SegmentCount; i++) {
        var segI = Segments [i];
        double x, y, riThis, riOther;
        if (segI.Intersects (seg, out x, out y, out riThis, out riOther, tolerance) && riOther < minLen) {
          pop = new PointOnPolyline (segI.PointAtFraction (riThis), i, riThis);
          minLen = riOther;
        }
      }

      // No forward crossing was found, so the search falls back to the plain nearest point.
      if (minLen == double.MaxValue)
        return NearestPointOnPolyline (pt);

      return pop;
    }

    /// <summary>
    /// Slightly simpler version of NearestPointOnLine.  Intended to be used as a 
    /// profile and cross section PI/alignment combination.
    /// </summary>
    /// <param name="pt">Point offset from polyline to look for.</param>
    public double DistancePointLine (Point pt, out Point intersectingPoint, out int preceedingPointIndex)
    {
      // With fewer than two points these sentinels and double.MaxValue are returned. A zero-length
      // segment sets r to -1 so its start point is used.
      intersectingPoint = new Point (-1, -1);
      preceedingPointIndex = -1;

      double distMin = double.MaxValue;
      for (int i = 0; i < _points.Count - 1; i++) {
        double deltaX = _points [i + 1].X - _points [i].X;
        double deltaY = _points [i + 1].Y - _points [i].Y;
        double value = deltaX * deltaX + deltaY * deltaY;
        double r = -1.0;
        if (value != 0.0)
          r = ((pt.X - _points [i].X) * deltaX + (pt.Y - _points [i].Y) * deltaY) / value;

        double px, py;
        if (r < 0.0) {
          px = _points [i].X;
          py = _points [i].Y;
        }
        else if (r > 1.0) {
          px = _points [i + 1].X;
          py = _points [i + 1].Y;
        }
        else {
          px = _points [i].X + r * deltaX;
          py = _points [i].Y + r * deltaY;
        }
        double dist = pt.DistanceTo (px, py);
        if (dist < distMin) {
          distMin = dist;
          intersectingPoint = new Point (px, py);
          preceedingPointIndex = i;
        }
      }

      return distMin;
    }

    public virtual Polyline Subsection (double startSta, double endSta)
    {
      // Requires 0 <= startSta < endSta. A station past the total length gives an invalid point,
      // and then null is returned.
      if (startSta < 0 || endSta < 0 || startSta >= endSta)
        return null;

      var popStart = PointAtDistance (startSta);
      var popEnd = PointAtDistance (endSta);

      return Subsection (popStart, popEnd);
    }

    public virtual Polyline Subsection (PointOnPolyline startPoint, PointOnPolyline endPoint)
    {
      if (!startPoint.IsValid () || !endPoint.IsValid ())
        return null;

      var pl = new Polyline ();

      pl.Add (startPoint.Point);
      for (int i = startPoint.SegmentIndex + 1; i <= endPoint.SegmentIndex; i++) {
        pl.Add (Points [i]);
      }

      // At fraction 0 the end point is the vertex Points[endPoint.SegmentIndex], which the loop
      // already added.
      if (endPoint.Fraction > 0)
        pl.Add (endPoint.Point);

      return pl;
    }

    public Polyline SubsectionBefore (PointOnPolyline point)
    {
      var pl = new Polyline ();

      for (int i = 0; i <= point.SegmentIndex; i++) {
        pl.Add (this [i]);
      }

      // At fraction 0 the point is the vertex already added by the loop.
      if (point.Fraction > 0)
        pl.Add (point.Point);

      return pl;
    }

    public Polyline SubsectionAfter (PointOnPolyline point)
    {
      var pl = new Polyline ();

      pl.Add (point.Point);
      for (int i = point.SegmentIndex + 1; i <= Count - 1; i++) {
        pl.Add (Points [i]);
      }

      return pl;
    }

    public void TrimBefore (PointOnPolyline pop)
    {
      if (!this.IsValidPolyline ())
        return;

      // At segment 0, fraction 0 is already the first point. Otherwise the first vertex becomes
      // pop and vertices 1 through SegmentIndex are removed. For example, SegmentIndex 2 leaves
      // pop followed by old vertex 3.
      if (pop.SegmentIndex == 0) {
        if (pop.Fraction > 0) {
          _points [0] = pop.Point;
          PointDataModified ();
        }
      }
      else {
        _points [0] = pop.Point;
        RemoveRange (1, pop.SegmentIndex);
      }
    }

    public void TrimAfter (PointOnPolyline pt)
    {
      // On the last segment, only the last vertex is moved, unless the fraction is 1. Otherwise
      // the vertices after the start of pt's segment are removed before pt is appended.
      if (pt.SegmentIndex == SegmentCount - 1) {
        if (pt.Fraction < 1) {
          _points [Count - 1] = pt.Point;
          PointDataModified ();
        }
      }
      else {
        RemoveRange (pt.SegmentIndex + 1);
        Add (pt.Point);
      }
    }

    public void TrimSelfIntersections ()
    {
      // With three or fewer points, every pair of segments is adjacent.
      if (PointCount <= 3)
        return;

      // For each segment, this searches from the end for the farthest non-adjacent segment it
      // crosses. Vertex i+1 becomes the crossing, and vertices i+2 through j are removed so the
      // loop is cut off. SegmentCount is re-read because the list shrinks.
      for (int i = 0; i < SegmentCount; i++) {
        var seg = Segments [i];
        for (int j = SegmentCount - 1; j >= i + 2; j--) {
          double x, y, riP, riQ;
          if (seg.Intersects (Segments [j], out x, out y, out riP, out riQ, 1e-6)) {
            _points [i + 1] = new Point (x, y);
            // For example, i = 1 and j = 5 make vertex 2 the crossing and remove vertices 3 to 5.
            // Old vertex 6 then follows the crossing, on what was segment 5.
            int count = j - (i + 1);
            RemoveRange (i + 2, count);
            break;
          }

        }
      }
    }

    /// <summary>
    /// Builds an offset polygon with the offset width centered on this polyline.
    /// </summary>
    /// <param name="width"></param>
    /// <param name="leftOffset">This polyline offset to the left.</param>
    /// <param name="rightOffset">This polyline offset to the right.</param>
    /// <returns>A polygon of the offsets.</returns>
    public Polygon GetOffsetPolygon (double width, out Polyline leftOffset, out Polyline rightOffset)
    {
      OffsetPolylineFactory.ComputeSimpleOffset (width, this, out leftOffset, out rightOffset);
      // The left offset is walked forward and the right offset backward, so the ring goes around
      // the corridor instead of zig-zagging across it.
      var polygon = new Polygon (leftOffset.Count + rightOffset.Count);

      // Marshal the left points.
      for (int i = 0; i < leftOffset.Count; i++) {
        polygon.Add (leftOffset [i]);
      }

      // Marshall the right points.
      for (var i = rightOffset.Count - 1; i >= 0; i--) {
        polygon.Add (rightOffset [i]);
      }

      return polygon;
    }

    public Polygon GetOffsetPolygon (
      double distLeft, double distRight,
      out Polyline leftOffset, out Polyline rightOffset)
    {
      OffsetPolylineFactory.ComputeDirectionalOffset (distLeft, distRight, this,
        out leftOffset, out rightOffset);
      var polygon = new Polygon (leftOffset.Count + rightOffset.Count);

      // Marshal the left points.
      for (int i = 0; i < leftOffset.Count; i++) {
        polygon.Add (leftOffset [i]);
      }

      // Marshall the right points.
      for (int i = rightOffset.Count - 1; i >= 0; i--) {
        polygon.Add (rightOffset [i]);
      }

      return polygon;
    }

    /// <summary>
    /// Builds two polygons from directional offsets of this polyline: the left polygon lies between the
    /// left offset and this polyline, the right polygon between this polyline and the right offset.
    /// </summary>
    /// <param name="distLeft"></param>
    /// <param name="distRight"></param>
    /// <param name="leftPolygon"></param>
    /// <param name="rightPolygon"></param>
    public void GetOffsetPolygons (double distLeft, double distRight, out Polygon leftPolygon, out Polygon rightPolygon)
    {
      Polyline leftOffset;
      Polyline rightOffset;
      OffsetPolylineFactory.ComputeDirectionalOffset (distLeft, distRight, this,
        out leftOffset, out rightOffset);

      // Union left polygon.
      leftPolygon = new Polygon (leftOffset.Count + Count);

      for (int i = 0; i < leftOffset.Count; i++) {
        leftPolygon.Add (leftOffset [i]);
      }

      for (int i = Count - 1; i >= 0; i--) {
        leftPolygon.Add (this.Points [i]);
      }

      // Union right polygon.
      rightPolygon = new Polygon (rightOffset.Count + Count);

      // right polygon is first the centerline.
      for (int i = 0; i < Count; i++) {
        rightPolygon.Add (Points [i]);
      }

      // second half of right polygon is the offset polygon line
      for (int i = rightOffset.Count - 1; i >= 0; i--) {
        rightPolygon.Add (rightOffset [i]);
      }
    }

    /// <summary>
    /// This is identical to GetOffsetPolygons(distLeft, distRight, out leftPolygon, out rightPolygon), but adds to first
    /// point and last point.  Used by pav code to extend directional offsets to include lead section.
    /// </summary>
    /// <param name="distLeft"></param>
    /// <param name="distRight"></param>
    /// <param name="distBufferUpAndDown"></param>
    /// <param name="leftPolygon"></param>
    /// <param name="rightPolygon"></param>
    public void GetOffsetPolygons (double distLeft, double distRight, double distBufferUpAndDown,
                                   out Polygon leftPolygon, out Polygon rightPolygon)
    {
      // The first segment is lengthen to by "distBufferUpAndDown" amount and this becomes the polylines begin points.
      // The last segment is lengthen to by "distBufferUpAndDown" amount and this becomes the polylines end point.
      var seg = Segments.First ();
      seg.ExtendA (seg.Length + distBufferUpAndDown);

      var seg2 = Segments.Last ();
      seg2.ExtendB (seg2.Length + distBufferUpAndDown);

      // Extend the start and end pline points.
      var pl = new Polyline (this.PointCount + 2);
      pl.Add (seg.A);
      pl.AddRange (this);
      pl.Add (seg2.B);

      // Get simple offset polygons.
      pl.GetOffsetPolygons (distLeft, distRight, out leftPolygon, out rightPolygon);
    }

    /// <summary>
    /// For each pixel intersected by the polyline, invoke action.
    /// </summary>
    /// <param name="raster"></param>
    /// <param name="action"></param>
    public void RasterizePolyline (RasterDefinition raster, Action<Pixel> action)
    {
      if (SegmentCount == 0)
        return;

      // Keep track of what pixels we have already handled as pixels can intersect two
      // adjacent segments.
      var prev = Pixel.NullPixel;
      foreach (var seg in Segments) {
        seg.Rasterize (raster, px => {
          // Keep track of what pixels we have already handled as pixels can intersect two
          // adjacent segments.
          if (prev == px)
            return;
          prev = px;

          action (px);
        });
      }
    }

    public SpatialIndex<int> GenerateSegmentSpatialIndex ()
    {
      var spatialIndex = new SpatialIndex<int> (this.ComputeExtent (), 4096);

      for (int i = 0; i < SegmentCount; i++) {
        // Each segment is stored under its own index, which the bins return in
        // GetAllSelfIntersections.
        spatialIndex.Add (Segments [i], i);
      }

      return spatialIndex;
    }

    /// <summary>
    /// Tests if this polyline geometry roughly lies on polyline plineOther given a maximum distance 
    /// nearDistance on its way.
    /// 
    /// This test is not recommended to be used when this polyline is significantly more complex
    /// than plineOther as expensive operations are performed on all the points on this polyline.
    /// </summary>
    /// <param name="plineOther"></param>
    /// <param name="nearDistance"></param>
    /// <returns></returns>
    public bool RoughlyFollows (Polyline plineOther, double nearDistance)
    {
      // Make sure first and last points are close to pline.
      double d;
      var first = plineOther.NearestPointOnPolyline (First (), out d);
      if (d > nearDistance)
        return false;

      for (int i = 1; i < PointCount - 1; i++) {
        var pt = Points [i];
        plineOther.NearestPointOnPolyline (pt, out d);
        if (d > nearDistance)
          return false;
      }

      var last = plineOther.NearestPointOnPolyline (Last (), out d);
      if (d > nearDistance)
        return false;

      // Make sure the segments of pline that are within first and last points are
      // close to this polyline's segments.
      var skipFirst = first.SegmentIndex + 1;
      var skipLast = last.SegmentIndex;
      for (int i = skipFirst; i <= skipLast; i++) {
        var seg = plineOther.Points [i];
        NearestPointOnPolyline (seg, out d);
        if (d > nearDistance)
          return false;
      }

      return true;
    }

    public bool RoughlyFollowsOrIsOutside (Polygon pgon, double tol, Tin devTin = null)
    {
      if (devTin == null) {
        // Callers testing many lines against one polygon can pass devTin to avoid rebuilding it.
        devTin = pgon.ComputeTin ();
      }

      double distOffPgon;

      // Trim the polygon endpoints to the actual points on the polygon that are close to
      // the dev.
      var popHead = pgon.NearestPointOnPolyline (First (), out distOffPgon);
      var popTail = pgon.NearestPointOnPolyline (Last (), out distOffPgon);

      // Make sure all the (inner) points of this polygon are also not within the dev polygon.
      for (int i = 0; i < PointCount; i++) {
        if (devTin.Contains (Points [i], tol))
          return false;
      }

      // Take the segments of the polygon between the trimmed end points on the polygon.
      var skipFirst = popHead.SegmentIndex + 1;
      var skipLast = popTail.SegmentIndex;

      // Make sure the segments of pgon that are within are either not too close to this .
      for (int i = skipFirst; i <= skipLast; i++) {
        // segment index 0, tend to get just the segment start point.
        var ptPgon = pgon.Points [i];
        var pop = NearestPointOnPolyline (ptPgon, out distOffPgon);
        if (distOffPgon <= tol)
          continue;

        // Do expensive check to see if that point is within the dev.
        if (devTin.Contains (pop.Point, tol)) {
          return false;
        }
      }

      return true;
    }

    /// <summary>
    /// Tests if this polyline geometry *strictly* lies inside pgon by tolerance nearDistance.
    /// This test will fail as soon as this polyline comes within nearDistance of the exterior
    /// of pgon.
    /// </summary>
    /// <param name="pgon"></param>
    /// <param name="nearDistance"></param>
    /// <returns></returns>
    public bool IsStrictlyInside (Polygon pgon, double nearDistance, Tin devTin = null)
    {
      if (devTin == null)
        devTin = pgon.ComputeTin ();

      // Make sure all the points are within the polygon.
      for (int i = 0; i < PointCount; i++) {
        // The tolerance is passed negated here, whereas RoughlyFollowsOrIsOutside passes it
        // unchanged.
        if (!devTin.Contains (Points [i], -nearDistance))
          return false;
      }

      // Snap first and last points in this shape to the closest polyline point.
      var first = pgon.NearestPointOnPolyline (First ());
      var last = pgon.NearestPointOnPolyline (Last ());

      // Make sure the segments of pgon that are within these (non-snapped) points
      // are closer to the polyline.
      var skipFirst = first.SegmentIndex + 1;
      var skipLast = last.SegmentIndex;
      for (int i = skipFirst; i <= skipLast; i++) {
        var ptPgon = pgon.Points [i];
        var pop = NearestPointOnPolyline (ptPgon);
        if (!devTin.Contains (pop.Point, -nearDistance))
          return false;
      }

      // If here, this polyline roughly follows pline.
      return true;
    }

    public bool EqualsXY (Polyline other)
    {
      if (other == null)
        return false;
      if (other.Count != Count)
        return false;
      for (int i = 0; i < Count; i++) {
        if (this [i] != other [i])
          return false;
      }

      return true;
    }

    public Polyline Clone ()
    {
      return new Polyline (this);
    }

    IEnumerator<Segment> IEnumerable<Segment>.GetEnumerator ()
    {
      return Segments.GetEnumerator ();
    }
  }
}
