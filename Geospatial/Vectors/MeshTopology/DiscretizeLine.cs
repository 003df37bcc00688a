/*
 * Resamples a polyline either to a target point count, optionally with geometric bias, or to
 * spacing from an ISizeFunction queried along the line. Apply picks the path: with a size
 * function, UpsampleBySize keeps every source vertex and only inserts points, while
 * DiscretizeBySize steps along the line and may snap steps to source vertices; without one,
 * DiscretizeByCount spreads count points. Unless upsampleOnly is set, OptimizeBoundary may then
 * slide interior points along the source. FractionalCount, MeanLength, EndBearing and EndSegment
 * estimate the result's count, spacing and end direction, mostly without building it.
 */
namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Returns the same spacing everywhere; sizes of zero or below are rejected because lengths are
/// divided by the size.
/// </summary>
public class ConstantSizeFunction : ISizeFunction
{
    public double size;

    public ConstantSizeFunction(double size)
    {
        if (size <= 0)
        {
            throw new ArgumentOutOfRangeException($"size");
        }
        this.size = size;
    }

    public double Query(Vectors.Point p, bool checkInside = false) => size;
}

public class DiscretizeLine
{
    /// <summary>
    /// When set, Apply works by size, and count then matters only in the too-few-points fallback.
    /// </summary>
    public ISizeFunction sizeFunction;
    public double lengthScale { set { sizeFunction = new ConstantSizeFunction(value); } }

    // there is a duality between count and size function
    //  user can specify either one but not both.
    /// <summary>
    /// Number of discretized points targeted to appear in each Polyline.
    /// </summary>
    public int count;

    /// <summary>
    /// Non-negative. Use 1.0 for evenly distributed points.
    ///
    /// a bias of 10 would mean that the last segment is 10 times as long as the first,
    /// with the segment lengths in between following a geometric sequence.
    /// </summary>
    public double bias = 1.0;
    /// <summary>
    /// Non-negative.  Use 0.0 to ignore area considerations.
    /// </summary>
    public double areaWeight;  // preference for dividing boundaries so that resulting divisions have similar area

    /// <summary>
    /// Fraction of the distance to the neighbouring points that stays out of reach when sliding a point.
    /// </summary>
    public double slideBuffer = 0.1;
    /// <summary>
    /// Non-negative.  Use 0.0 to ignore magnetism.
    /// </summary>
    public double slideMagnetism;

    /// <summary>
    /// Non-negative.  Use 0.0 to ignore magnetism.
    /// </summary>
    public double discretizeMagnetism = 0.1;

    // if true, the distances will be calculated as straight lines within a segment.
    // if false, the distances will be calculated along the line
    public bool straightDistances = true;

    /// <summary>
    /// With a size function, keeps every source vertex and only adds points, and Apply then skips
    /// OptimizeBoundary.
    /// </summary>
    public bool upsampleOnly;

    public bool constrainStretching = true;

    public bool followExactly;

    public DiscretizeLine(double lengthScale, bool upsampleOnly = false)
    {
        this.upsampleOnly = upsampleOnly;
        this.sizeFunction = new ConstantSizeFunction(lengthScale);
    }

    /// <summary>
    /// Leaves sizeFunction null, so Apply discretizes by count.
    /// </summary>
    public DiscretizeLine(int count, double bias = 1.0)
    {
        this.count = count;
        this.bias = bias;
    }

    public DiscretizeLine(ISizeFunction sizeFunction, bool upsampleOnly = false)
    {
        this.upsampleOnly = upsampleOnly;
        this.sizeFunction = sizeFunction;
    }

    private DiscretizeLine() { }

    /// <summary>
    /// The size function object is shared with the copy, not duplicated.
    /// </summary>
    public DiscretizeLine Clone()
    {
        DiscretizeLine dl = new DiscretizeLine();
        dl.sizeFunction = this.sizeFunction;
        dl.count = this.count;
        dl.bias = this.bias;
        dl.areaWeight = this.areaWeight;
        dl.slideBuffer = this.slideBuffer;
        dl.slideMagnetism = this.slideMagnetism;
        dl.discretizeMagnetism = this.discretizeMagnetism;
        dl.straightDistances = this.straightDistances;
        dl.upsampleOnly = this.upsampleOnly;
        dl.constrainStretching = this.constrainStretching;
        dl.followExactly = this.followExactly;
        return dl;
    }

    /// <summary>
    /// Only count, bias and a constant size function's size are written; the other settings are
    /// left out.
    /// </summary>
    public Dictionary<string, object> Serialize()
    {
        var ret = new Dictionary<string, object>();
        ret["count"] = count;
        ret["bias"] = bias;
        if (sizeFunction is ConstantSizeFunction cf)
            ret["lengthScale"] = cf.size;
        return ret;
    }

    /// <summary>
    /// Size-based discretizing takes priority over count. Boundary optimization follows only
    /// without upsampleOnly and with a positive areaWeight or slideMagnetism.
    /// </summary>
    public void Apply(Polyline src, ref Polyline dst)
    {
        if (sizeFunction != null)
        {
            if (upsampleOnly)
            {
                UpsampleBySize(src, ref dst);
            }
            else
            {
                DiscretizeBySize(src, ref dst);
            }
        }
        else
            DiscretizeByCount(src, ref dst);
        if (upsampleOnly) return;
        if (areaWeight > 0 || slideMagnetism > 0)
            OptimizeBoundary(src, ref dst);

    }

    // used for looking at edges through, which may have void regions and are generally C-shape, etc
    // which optimizes for stuff that does no apply
    public double FractionalCount(Polyline src)
    {
        // With upsampleOnly, builds the upsampled line and returns its point count; without a size
        // function, the answer is count itself.
        if (sizeFunction != null)
        {
            if (upsampleOnly)
            {
                Polyline dst = null;
                UpsampleBySize(src, ref dst);
                return dst.PointCount;
            }
            return FractionalCountBySize(src);
        }
        return count;
    }

    /// <summary>
    /// Walks the line like DiscretizeBySize but steps by the full local size instead of evening out
    /// the remainder, counting 1 per step plus the last partial step as a fraction. Example on a
    /// straight line of length 10 with size 4: 10/4 = 2.5, so step, count 2; 6/4 = 1.5, count 3;
    /// 2/4 = 0.5, result 3.5.
    /// </summary>
    public double FractionalCountBySize(Polyline src)
    {
        double[] cumDist = src.CumulativeSegmentLengths();
        double srcLength = cumDist.Last();
        int pointIndex = 1;
        var point = src.Points[0];

        // certainty is the current point's position as a fractional source index, as nodesOnEdge
        // is in DiscretizeBySize.
        double certainty = 0;
        double count = 1;

        // After a million steps without reaching the end, the method throws.
        for (int i = 0; i < 1000000; i++)
        {
            // cumDist[k] is read as the length up to source point k+1, so subtracting the straight
            // distance to the next source point gives the length already covered.
            double previousPartial = cumDist[pointIndex - 1] - point.DistanceTo(src.Points[pointIndex]);
            double remaining = (srcLength - previousPartial);
            double size = sizeFunction.Query(point);
            double dRemaining = remaining / size;
            if (dRemaining <= 1.0)
            {
                count += dRemaining;
                return count;
            }

            double segLength = size;
            double frac;
            if (straightDistances)
            {
                double segLengthSquared = segLength * segLength;
                double segDistSquared = point.DistanceSquaredTo(src.Points[pointIndex]);
                if (segDistSquared > segLengthSquared)
                {
                    double segDist = src.Points[pointIndex].DistanceTo(src.Points[pointIndex - 1]);
                    // The next vertex is more than one size away, so the step stays on this
                    // segment as a fraction of its length.
                    frac = certainty % 1 + segLength / segDist;
                }
                else
                {
                    // Otherwise moves to the first vertex at least one size away; if none remains,
                    // the straight distance to the last point counts as a final fractional step.
                    while (pointIndex < src.Count && segDistSquared < segLengthSquared)
                    {
                        pointIndex++;
                        if (pointIndex == src.Count)
                        {
                            double segDist = Math.Sqrt(segDistSquared);
                            count += segDist / segLength;
                            return count;
                        }
                        segDistSquared = point.DistanceSquaredTo(src.Points[pointIndex]);
                    }
                    double dFirst = src.Points[pointIndex - 1].DistanceTo(point);
                    double dSecond = src.Points[pointIndex].DistanceTo(point);
                    // Interpolates linearly between the distances to the two bracketing vertices
                    // to place the point about one size away.
                    frac = (segLength - dFirst) / (dSecond - dFirst);
                }
            } else
            {
                // In along-the-line mode, the first vertex whose cumulative length reaches the
                // target closes the segment, and frac is taken within it.
                double minDist = previousPartial + segLength;
                while (cumDist[pointIndex - 1] < minDist) // the last point is know to be greater than or equal
                    pointIndex++;
                if (pointIndex == 1)
                    frac = minDist / cumDist[pointIndex - 1];
                else
                    frac = (minDist - cumDist[pointIndex - 2]) / (cumDist[pointIndex - 1] - cumDist[pointIndex - 2]);
            }
            
            certainty = pointIndex - 1 + frac;
            point = src.Points[pointIndex - 1] * (1 - frac) + src.Points[pointIndex] * frac;
            count += 1.0;
        }
        throw new DynamicMeshException("Fell out of FractionalCount loop");
    }

    /// <summary>
    /// A constant size is the spacing itself; otherwise the result is length over the number of
    /// gaps, at least 1. Example: length 10 with count 6 gives 2.
    /// </summary>
    public double MeanLength(Polyline src)
    {
        if (sizeFunction != null)
        {
            if (!upsampleOnly && sizeFunction is ConstantSizeFunction csf)
                return csf.size;
            return src.Length / Math.Max(1.0, FractionalCount(src) - 1.0);
        }
        return src.Length / (count - 1);
    }

    /// <summary>
    /// Each step is sized from the size function at the current point, then stretched so the rest
    /// of the line splits into whole steps. nodesOnEdge holds each placed point as a fractional
    /// source index whose integer part is the start vertex of its segment, and the loop ends when
    /// it reaches the last index.
    /// </summary>
    public void DiscretizeBySize(Polyline src, ref Polyline dst)
    {
        double[] cumDist = src.CumulativeSegmentLengths();
        double srcLength = cumDist.Last();
        List<Point> points = new() { src.Points[0] };

        List<double> nodesOnEdge = new() { 0 };

        int pointIndex = 1;
        do
        {
            var point = points.Last();
            double previousPartial = cumDist[pointIndex - 1] - point.DistanceTo(src.Points[pointIndex]);
            double remaining = (srcLength - previousPartial);
            double size = sizeFunction.Query(point);
            // Example: 10 remaining with size 3 gives round(3.33) = 3 steps of 3.33; a result of 1
            // or fewer ends the line at its last point.
            int subSegs = (int)Math.Round(remaining / size);

            if (subSegs <= 1)
            {
                points.Add(src.Last());
                nodesOnEdge.Add(src.Points.Count - 1.0);  // index of the last point
                break;
            }

            double segLength = remaining / subSegs;
            double frac;
            if (straightDistances)
            {
                // advance the point pointer to the first source point that is
                // at least segLength away from point
                bool hasNotMovedPointer = true;
                // Uses straight-line distance, so vertices nearer than one step are passed over
                // whatever the path length to them.
                while (pointIndex < src.Count && point.DistanceTo(src.Points[pointIndex]) < segLength)
                {
                    pointIndex++;
                    hasNotMovedPointer = false;
                }

                // Every remaining vertex lies within one step, so the line ends at its last point.
                if (pointIndex == src.Count) // reached the end
                {
                    points.Add(src.Last());
                    nodesOnEdge.Add(pointIndex - 1.0);
                    break;
                }

                if (hasNotMovedPointer)
                {
                    double segDist = src.Points[pointIndex].DistanceTo(src.Points[pointIndex - 1]);
                    // The pointer stayed, so the point moves one step further along the current
                    // segment from the last node's fraction.
                    frac = nodesOnEdge.Last() % 1 + segLength / segDist;
                }
                else
                {
                    double dFirst = src.Points[pointIndex - 1].DistanceTo(point);
                    double dSecond = src.Points[pointIndex].DistanceTo(point);
                    frac = (segLength - dFirst) / (dSecond - dFirst);
                }
            } else
            {
                double minDist = previousPartial + segLength;
                while (cumDist[pointIndex - 1] < minDist) // the last point is know to be greater than or equal
                    pointIndex++;
                if (pointIndex == 1)
                    frac = minDist / cumDist[pointIndex - 1];
                else
                    frac = (minDist - cumDist[pointIndex - 2]) / (cumDist[pointIndex - 1] - cumDist[pointIndex - 2]);
            }
            Point step = src.Points[pointIndex - 1] * (1 - frac) + src.Points[pointIndex] * frac;
            double node = (pointIndex - 1) + frac;

            // magnetism
            if (discretizeMagnetism > 0)
            {
                // calculate step deviation from an ideal of segLength
                double detract = point.DistanceTo(step);
                // The absolute log ratio scores stretching and shrinking alike: twice or half the
                // ideal length both give about 0.69.
                double offset = Math.Abs(Math.Log(detract / segLength));

                Point potential = new Point();
                double bestOffset = double.MaxValue;
                double bestNode = -1;
                // The last node lies before the current segment's start vertex, so the candidates
                // are that vertex, the next vertex and a point on the segment.
                if (nodesOnEdge.Last() < pointIndex - 1)
                {
                    // consider path along the segment before

                    double detPrevious = point.DistanceTo(src.Points[pointIndex - 1]);
                    double previousOffset = Math.Abs(Math.Log(detPrevious / segLength));
                    if (previousOffset < bestOffset)
                    {
                        bestOffset = previousOffset;
                        potential = src.Points[pointIndex - 1];
                        bestNode = pointIndex - 1.0;
                    }

                    double detNext = point.DistanceTo(src.Points[pointIndex]);
                    double nextOffset = Math.Abs(Math.Log(detNext / segLength));
                    if (nextOffset < bestOffset)
                    {
                        bestOffset = nextOffset;
                        potential = src.Points[pointIndex];
                        bestNode = pointIndex;
                    }

                    // consider midpoint location of segment
                    Vector toMid = 0.5 * (point + src.Points[pointIndex]) - src.Points[pointIndex - 1];
                    Vector stepVec = src.Points[pointIndex] - point;
                    Vector srcVec = src.Points[pointIndex] - src.Points[pointIndex - 1];
                    double dotSrc = srcVec.Dot(stepVec);
                    double normalizer = stepVec.Length * srcVec.Length;
                    // t solves (A + t·srcVec − midpoint)·stepVec = 0, with A the segment's start.
                    // This places the candidate where the perpendicular bisector of the current
                    // point and the next vertex meets the segment, so it is equally far from both.
                    // It counts only when the segment is not nearly perpendicular to stepVec and t
                    // lies strictly between 0 and 1.
                    double timePercent = toMid.Dot(stepVec) / dotSrc;
                    if (Math.Abs(dotSrc) > 1e-6 * normalizer   // ensure non-zero denominator
                        && timePercent > 0 && timePercent < 1)
                    {
                        Point mid = (1 - timePercent) * src.Points[pointIndex - 1] + timePercent * src.Points[pointIndex];
                        double midDetPrevious = point.DistanceTo(mid);
                        double midDetNext = mid.DistanceTo(src.Points[pointIndex]);
                        double midOffset = Math.Abs(Math.Log(midDetPrevious / segLength));
                        if (midOffset < bestOffset)
                        {
                            bestOffset = midOffset;
                            potential = mid;
                            bestNode = pointIndex - 1 + timePercent;
                        }
                    }
                } else // new points have not be added to the edge, constant length, same parity
                {
                    // The last node lies on the current segment, so the candidate splits the
                    // distance to the next vertex into whole steps. Example: 7 with segLength 3
                    // gives 2 steps of 3.5 and an offset of ln(3.5/3) ≈ 0.15.
                    double rawDetNext = point.DistanceTo(src.Points[pointIndex]);
                    double seglength = Math.Max(1.0, Math.Round(rawDetNext / segLength));
                    double realLength = rawDetNext / seglength;

                    double sLengthOffset = Math.Abs(Math.Log(realLength / segLength));
                    if (sLengthOffset < bestOffset)
                    {
                        bestOffset = sLengthOffset;
                        if (seglength == 1)
                        {
                            potential = src.Points[pointIndex];
                            bestNode = pointIndex;
                        }
                        else
                        {
                            // This code can only be reached when a smaller segment exists between (srcPoint[pointIndex-1] and point)
                            double detAfterPoint = cumDist[pointIndex - 1];
                            if (pointIndex > 1)
                                detAfterPoint -= cumDist[pointIndex - 2];
                            // Steps realLength on from the last node's fraction, as a share of the
                            // segment's length taken from cumDist.
                            double timePercent = nodesOnEdge.Last() % 1 + realLength / detAfterPoint;
                            potential = (1 - timePercent) * src.Points[pointIndex - 1] + timePercent * src.Points[pointIndex];
                            bestNode = pointIndex - 1 + timePercent;
                        }
                    }
                }
                // Snaps when the candidate's squared offset is below the plain offset squared plus
                // half the magnetism. Example with magnetism 0.1 and plain offset 0.3: a candidate
                // at 0.35 passes (0.245 < 0.28), but one at 0.4 fails (0.32).
                if (2 * Math.Pow(bestOffset, 2) < 2 * Math.Pow(offset, 2) + discretizeMagnetism)
                {
                    step = potential;
                    node = bestNode;
                    // Makes the segment that starts at or contains the snapped node current, so
                    // the next step starts from it.
                    pointIndex = 1 + (int)bestNode;
                }
            }

            points.Add(step);
            nodesOnEdge.Add(node);
        } while (nodesOnEdge.Last() < src.Points.Count - 1);  // nodesOnEdge == last point index

        // handle the case of too few points
        int minPointCount = 2;
        // A closed line needs at least 4 points and an open one 2; fewer falls back to even
        // spacing by count.
        if (src.Points[0] == src.Points.Last())
            minPointCount = 4;
        if (points.Count < minPointCount)
        {
            // upsample
            this.count = minPointCount;
            // The count field keeps the minimum set just above for later count-based calls on this
            // instance.
            DiscretizeByCount(src, ref dst);
        }
        else
        {
            dst = new Polyline(points);
        }
    }

    /// <summary>
    /// Fills each source segment through UpsampleSegment from the sizes at its two ends, carrying
    /// the end size over as the next segment's start size.
    /// </summary>
    public void UpsampleBySize(Polyline src, ref Polyline dst)
    {
        dst = new Polyline { src.Points[0] };
        double lastScale = sizeFunction.Query(src.Points[0]);

        foreach(var seg in src.Segments)
        {
            double s = sizeFunction.Query(seg.B);
            UpsampleSegment(seg.A, seg.B, lastScale, s, dst);
            lastScale = s;
        }
    }

    /// <summary>
    /// Appends interior points and B but not A, so consecutive calls add each vertex once. The
    /// piece count is length over the mean end size, rounded, and at 1 or fewer only B is added.
    /// </summary>
    public static void UpsampleSegment(Point A, Point B, double scaleA, double scaleB, Polyline dst)
    {
        double length = A.DistanceTo(B);
        double scale3d = 0.5 * (scaleA + scaleB);
        int subs = (int)Math.Round(length / scale3d);
        if (subs > 1)
        {
            if (Math.Abs(scaleA - scaleB) < 1e-4)
            {
                // Equal end sizes space points evenly: length 10 with sizes 2 gives 5 pieces and
                // points at t = 0.2, 0.4, 0.6, 0.8.
                for (int i = 1; i < subs; i++)
                {
                    double t = i / (double)subs;
                    var p = (1 - t) * A + t * B;
                    // When dst has Z, each point is added together with its size.
                    if (dst.HasZ)
                        dst.Add(p, scaleA);
                    else
                        dst.Add(p);
                }
            }
            else
            {
                // Otherwise gaps grow by the factor base. Example: length 10 with sizes 1 and 3
                // gives 5 pieces and base 1.2, so t starts at 0.134, then 0.296, each gap 1.2
                // times the last, reaching 1 at B.
                double base_ = 1 + (scaleB - scaleA) / length;
                double aFraction = 1 / (1 - Math.Pow(base_, subs));
                for (int i = 1; i < subs; i++)
                {
                    double t = aFraction * (1 - Math.Pow(base_, i));
                    var p = (1 - t) * A + t * B;
                    if (dst.HasZ)
                        dst.Add(p, (1 - t) * scaleA + t * scaleB);
                    else
                        dst.Add(p);
                }
            }
        }
        if (dst.HasZ)
            dst.Add(B, scaleB);
        else
            dst.Add(B);
    }

    /// <summary>
    /// Returns count points including both ends; below 3 only the ends remain, and with bias 1
    /// interior points sit at equal fractions of the length.
    /// </summary>
    public static void DiscretizeByCount(Polyline src, ref Polyline dst, int count, double bias)
    {
        List<Point> points = new List<Point>() { src.FirstPointOnPolyline().Point };
        if (bias == 1 || count == 2)
        {
            for (int i = 1; i < count - 1; i++)
            {
                var distAlongSrc = (double)i / (count - 1.0);
                points.Add(src.PointAtFraction(distAlongSrc).Point);
            }
        }
        else
        {
            // the segment lengths follow a geometric sequence
            // with ratio base = bias**(1/(count-2)), so the last segment is bias times the first
            // the multiplier is (1 - base)/(1 - base**(count-1)), which makes the total distance 1.0
            double b = Math.Pow(bias, 1.0 / (count - 2.0));
            double m = (1 - b) / (1 - Math.Pow(b, count - 1));
            for (int i = 1; i < count - 1; i++)
            {
                double distAlongSrc = m * (1 - Math.Pow(b, i)) / (1 - b);
                points.Add(src.PointAtFraction(distAlongSrc).Point);
            }
        }
        points.Add(src.Last());
        dst = new Polyline(points);
    }

    /// <summary>
    /// A negative count takes dst's point count and keeps it, so dst must already hold a line in
    /// that case.
    /// </summary>
    public void DiscretizeByCount(Polyline src, ref Polyline dst)
    {
        if (count < 0)
        {
            count = dst.Count;
        }
        DiscretizeByCount(src, ref dst, count, bias);
    }

    /// <summary>
    /// end is 0 for the start and 1 for the end. With upsampleOnly, the end segments of pl are used
    /// directly, the first turned by π to face the other way; otherwise EndSegment predicts the
    /// direction.
    /// </summary>
    public double EndBearing(Polyline pl, int end)
    {
        if (upsampleOnly)
        {
            if (end == 0)
                return (pl.Segments[0].Bearing + Math.PI) % (2 * Math.PI);
            else
                return pl.Segments.Last().Bearing;
        }
        return EndSegment(pl, end).Bearing;
    }

    /// <summary>
    /// Predicts the first point discretizing would place in from the given end, and returns the
    /// segment from it to that end. By size, it is one local size in, as a length fraction clamped
    /// to [0, 1]; by count, it is the first or last interior fraction of DiscretizeByCount.
    /// </summary>
    public Segment EndSegment(Polyline pl, int end)
    {
        double distanceAlongFraction;
        double sizeFunctionValue;
        Point negativeSlopeStep;
        if (sizeFunction != null)
        {
            double length = pl.Length;
            if (end == 0)
            {
                negativeSlopeStep = pl.Points.First();
                sizeFunctionValue = sizeFunction.Query(negativeSlopeStep);
                distanceAlongFraction = sizeFunctionValue / length;
            }
            else
            {
                negativeSlopeStep = pl.Points.Last();
                sizeFunctionValue = sizeFunction.Query(negativeSlopeStep);
                distanceAlongFraction = 1 - (sizeFunctionValue / length);
            }
            distanceAlongFraction = Math.Min(1, Math.Max(0, distanceAlongFraction));
        }
        else
        {
            int subs;
            if (end == 0)
            {
                negativeSlopeStep = pl.Points.First();
                subs = 1;
            }
            else
            {
                negativeSlopeStep = pl.Points.Last();
                subs = count - 2;
            }
            // With two points or fewer the whole line is the segment: fraction 1 from the start, 0
            // from the end.
            if (count > 2)
            {
                if (bias != 1)
                {
                    // see bias formula in DiscretizeByCount
                    double b = Math.Pow(bias, 1.0 / (count - 2.0));
                    double m = (1 - b) / (1 - Math.Pow(b, count - 1));
                    distanceAlongFraction = m * (1 - Math.Pow(b, subs)) / (1 - b);

                }
                else
                {
                    // Example: count 5 and end 1 give subs 3 and fraction 3/4.
                    distanceAlongFraction = subs / (count - 1.0);
                }
            }
            else
            {
                // there's just one segment
                distanceAlongFraction = 1.0 - end;
            }
        }
        Point positiveSlopeStep = pl.PointAtFraction(distanceAlongFraction).Point;
        return new Segment(positiveSlopeStep, negativeSlopeStep);
    }

    /// <summary>
    /// Runs up to 25 sweeps, each sliding every interior point along src to minimize a cost over a
    /// bracket between its neighbours, then possibly snapping it to a nearby source vertex. Points
    /// change in place, so later points in a sweep see moved neighbours, and a sweep with no moves
    /// ends the loop.
    /// </summary>
    private void OptimizeBoundary(Polyline src, ref Polyline dst)
    {
        // A source of two points or fewer is left as discretized.
        if (src.Points.Count <= 2) return;
        if (sizeFunction == null)
            throw new NotImplementedException("Not ready for OptimizeBoundaryArea without size function");

        List<PointOnPolyline> pops = dst.Points.Select(p => src.NearestPointOnPolyline(p)).ToList();
        // On a closed source the last point coincides with the first, so it is pinned to the end
        // of the line.
        if (src.First() == src.Last())
            pops[pops.Count - 1] = src.LastPointOnPolyline();
        int iters = 25;
        double[] tmpCache = null;

        for (int loop = 0; loop < iters; loop++)
        {
            int nChanged = 0;
            for (int pntIdx = 1; pntIdx < pops.Count - 1; pntIdx++)
            {
                double lengthScale = sizeFunction.Query(pops[pntIdx].Point);
                double dO = src.DistanceAlongFast(pops[pntIdx], ref tmpCache);
                // The bracket stops short of each neighbour by slideBuffer of the gap. Example:
                // slideBuffer 0.1, this point at 5 and the previous at 3 give dM = 0.5 + 2.7 =
                // 3.2.
                double dM = slideBuffer * dO + (1 - slideBuffer) * src.DistanceAlongFast(pops[pntIdx - 1], ref tmpCache);
                double dP = slideBuffer * dO + (1 - slideBuffer) * src.DistanceAlongFast(pops[pntIdx + 1], ref tmpCache);

                Func<double, double> cost = (dist) =>
                {
                    var sPop = src.PointAtDistance(dist);
                    double dMp = pops[pntIdx - 1].Point.DistanceTo(sPop.Point);
                    double dPp = pops[pntIdx + 1].Point.DistanceTo(sPop.Point);
                    // Log ratios against the local size penalize both adjacent chords for
                    // stretching or shrinking alike.
                    double lengthStretchCost = Math.Abs(Math.Log(dMp / lengthScale)) + Math.Abs(Math.Log(dPp / lengthScale));
                    double areaCost = 0;
                    // penalizing ill-formed loops
                    if (areaWeight > 0)
                    {
                        double areaM = NetSegmentArea(src, pops[pntIdx - 1], sPop);
                        double areaP = NetSegmentArea(src, sPop, pops[pntIdx + 1]);
                        double lengthSum = dMp + dPp;
                        // Dividing the areas between each chord and the source path by the squared
                        // total chord length gives a scale-free measure, which is then squared.
                        areaCost = (areaM + areaP) / (lengthSum * lengthSum);
                        areaCost = Math.Pow(areaCost, 2);
                    }
                    return
                        Math.Pow(lengthStretchCost, 2)
                        + areaWeight * areaCost;
                };
                var alg = new UnivariateMinimizer(cost, dO, dM, dP, 0.01 * lengthScale, -1);  //  tolerance: 0.01 * lengthScale

                double optimized;
                bool succ = alg.Minimize(out optimized);
                // some test data converges without success, but a value that is still an improvement and without fold over
                if (succ || loop == 0)
                {
                    // Handle attraction to vertices when close
                    var popOpt = src.PointAtDistance(optimized);
                    int segIdx = popOpt.SegmentIndex;
                    var seg = src.Segments[segIdx];
                    // tmpCache, filled by the DistanceAlongFast calls above, is read as the
                    // distance to each segment's end, so dBefore is the end vertex of the
                    // optimum's segment and dAfter its start vertex.
                    double dBefore = tmpCache[segIdx];
                    double dAfter = dBefore - seg.Length;

                    double omm, ompp;
                    // A vertex outside the bracket costs a million above the optimum, which rules
                    // it out.
                    if (dAfter >= dM)
                        omm = cost(dAfter);
                    else
                        omm = alg.fOpt + 1000000;
                    if (dBefore <= dP)
                        ompp = cost(dBefore);
                    else
                        ompp = alg.fOpt + 1000000;
                    // The cheaper vertex replaces the optimum when its cost is within
                    // slideMagnetism of it.
                    if (omm < ompp)
                    {
                        if (omm < alg.fOpt + slideMagnetism)
                            popOpt = src.PointAtDistance(dAfter);
                    }
                    else
                    {
                        if (ompp < alg.fOpt + slideMagnetism)
                            popOpt = src.PointAtDistance(dBefore);
                    }

                    if (pops[pntIdx].Point != popOpt.Point)
                    {
                        pops[pntIdx] = popOpt;
                        nChanged++;
                    }
                }
            }
            if (nChanged == 0)
                break;
        }

        dst = new Polyline(pops.Select(pop => pop.Point));
    }

    /// <summary>
    /// Returns the absolute area of the polygon built from src between the two points, a measure of
    /// how far the path bulges from the chord joining them.
    /// </summary>
    private double NetSegmentArea(Polyline src, PointOnPolyline popA, PointOnPolyline popB)
    {
        var sub = src.Subsection(popA, popB);
        var poly = new Polygon(sub);
        return Math.Abs(poly.Area);
    }

}
