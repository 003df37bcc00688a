/*
 * Presents a polyline's consecutive point pairs as a read-only list of segments, creating each
 * Segment on demand from the underlying points instead of storing them, with polygons gaining a
 * closing segment from the last point back to the first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.DataStructures;

namespace Geospatial.Vectors
{
  public class VirtualSegmentCollection : IReadOnlyList<Segment>
  {
    private Polyline _pline = null;

    public readonly bool ConnectsEndToStart;

    public int Count
    {
      get
      {
        if (!ConnectsEndToStart)
          return _pline.PointCount - 1;
        else
          return _pline.PointCount;
      }
    }

    public Segment this[int index]
    {
      get
      {
        int count = Count;

        // For a 4-point polygon Count is 4, so index 3 returns (p3, p0).
        if (ConnectsEndToStart && index == count - 1)
        {
          return new Segment(_pline[count - 1], _pline[0]);
        }
        else
        {
          return new Segment(_pline[index], _pline[index + 1]);
        }
      }
    }

    public VirtualSegmentCollection(Polyline pline)
    {
      _pline = pline ?? throw new ArgumentNullException("pline");

      // Only a Polygon gets the closing segment, and this flag is set once at construction.
      ConnectsEndToStart = _pline is Polygon;
    }

    public IEnumerator<Segment> GetEnumerator()
    {
      return GetEnumerator_Internal();
    }

    System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator()
    {
      return GetEnumerator_Internal();
    }

    private IEnumerator<Segment> GetEnumerator_Internal()
    {
      IArray<Point> pts = _pline.Points;

      // With fewer than two points nothing is yielded, even for a polygon.
      if (pts.Count < 2) yield break;

      for (int i = 0; i < pts.Count - 1; i++)
      {
        yield return new Segment(pts[i], pts[i + 1]);
      }

      if (ConnectsEndToStart)
      {
        yield return new Segment(pts[Count - 1], pts[0]);
      }
    }
  }
}
