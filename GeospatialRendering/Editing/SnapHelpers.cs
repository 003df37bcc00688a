using Geospatial.Rasters;
using Geospatial.Vectors;
using Utility.DataStructures;

namespace Geospatial.Rendering.Editing;

/// <summary>
/// Snapping helpers for the edit cursor: to a vertex, to the nearest point on a line, or to a
/// single crossing of candidate lines.
/// </summary>
public static class SnapHelpers
{
    /// <summary>
    /// Reports which ends of the hit segment lie within the duplicate-point tolerance of the point;
    /// both may match on a short segment. The line's own ends are no internal vertices and never match.
    /// </summary>
    public static bool TrySnapToInternalVertice(PointOnPolyline pop, double cellSize, Polyline pl, out SplitLineResult splitRes)
    {
        var pt = pop.Point;
        var seg = pop.SegmentIndex;
        var prev = pl[seg];
        var nxt = seg + 1;
        // Requires SegmentIndex plus one to be a valid vertex, i.e. the point lies on a real
        // segment.
        var next = pl[nxt];

        CompactList<int> verticesSnappedTo = new CompactList<int>();

        if (seg > 0 && EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(prev, pt, cellSize))
        {
            verticesSnappedTo.Add(seg);
        }

        if (nxt < pl.Count - 1 && EditableVectorHelpers.IsHitTestWithinDuplicatePointTolerance(next, pt, cellSize))
        {
            verticesSnappedTo.Add(nxt);
        }

        splitRes = new SplitLineResult()
        {
            Point = pop,
            SnappedVertices = verticesSnappedTo
        };
        // The result is filled in even when nothing snapped, with an empty vertex list.
        return verticesSnappedTo.Count > 0;
    }
    
    private static ThreadLocal<List<FeatureSegmentSubset>> _segScratchSpace = new ThreadLocal<List<FeatureSegmentSubset>>(() => new List<FeatureSegmentSubset>());
    private static ThreadLocal<List<PointOnPolyline>> _ptScratchSpace = new ThreadLocal<List<PointOnPolyline>>(() => new List<PointOnPolyline>());

    public static SnapResult TrySnapIntersection(HitTestArgs location,
        IList<FeatureSegmentSubset> candidates,
        Func<int, Polyline> getLine)
    {
        //here we want to get all the intersections between the candidate lines 
        var result = TrySnapIntersection(location, candidates, getLine, out var intersectionRes);

        // More than one crossing counts as no snap, so the cursor never picks among ambiguous
        // crossings.
        if (result == SnapMode.NoSnap || result == SnapMode.FailedLineIntersection)
        {
            return SnapResult.NoSnap;
        }

        var intersection = intersectionRes.Intersection;

        //the intersection can either happen on any point along the line segment,
        //on a vertice or not on the vertice
        var line1 = getLine(intersectionRes.APolylineIndex);
        var line2 = getLine(intersectionRes.BPolylineIndex);

        var cellSize = location.Window.CellSize;

        // Return values are ignored; the vertex lists inside the results carry whether each line
        // hit a vertex.
        TrySnapToInternalVertice(intersection.AIntersection, cellSize, line1, out var aSplitRes);

        TrySnapToInternalVertice(intersection.BIntersection, cellSize, line2, out var bSplitRes);

        return new SnapResult()
        {
            Result = result,
            SnapPoint = intersectionRes.Intersection.Point,
            SplitLines = new CompactList<SplitLineResult>()
            {
                aSplitRes with { FID = intersectionRes.APolylineIndex },
                bSplitRes with { FID = intersectionRes.BPolylineIndex },
            }
        };
    }

    /// <summary>
    /// Try to find an intersection between the candidate line segments.
    /// If a intersection is found id will return true
    /// </summary>
    public static SnapMode TrySnapIntersection(HitTestArgs location,
        IList<FeatureSegmentSubset> candidates,
        Func<int, Polyline> getLine,
        out LineCollectionIntersection snappedIntersection)
    {
        snappedIntersection = new LineCollectionIntersection();
        if (candidates.Count == 0)
        {
            return SnapMode.NoSnap;
        }

        // A single feature can only cross itself when its subset covers enough vertices; one range
        // of fewer than three cannot.
        if (candidates.Count == 1)
        {
            //if the count = 1 features are in the set
            //If the index only has one range it is a segment not a feature in the set, and cannot produce an intersection
            //if there are 2 range and only1 feature, they can intersection with their selves
            var x = candidates[0];

            if (x.Ranges.Count == 1)
            {
                x = candidates[0];
                if (x.Ranges[0].Count < 3)
                {
                    return SnapMode.NoSnap;
                }
            }
        }
        var candidatePt = location.QueryPoint;

        snappedIntersection = LineCollectionIntersection.NullIntersection;
        // Candidates are passed with getLine as state and a lambda that applies it; the last
        // argument is passed as 1.
        var intersections = PolylineCollection.GetAllIntersections(candidates, getLine, 
            (getLineFunc, idx) => getLineFunc(idx), 
            false,
            1);

        if (intersections.Count == 0)
        {
            return SnapMode.NoSnap;
        }

        if (intersections.Count > 1)
        {
            return SnapMode.FailedLineIntersection;
        }

        snappedIntersection = intersections[0];

        return SnapMode.LineIntersection;
    }

    public static SnapMode TrySnapAndSlideToNearestPoint(HitTestArgs location, Polyline arcPolyline,
        IList<Range1D> candidateSegments, out SplitLineResult splitRes)
    {
        var pos = location.QueryPoint;
      
        var x = arcPolyline.NearestPointOnPolyline(pos, candidateSegments, out var dist);

        if (x.IsNull())
        {
            splitRes = SplitLineResult.NullResult;
            return SnapMode.NoSnap;
        }

        // A vertex within tolerance wins over sliding along the line and is reported as a
        // line-point snap.
        if (TrySnapToInternalVertice(x, location.Window.CellSize, arcPolyline, out splitRes))
        {
            return SnapMode.ToLinePoint;
        }

        splitRes = new SplitLineResult()
        {
            Point = x,
        };
        return SnapMode.ToLine;
    }

    public static SnapMode TrySnapAndSlideToNearestPoint(HitTestArgs location,
        IList<FeatureSegmentSubset> candidates,
        Func<int, Polyline> getLine,
        out SplitLineResult splitRes)
    {
        var pos = location.QueryPoint;

        if (candidates.Count == 0)
        {
            splitRes = SplitLineResult.NullResult;
            return SnapMode.NoSnap;
        }

        var resSnapMode = SnapMode.NoSnap;
        var resSplitRes = SplitLineResult.NullResult;
        var minDistance = double.MaxValue;

        for (var index = 0; index < candidates.Count; index++)
        {
            var candidateLine = candidates[index];
            var fid = candidateLine.Fid;
            var arcPolyline = getLine(fid);

            var x = TrySnapAndSlideToNearestPoint(location, arcPolyline, candidateLine.Ranges, out splitRes );
            if (x != SnapMode.NoSnap)
            {
                // Squared distances are compared; the order is the same as plain distance and
                // avoids a square root.
                var candidatePtDist = splitRes.Point.Point.DistanceSquaredTo(pos);

                //distance recorded is always the nearest point
                
                if (candidatePtDist < minDistance)
                {
                    minDistance = candidatePtDist;
                    resSnapMode = x;
                    // The feature id is set here, since the single-line overload leaves it unset.
                    resSplitRes = splitRes with {FID = fid};
                }
            }
        }

        splitRes = resSplitRes;
        return resSnapMode;
    }

    /// <summary>
    /// Tries, in order: the fast single-range case, a unique crossing, then the nearest point over
    /// all candidates.
    /// </summary>
    public static SnapResult TrySnap(HitTestArgs location, IList<FeatureSegmentSubset> candidates,
        Func<int, Polyline> getLine)
    {
        var pos = location.QueryPoint;
        if (candidates.Count == 0)
        {
            return SnapResult.NoSnap;
        }

        var candidate = candidates[0];

        //if our candidate count is 1 and selects only a subset of the line
        //we also want to check if it selects a point or not first as this can be
        //faster
        if (candidates.Count == 1 && candidate.Ranges.Count == 1)
        {
            // A single range shorter than three is treated as a point on the line and handled by
            // the single-line snap directly.
            if (candidate.Ranges[0].Count < 3)
            {
                //the candidate is a point on the line, not a segment

                var pl = getLine(candidates[0].Fid);
                
                var getPointRes = TrySnapAndSlideToNearestPoint(location, pl, candidate.Ranges,
                    out var candidatePtRes);

                var x = getPointRes;

                var candidatePtRes2 = candidatePtRes with { FID = candidates[0].Fid };
                return new SnapResult (x, candidatePtRes2);
            }
        }
        
        //then check intersection
        
        var intersectionRes = TrySnapIntersection(location, candidates, getLine);

        if (intersectionRes.Success)
        {
            return intersectionRes;
        }

        //then check snap and slide
        var nearestPointSnapRes = TrySnapAndSlideToNearestPoint(location, candidates, getLine, out var nearestPoint);

        if (nearestPointSnapRes != SnapMode.NoSnap)
        {
           return new SnapResult(nearestPointSnapRes, nearestPoint);
        }

        //if no snapping, or snap angle, then its just the mouse up location        
        return SnapResult.NoSnap;
    }
}

/// <summary>
/// Snap outcome: mode, snapped position and, for line snaps, the lines that would be split there.
/// </summary>
public struct SnapResult
{
    public SnapMode Result;
    public Point SnapPoint;
    public CompactList<SplitLineResult> SplitLines;

    public static SnapResult NoSnap => new SnapResult(SnapMode.NoSnap, default(Point));

    /// <summary>
    /// A failed line intersection is reported as unsuccessful alongside no snap.
    /// </summary>
    public bool Success => Result != SnapMode.NoSnap && Result != SnapMode.FailedLineIntersection;

    public SnapResult()
    {
    }
    
    public SnapResult(SnapMode result, Point snapPoint = default)
    {
        Result = result;
        SnapPoint = snapPoint;
    }

    public SnapResult(SnapMode result, SplitLineResult splitLineResult)
    {
        Result = result;
        SplitLines = new CompactList<SplitLineResult>(splitLineResult);
        // The snap point is taken from the split result, so the two always agree.
        SnapPoint = splitLineResult.Point.Point;
    }
}

public struct SplitLineResult
{
    /// <summary>
    /// Defaults to zero with the parameterless constructor but to minus one with the int
    /// constructor's default argument.
    /// </summary>
    public int FID = 0;
    public PointOnPolyline Point;
    public CompactList<int> SnappedVertices;

    public static SplitLineResult NullResult => new SplitLineResult()
    {
        Point = PointOnPolyline.NullPointOnPolyline
    };

    /// <summary>
    /// False where SnappedVertices was never set, as with NullResult or a slide along a line.
    /// </summary>
    public bool IsSnappedToVertice => SnappedVertices?.Count > 0;

    public SplitLineResult()
    {
    }
    
    public SplitLineResult(int fid = -1)
    {
        FID = fid;
    }
}
