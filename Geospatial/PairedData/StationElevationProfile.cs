using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Geospatial.Vectors;
using Utility.DataStructures;

namespace Geospatial.PairedData
{
    /// <summary>
    /// A profile whose points are "Station" defining x coordinates of stream system vectors, along with an elevation as the Y coordinate.
    /// Station elevation profiles are commonly used for specifying a river system routing network.
    /// </summary>
    [DebuggerDisplay("{Count} points, Max Station={MaxStation}")]
    public partial class StationElevationProfile : Profile<double>, IProfile<float>
    {
        /// <summary>
        /// Always false, so callers treat this profile as editable.
        /// </summary>
        public bool IsReadOnly => false;

        /// <summary>
        /// Each access builds a new float array from the elevations. Repeated reads allocate, and
        /// digits that a float cannot hold are lost.
        /// </summary>
        IArray<float> IProfile<float>.Values => Values.Select(d => (float)d).ToArray().Wrapped();
        float IProfile<float>.Sample(double station) => (float)Sample(station);

        /// <summary>
        /// Accesses the x and y values as a Point.
        /// </summary>
        public new Point this[int index]
        {
            // Reading builds a Point from the parallel Stations and Values arrays. Writing updates
            // both arrays at the same index. This indexer hides the base indexer.
            get => new Point(Stations[index], Values[index]);
            set { Stations[index] = value.X; Values[index] = value.Y; }
        }

        /// <summary>
        /// Default Constructor.
        /// </summary>
        public StationElevationProfile() : base() { }

        /// <summary>
        /// Constructor that takes an initial capacity.
        /// </summary>
        public StationElevationProfile(int capacity) : base(capacity) { }

        /// <summary>
        /// Constructor that supplies stations and elevations.
        /// </summary>
        public StationElevationProfile(IArray<double> stations, IArray<double> elevations) : base(stations, elevations) { }

        /// <summary>
        /// The points are enumerated twice, once for stations and once for elevations, so the list
        /// must not change between the two passes.
        /// </summary>
        public StationElevationProfile(IList<Point> points)
            : base(points.Select(pt => pt.X), points.Select(pt => pt.Y))
        { }


        /// <summary>
        /// Copies all of the points from **this** StationElevation between the minimum and maximum stations to **profile**. This method will add new points at the endpoints, via interpolation, if necessary.
        /// </summary>
        /// <param name="minStation">The minimum station to copy from this.</param>
        /// <param name="maxStation">The maximum station from this.</param>
        /// <param name="profile">The profile to add the points to.</param>
        /// <returns>True if the points were copied successfully, false if Count == 0.</returns>
        public bool CopyRange(double minStation, double maxStation, StationElevationProfile profile)
        {
            // Captured so the result reports whether this call appended anything, even when
            // profile already held points.
            var initialProfileCount = profile.Count;
            if (Count > 0)
            {
                //First case: this first point on this profile is > MinStation. So all of its points should be copied.
                if (this[0].X >= minStation)
                {
                    profile.Add(this[0]);
                }
                //Second case: Some other point along the curve needs to be interpolated, and may be greater than, less than, or equal to MinStation
                for (int i = 1; i < Count; i++)
                {
                    // A segment that straddles minStation adds an interpolated entry point before
                    // its end point is checked below. With (0,10), (10,20) and minStation 4, the slope is 1 and
                    // (4,14) is added.
                    if (this[i - 1].X < minStation)
                    {
                        if (this[i].X > minStation)
                        {
                            var slope = (this[i].Y - this[i - 1].Y) / (this[i].X - this[i - 1].X);
                            var fY = this[i - 1].Y + slope * (minStation - this[i - 1].X);
                            profile.Add(minStation, fY);
                        }
                    }
                    // Points inside the closed range from minStation to maxStation are copied as
                    // they are.
                    if (this[i].X >= minStation && this[i].X <= maxStation)
                    {
                        profile.Add(this[i]);
                        continue;
                    }
                    // The first point past maxStation ends the copy, so stations are assumed
                    // ascending. A straddling segment adds an exit point: with (10,20), (20,0) and
                    // maxStation 15, the slope is -2 and (15,10) is added.
                    if (this[i].X > maxStation)
                    {
                        if (this[i - 1].X < maxStation)
                        {
                            var slope = (this[i].Y - this[i - 1].Y) / (this[i].X - this[i - 1].X);
                            var fY = this[i - 1].Y + slope * (maxStation - this[i - 1].X);
                            profile.Add(maxStation, fY);
                        }
                        // Done. this[i] is beyond what we want to copy.
                        break;
                    }
                }
            }
            // True only if at least one point was appended. An empty source, or a range that
            // misses every point, gives false.
            return profile.Count > initialProfileCount;
        }

        /// <summary>
        /// Creates a clone of this profile that only includes points that have "some" degree of uniqueness toward this profile. The filtering method is ad hoc and experimentally determined, based upon the clumping of stations around channel banks and in cross sections for instance.
        /// </summary>
        public StationElevationProfile CloneFiltered(double tolerance)
        {
            // Delegates to CloneDedupe, so tolerance is the minimum station or elevation step
            // between kept points.
            return CloneDedupe(tolerance);
        }

        /// <summary>
        /// Makes a deep copy of this profile.
        /// </summary>
        /// <returns>deep copy of this</returns>
        public StationElevationProfile Clone()
        {
            return new StationElevationProfile(
                Stations,
                Values
            );
        }

        /// <summary>
        /// Makes a deep copy of this StationElevation Profile, with duplicate points removed.
        /// </summary>
        /// <param name="minDXDY">The minimum change in station or elevation from the last kept point for a point to be kept.</param>
        public StationElevationProfile CloneDedupe(double minDXDY = 1E-6)
        {
            var newProfile = new StationElevationProfile(Count);
            // Starting at double.MinValue lets the first point pass the test below.
            var lastX = Double.MinValue;
            var lastY = Double.MinValue;
            for (var i = 0; i < this.Count; i++)
            {
                var x = this.Stations[i];
                var y = this.Values[i];
                // The station step is signed but the elevation step is absolute, and both are
                // measured from the last kept point, not the previous input point. With minDXDY
                // 1E-6, (0,5) followed by (5E-7,5) drops the second point. A run of such tiny
                // steps still keeps a point once their total passes the tolerance.
                if (x - lastX > minDXDY || Math.Abs(y - lastY) > minDXDY)
                {
                    newProfile.Add(x, y);
                    lastX = x;
                    lastY = y;
                }
            }
            return newProfile;
        }

        /// <summary>
        /// Determines the cross sectional area enclosed in this stationElevation curve below some elevation.
        /// </summary>
        /// <param name="elevation">The elevation to fill to.</param>
        /// <returns>The enclosed area</returns>
        public double FillArea(double elevation)
        {
            // Stations are assumed ascending. Each segment adds the area between its line and the
            // water surface, and dry segments add nothing.
            double cellArea = 0;
            for (var i = 1; i < this.Count; i++)
            {
                var curveSegmentStart = this[i - 1];
                var curveSegmentEnd = this[i];
                // A segment with an undefined end is skipped, so a gap in the data splits the
                // section rather than being bridged.
                if (curveSegmentStart.IsUndefined() || curveSegmentEnd.IsUndefined())
                {
                    continue;
                }
                var dx = curveSegmentEnd.X - curveSegmentStart.X;
                var dyStart = elevation - curveSegmentStart.Y;
                var dyEnd = elevation - curveSegmentEnd.Y;
                if (dyStart > 0 && dyEnd > 0)
                {
                    cellArea += dx * 0.5 * (dyStart + dyEnd); //Trapezoidal Sum
                }
                //In this case only the start point is covered by water.
                //Use the triangle method.
                else if (dyStart > 0)
                {
                    // The wet part is a triangle whose width is dx scaled by dyStart over the
                    // segment's rise. With (0,0) to (10,10) and elevation 5, the width is 5 and
                    // the area is 12.5. The rise is positive here because the end is at or above
                    // the water, so there is no division by zero.
                    cellArea += dyStart * 0.5 * dx * dyStart / (curveSegmentEnd.Y - curveSegmentStart.Y);
                }
                //Only the end point is covered by water.
                else if (dyEnd > 0)
                {
                    // Mirror of the case above, with the wet triangle at the end of the segment.
                    cellArea += dyEnd * 0.5 * dx * dyEnd / (curveSegmentStart.Y - curveSegmentEnd.Y);
                }
            }
            return cellArea;
        }

        /// <summary>
        /// Finds the length of the perimeter of this stationElevation curve below elevation.
        /// </summary>
        /// <param name="elevation">The elevation to fill to.</param>
        /// <returns>Returns the Wetted perimeter of the profile</returns>
        public double WettedPerimeter(double elevation)
        {
            // Walks the same segments as FillArea and adds only the submerged length of each.
            double wettedPerimeter = 0;
            for (int i = 1; i < Count; i++)
            {
                if (this[i - 1].IsUndefined() || this[i].IsUndefined())
                {
                    continue;
                }
                var segment = new Segment(new Point(this[i - 1].X,this[i - 1].Y), new Point(this[i]. X, this[i]. Y));

                // Segments entirely at or above the water add nothing, including segments that
                // only touch it.
                if (segment.MinY >= elevation)
                    continue;

                //If a point, or both in the case of segments, are below z, add the distance. There should be no need to interpolate the x value or 
                //subtract the length inside the boundary since this portion of the segment should be linear.
                if (segment.MaxY < elevation)
                {
                    wettedPerimeter += segment.Length;
                }
                // In this case, one point is on one side of elevation, the other is on the other side. The profile shoud be are linear in this case, 
                // so subtract the length of the segment that is above the elevation line.
                else
                {
                    // One end is below the water and the other is at or above it. Only the part
                    // from the submerged end to the crossing counts: for (0,0) to (10,10) at
                    // elevation 5, the crossing is at x=5 and the added length is about 7.07.
                    var crossingX = segment.InterpolatedX(elevation);
                    if (segment.A.Y < elevation)
                    {
                        wettedPerimeter += segment.A.DistanceTo(crossingX, elevation);
                    }
                    else
                    {
                        wettedPerimeter += segment.B.DistanceTo(crossingX, elevation);
                    }
                }
            }
            return wettedPerimeter;
        }

        public StationElevationProfile MergeTakeHigher(StationElevationProfile other)
        {
            return MergeTakeHL(other, true);
        }

        public StationElevationProfile MergeTakeLower(StationElevationProfile other)
        {
            return MergeTakeHL(other, false);
        }

        /// <summary>
        /// Walks both profiles left to right in station order and builds the upper envelope
        /// (takeHigher) or the lower one, injecting crossing points where the surfaces intersect.
        /// Both profiles are assumed to have ascending stations.
        /// </summary>
        private StationElevationProfile MergeTakeHL(StationElevationProfile other, bool takeHigher)
        {
            // A profile with fewer than two points has no segment to compare against, so the other
            // profile is returned as a clone. A null or short other wins this check even when this
            // profile is also short.
            if ((other == null) || (other.Count < 2))
                return this.Clone();
            if (this.Count < 2)
                return other.Clone();

            Func<double, double, bool> swapLTGT;
            Func<Segment, Point, bool> PointOnCorrectSide;

            // The higher envelope requires a point to lie left of the opposing segment, and the
            // lower envelope requires it to lie right. swapLTGT picks the preferred of two
            // elevations or slopes in the same direction.
            if (takeHigher)
            {
                swapLTGT = delegate (double argA, double argB) { return argA > argB; };
                PointOnCorrectSide = (seg, pt) => seg.PointIsLeft(pt);
            }
            else
            {
                swapLTGT = delegate (double argA, double argB) { return argA < argB; };
                PointOnCorrectSide = (seg, pt) => seg.PointIsRight(pt);
            }

            var newPf = new StationElevationProfile();
            int thisIdx = 0, otherIdx = 0; // this and other are resepectively the index into each of those pfs that 
                                           // points to the next point that we will compare. 
            int mostRecentInjectionState; // 0 : this; 1 : other, 2: intersection; 3: common point

            // Find the intersection between the this and other series', based on the last points added that are in each series. 
            void FindInjectMRUIntersection()
            {
                // Uses the loop's current thisIdx and otherIdx whichever profile Advancer is
                // processing, so both must be at least 1. Advancer only calls this after both
                // index checks. Nothing is added when the segments do not intersect.
                Segment thisProfileSegment = new Segment(this[thisIdx - 1], this[thisIdx]);
                Segment otherProfileSegment = new Segment(other[otherIdx - 1], other[otherIdx]);
                if (!thisProfileSegment.IntersectPoint(otherProfileSegment, out var x, out var y, out _, out _)) return;
                newPf.Add(x, y);
            }

            // This method compares aProfile[aIndex] and bProfile[bIndex], assuming that they have the same x value. If not, it calls the inverted version. It 
            // also only does comparisons where the region is above the *lesser* elevation of the two so that seperate regions below both profiles are not joined.  
            // additional logic inside the Advancer function only injects points where either the the previosu point was a crossing or the segment is heading 
            // towards the injected point. aState is a flag indicating which profile the result is coming from to speed  comparisons and support logic detailed above in FindInjectMRUIntersection. 
            void Advancer(StationElevationProfile aProfile, StationElevationProfile bProfile, int aIndex, int bIndex, byte aState)
            {
                var aPoint = aProfile[aIndex];
                // Profile b has not started yet, so a's point is taken unconditionally.
                if (bIndex == 0)
                {
                    newPf.Add(aPoint);
                    mostRecentInjectionState = aState;
                    return;
                }

                var bPoint = bProfile[bIndex];
                var bPreviousPoint = bProfile[bIndex - 1];
                Segment bSegment = new Segment(bPreviousPoint, bPoint);

                // With no previous a point there is no a segment, so the point is kept only if it
                // lies on the preferred side of b's segment.
                if (aIndex == 0)
                {
                    if (PointOnCorrectSide(bSegment, aPoint))
                    {
                        newPf.Add(aPoint);
                        mostRecentInjectionState = aState;
                    }
                    return;
                }

                var prevPoint = aProfile[aIndex - 1];
                Segment aSegment = new Segment(prevPoint, aPoint);

                if (mostRecentInjectionState == aState) // We Add the profile whose point we are processing. If we add the profile point we knew to not be eligible, we'd be skipping info. 
                {
                    // Staying on the preferred side continues along a. Otherwise the crossing is
                    // injected and a's point is dropped.
                    if (PointOnCorrectSide(bSegment, aPoint))
                    {
                        newPf.Add(aPoint);
                        mostRecentInjectionState = aState;
                    }
                    else // Find it the profiles crossed and injected that crossing, or we're skipping valid information. 
                    {
                        FindInjectMRUIntersection();
                        mostRecentInjectionState = 2; // 2 for intersection
                    }
                }
                else if (mostRecentInjectionState == 2) // drop back in after an intersection based on the degree of concolutedness of the profiles. 
                {
                    // After a crossing, a is re-entered only once its point is back on the
                    // preferred side.
                    if (PointOnCorrectSide(bSegment, aPoint))
                    {
                        // If the point we are adding isn't on the proper side of B's segment, then we know there was an intersection prior to adding the point.
                        if (!PointOnCorrectSide(bSegment, prevPoint))
                            FindInjectMRUIntersection();
                        newPf.Add(aPoint);
                        mostRecentInjectionState = aState;
                        return;
                    }
                }
                else if (mostRecentInjectionState == 3) // This state occurs when we've just injected a common point.
                {
                    // After a common point neither profile is ahead, so the slopes leaving it
                    // decide. a is taken only when its slope is preferred over b's. Otherwise the
                    // state becomes 2, so a later point on the preferred side can re-enter.
                    var prevSlope = aSegment.Slope;
                    var currSlope = bSegment.Slope;
                    if (swapLTGT(prevSlope, currSlope))
                    {
                        newPf.Add(aPoint);
                        mostRecentInjectionState = aState;
                    }
                    else
                    {
                        mostRecentInjectionState = 2;
                    }
                    return;
                }
                else // Our most recently added point was actually on the opposite profile. Solve in the same way as an intersection.
                {
                    // The last point came from b. If a is now on the preferred side the profiles
                    // crossed, so the crossing is added before a's point.
                    if (PointOnCorrectSide(bSegment, aPoint))
                    {
                        FindInjectMRUIntersection();
                        newPf.Add(aPoint);
                        mostRecentInjectionState = aState;
                    }
                }
            }

            // Seed the PF with the first point of one of the two profiles. If they start at the same place, make sure to seed that point and advance both profiles
            // by one point. If they start at the same place, we have a chance of checking for intersecting lines. 
            if (MinStation == other.MinStation)
            {
                // Equal first points are seeded once as a common point (state 3). Otherwise the
                // preferred first elevation seeds. Both indices advance either way.
                if (Values.First() == other.Values.First())
                {
                    newPf.Add(Stations.First(), Values.First());
                    mostRecentInjectionState = 3;
                }
                else if (swapLTGT(Values.First(), other.Values.First()))
                {
                    newPf.Add(this[0]);
                    mostRecentInjectionState = 0;
                }
                else
                {
                    newPf.Add(other[0]);
                    mostRecentInjectionState = 1;
                }
                thisIdx++;
                otherIdx++;
            }
            else if (MinStation < other.MinStation)
            {
                // The profile that starts further left seeds alone, since the other has nothing to
                // compare at that station.
                newPf.Add(this[0]);
                mostRecentInjectionState = 0;
                thisIdx++;
            }
            else
            {
                newPf.Add(other[0]);
                mostRecentInjectionState = 1;
                otherIdx++;
            }

            while (true)
            {
                // Once one profile is exhausted, the rest of the other is appended without
                // comparison, as there is nothing left to compare against.
                if (thisIdx >= this.Count)
                {
                    other.GetRange(otherIdx, other.Count - otherIdx, out var remainingStationsO, out var remainingDoubleO);
                    newPf.AddRange(remainingStationsO, remainingDoubleO);
                    break;
                }

                if (otherIdx >= other.Count)
                {
                    this.GetRange(thisIdx, this.Count - thisIdx, out var remainingStationsT, out var remainingDoubleT);
                    newPf.AddRange(remainingStationsT, remainingDoubleT);
                    break;
                }

                var thisP = this[thisIdx];
                var otherP = other[otherIdx];

                if (thisP.X == otherP.X)
                {
                    // A shared point is added once, and the slope test for state 3 decides the
                    // next step.
                    if (thisP.Y == otherP.Y)
                    {
                        mostRecentInjectionState = 3; // indicates an intersecting point
                        newPf.Add(thisP);
                    }
                    else if (swapLTGT(thisP.Y, otherP.Y))
                    {
                        Advancer(this, other, thisIdx, otherIdx, 0);
                    }
                    else
                    {
                        Advancer(other, this, otherIdx, thisIdx, 1); // less now, but more later. 
                    }
                    thisIdx++;
                    otherIdx++;
                }
                else if (thisP.X < otherP.X)
                {
                    Advancer(this, other, thisIdx, otherIdx, 0);
                    thisIdx++;
                }
                else
                {
                    Advancer(other, this, otherIdx, thisIdx, 1);
                    otherIdx++;
                }
            }
            return newPf;
        }

        /// <summary>
        /// Method that combines two Station elevation profiles via overwriting existing elements if new ones exist and supports disjoint profiles. 
        /// Unlike the ICancellableCurve version of this algorithm, the This and Other profiles do not need to touch, in this version.
        /// </summary>
        /// <param name="other">The object to merge with</param>
        /// <param name="injectVerticalWall">If true, and there is a gap between this and other, add a vertical line at the gap boundary</param>
        public StationElevationProfile MergeReplaceWith(StationElevationProfile other, bool injectVerticalWall)
        {
            //Handle null and trivial objects on entry. In this case, compared stations must have at least two points each, otherwise an error 
            //will be returned for this profile. 
            if (other == null)
            {
                throw new ArgumentNullException("other");
            }
            // A profile with fewer than two points leaves the other unchanged. Only a null other
            // throws.
            if (other.Count < 2) return Clone();
            if (this.Count < 2) return other.Clone();

            //Make total copy to return. Later we'll adjust/merge this stationElevation and the other
            var newProfile = new StationElevationProfile();
            // The station range of other, sMin to sMax, replaces whatever this profile has inside
            // it.
            var sMin = other.Stations[0];
            var sMax = other.Stations.Last();
            var thisSMin = Stations[0];
            var thisSMax = Stations.Last();

            //Check if the two pf's are one is disjoint from another. First, check if 'A' is disjoint with 'B' on the low side.
            if (sMin > thisSMax)
            {
                //Our result is the composition of these two profiles without any shared points.
                newProfile.AddRange(this);
                newProfile.AddRange(other);
                return newProfile;
            }
            //Check if the two pfs touch on the low side
            if (sMin == thisSMax)
            {
                // When the ranges touch at one station, the wall keeps both end points at that
                // station, giving a vertical step between the two elevations. Without the wall,
                // this profile's last point is dropped and other's first point stands alone.
                if (injectVerticalWall)
                {
                    //In this case, our result is the concatenated profiles, with only one common point (eg they share an end point and touch)
                    newProfile.AddRange(this);
                    newProfile.AddRange(other);
                }
                //Our result is the concatenation of these two profiles, with the second point of b added but not the first (eg they share an end point and touch)
                else
                {
                    newProfile.AddRange(this, 0, Count - 1);
                    newProfile.AddRange(other);
                }
                return newProfile;
            }

            //Check if the two profiles are the other way around (eg 'A' is first, then disjoint from 'B' and 'B' comes afterward).
            if (sMax < thisSMin)
            {
                //Our result is the composition of these two profiles without any shared points.
                newProfile.AddRange(other);
                newProfile.AddRange(this);
                return newProfile;
            }
            //Check if the two pfs touch on the low side (eg 'b' is the first profile, then touches 'A')
            if (sMax == thisSMin)
            {
                // Mirror of the touching case with other first: without the wall, other's last
                // point is dropped.
                if (injectVerticalWall)
                {
                    //In this case, our result is the concatenated profiles, with only one common point (eg they share an end point and touch)
                    newProfile.AddRange(other);
                    newProfile.AddRange(this);
                }
                else
                {
                    //Our result is the concatenation of these two profiles, with the second point of A added but not the first (eg they share an end point and touch)
                    newProfile.AddRange(other, 0, other.Count - 1);
                    newProfile.AddRange(this);
                }
                return newProfile;
            }

            // Now we treat profiles that overlap and hang over each other, inserting the points in the other profiles.
            //Walk thru the points till we reach the minimum point of other. Add all our own points until then.
            int i = 0;
            double n;
            // Copies this profile's points left of sMin. A point exactly at sMin is kept only when
            // building a wall. i is left at the first uncopied point and is reused below.
            for (; i < Count; i++)
            {
                n = Stations[i];
                if (n < sMin)
                {
                    newProfile.Add(this[i]);
                    continue;
                }
                if (n == sMin && injectVerticalWall)
                {
                    newProfile.Add(this[i]);
                    continue;
                }
                break; //We've found a station greater than, or possibly equal to, the minimum station of the other station elevation profile.
            }

            // Inject a point in our Pf at the Trimmed min extent if ours didn't have one. 
            if ((i == 0 || Stations[i - 1] != sMin) && injectVerticalWall)
            {
                // With a wall and no point exactly at sMin, this profile is sampled there so the
                // wall drops from this surface to other's first point. For stations 0, 10, 20 and
                // sMin 5, the result starts (0,y0), then (5,Sample(5)), then other's points. When
                // i is 0, sMin lies outside this profile and Sample follows ExtrapolationBehavior.
                var newy = Sample(sMin);
                newProfile.Add(sMin, newy);
            }

            //Insert all of the other elements into the profile data.
            newProfile.AddRange(other.Stations, other.Values);

            //If other's max point is greater than ours, then nothing will be added at the end. Return as our point completes the composition. 
            if (sMax > thisSMax)
            {
                // other reaches past this profile's end, so none of this profile remains.
                return newProfile;
            }

            //In this case, the "other" elements terminated exactly where we did in terms of station.  Finish out w/ our remaining elements. 
            if (sMax == thisSMax)
            {
                // This profile's last elevation is repeated at the shared end station, closing the
                // step from other's last point.
                if (injectVerticalWall)
                {
                    newProfile.Add(thisSMax, Values.Last());
                }
                return newProfile;
            }

            //In this case, the "other" sation elevation had a lesser max station than "this". We continue to add "this" elements that are greater than other max station. 
            for (; i < Count; i++)
            {
                // Skips the points covered by other, stopping at the first station at or past
                // sMax.
                n = Stations[i];
                if (n >= sMax)
                {
                    // A wall point is sampled at sMax only when the previous point is not already
                    // there.
                    if (i == 0 || Stations[i - 1] == sMax || !injectVerticalWall)
                    {
                        break;
                    }
                    var newy = Sample(sMax);
                    newProfile.Add(sMax, newy);
                    break;
                }
            }
            // Everything from the first point at or past sMax is appended unchanged, so a point
            // exactly at sMax follows other's last point at the same station.
            while (i < Count)
            {
                newProfile.Add(Stations[i], Values[i]);
                i++;
            }
            return newProfile;
        }

        /// <summary>
        /// Combines this profile with other by adding the elevations of both profiles, interpolating where their stations differ.
        /// </summary>
        /// <param name="other">The profile to add to this one.</param>
        /// <param name="dupeTolerance">The station offset used when injecting points at the bounds of other.</param>
        public StationElevationProfile MergeAdd(StationElevationProfile other, double dupeTolerance = 0.01)
        {
            // Adding an empty or single-point other changes nothing, so a clone is returned. A
            // short this profile returns null instead.
            if ((other == null) || (other.Count < 2)) return Clone();
            if (Count < 2) return null;

            var newPf = new StationElevationProfile();

            //Add all points we have till we hit other's start. 
            var k = 0;
            var j = 0;
            // Points left of other's first station are copied unchanged, since other adds nothing
            // there.
            for (; k < Count && this.Stations[k] < other.Stations[0]; k++)
            {
                newPf.Add(this[k]);
            }

            for (; k < Count;)
            {
                var thisPoint = this[k];
                //If other is shorter than this profile, that's okay because I integrate this below.
                if (j == other.Count)
                {
                    var last = other[j - 1];
                    if (last.X + dupeTolerance < thisPoint.X)
                    {
                        if (k != 0)
                        {
                            var dupx = last.X + dupeTolerance;
                            newPf.Add(new Point(dupx, Query(dupx)));
                        }
                    }
                    for (int i = k; i <= Count - 1; i++)
                    {
                        newPf.Add(this[i]);
                    }
                    break;
                }

                var otherPoint = other[j];
                if (thisPoint.X == otherPoint.X)
                {
                    // When entering other's range, this profile's unsummed elevation is repeated
                    // just before the station, so the rise onto the summed surface is nearly
                    // vertical. The offset is the smaller of dupeTolerance and half the gap: with
                    // the previous station at 9.99, the current at 10 and tolerance 0.01, it is
                    // 0.005, so the point sits at 9.995 and never passes the previous point.
                    if (j == 0 && (k != 0))
                    {
                        var dupSearchDistance = Math.Min(dupeTolerance, (thisPoint.X - this[k - 1].X) / 2);
                        newPf.Add(new Point(thisPoint.X - dupSearchDistance, thisPoint.Y));
                    }
                    newPf.Add(new Point(thisPoint.X, thisPoint.Y + otherPoint.Y));
                    k++;
                    j++;
                }
                else if (thisPoint.X < otherPoint.X)
                {
                    // A station inside other's range gets other's interpolated elevation added.
                    // Outside that range the point is kept as is.
                    var qy = other.Query(thisPoint.X, out var before, out var after);
                    if (before || after)
                    {
                        newPf.Add(thisPoint);
                    }
                    else
                    {
                        newPf.Add(new Point(thisPoint.X, thisPoint.Y + qy));
                    }
                    k++;
                }
                else
                {
                    // Same near-vertical step as above, placed relative to this profile's current
                    // point.
                    if (j == 0 && (k != 0))
                    {
                        var dupSearchDistance = Math.Min(dupeTolerance, (thisPoint.X - this[k - 1].X) / 2);
                        newPf.Add(new Point(thisPoint.X - dupSearchDistance, thisPoint.Y));
                    }
                    // A station of other between this profile's points is summed with this
                    // profile's interpolated elevation. Outside this profile's range it is
                    // dropped.
                    var thisy = Query(otherPoint.X, out var before, out var after);
                    if (!before && !after) // Add to the new profile. Otherwise the y-value is before the start of the table or after the end of the table.
                    {
                        newPf.Add(new Point(otherPoint.X, otherPoint.Y + thisy));
                    }
                    j++;
                }
            }
            return newPf;
        }

        /// <summary>
        /// Examines this profile and samples all of the data using invalidDeltaX to determine if any points are invalid.
        /// </summary>
        /// <param name="invalidDeltaX">The minimum allowable nonzero value for dx between any two points in this profile.</param>
        /// <returns>true if all data on A is valid, false if there are any duplicate points in the table or any points with NaN</returns>
        public bool ValidateData(double invalidDeltaX = 0)
        {
            if (Count == 0) return true;
            var prevx = double.MinValue;
            for (int i = 0; i <= Count - 1; i++)
            {
                var curr = this[i];
                if (double.IsNaN(curr.X) || Double.IsNaN(curr.Y)) return false;
                // Stations must rise by more than invalidDeltaX, which with the default 0 means
                // strictly ascending. With invalidDeltaX 0.1, stations 0 and 0.05 fail.
                if (curr.X <= prevx + invalidDeltaX)
                {
                    return (false);
                }
                prevx = curr.X;
            }
            return true;
        }

        /// <summary>
        /// Thins the deduplicated profile to at most maxPoints by repeatedly removing the point
        /// whose triangle with its two neighbours has the least area. forceKeepPointIndexes are
        /// positions after deduplication, not in this profile.
        /// </summary>
        public StationElevationProfile FilterByArea(int maxPoints, double minDXDY = 1E-6, List<int> forceKeepPointIndexes = null)
        {
            if (forceKeepPointIndexes == null)
            {
                forceKeepPointIndexes = new List<int>();
            }
            var newProfile = CloneDedupe(minDXDY);
            List<double> triangleareas = new List<double>();
            for (int i = 0; i < newProfile.Count; i++)
            {
                // End points and forced points get double.MaxValue, so they are never the minimum
                // while any other point remains.
                var area = newProfile.GetTriangleArea(i, forceKeepPointIndexes);
                triangleareas.Add(area);
            }
            while (newProfile.Count > maxPoints)
            {
                int minidx = 0;
                // The strict comparison picks the lowest index among equal areas.
                for (int i = 1; i < newProfile.Count; i++)
                {
                    if (triangleareas[i] < triangleareas[minidx])
                    {
                        minidx = i;
                    }
                }
                if (triangleareas[minidx] == double.MaxValue)
                {
                    break;
                }
                newProfile.Remove(minidx);
                triangleareas.RemoveAt(minidx);
                // Only the two neighbours' areas change. Recomputing ignores the keep list and the
                // indices have shifted, so the MaxValue test is what keeps end and forced points
                // protected.
                if (triangleareas[minidx - 1] < double.MaxValue)
                {
                    triangleareas[minidx - 1] = newProfile.GetTriangleArea(minidx - 1);
                }
                if (triangleareas[minidx] < double.MaxValue)
                {
                    triangleareas[minidx] = newProfile.GetTriangleArea(minidx);
                }
            }
            return newProfile;
        }

        private double GetTriangleArea(int idx, List<int> keepPoints = null)
        {
            if (idx == 0 || idx == Count - 1)
                return double.MaxValue;
            if (keepPoints != null && keepPoints.Contains(idx))
                return double.MaxValue;
            var pointa = this[idx - 1];
            var pointb = this[idx];
            var pointc = this[idx + 1];
            // Half the magnitude is the area of the triangle through the three points. Collinear
            // points give zero and are removed first.
            var dir = Vector.CrossProduct(pointa, pointb, pointc);
            return Math.Abs(dir / 2.0);
        }

        /// <summary>
        /// Modifies all of the points in this profile by rounding their x and y values. 
        /// </summary>
        /// <param name="xDP">The number of decimal places for the x values.</param>
        /// <param name="yDP">The number of decimal places for the y values.</param>
        /// <returns>This profile.</returns>
        public StationElevationProfile RoundData(int xDP, int yDP)
        {
            for (int i = 0; i < Count; i++)
            {
                var a = this[i];
                // Changes this profile in place. Math.Round rounds midpoints to even by default,
                // so 2.5 rounded to 0 places gives 2.
                this[i] = new Point(Math.Round(a.X, xDP), Math.Round(a.Y, yDP));
            }
            return this;
        }

        public void Add(Point pt) => Add(pt.X, pt.Y);

        /// <summary>
        /// The slope of the Station/Elevation from point n - 1 to point n.
        /// </summary>
        /// <param name="idx">The point index we use to compute the slope.</param>
        /// <returns>The slope of the two points.</returns>
        public double Slope(int idx)
        {
            // idx must be at least 1. Equal stations give infinity or NaN rather than throwing.
            return (Values[idx] - Values[idx - 1]) / (Stations[idx] - Stations[idx - 1]);
        }

        /// <summary>
        /// The inverse slope (change in station over change in elevation) of the Station/Elevation from point n - 1 to point n.
        /// </summary>
        /// <param name="idx">The point index we use to compute the inverse slope.</param>
        /// <returns>The inverse slope of the two points.</returns>
        public double InverseSlope(int idx)
        {
            // idx must be at least 1. Equal elevations give infinity or NaN rather than throwing.
            return (Stations[idx] - Stations[idx - 1]) / (Values[idx] - Values[idx - 1]);
        }

        /// <summary>
        /// Sample the element value at the point or segment that covers a given station.
        /// </summary>
        /// <param name="xVal">The station to query.</param>
        /// <returns>The interpolated elevation.</returns>
        public double Query(double xVal)
        {
            return Query(xVal, out var _, out var _);
        }


        /// <summary>
        /// Linear scan for the first station strictly greater than xVal, so each query costs time
        /// proportional to Count and assumes ascending stations.
        /// </summary>
        public double Query(double xVal, out bool beforeStart, out bool exceededFinal)
        {
            exceededFinal = false;
            beforeStart = false;
            for (int i = 0; i < this.Count; i++)
            {
                var pt = this[i];
                // An exact match at station i is reached at i+1 with zero offset, which returns
                // point i's elevation. For (0,0) and (10,20), xVal 5 gives 10.
                if (xVal < pt.X)
                {
                    if (i == 0)
                    {
                        beforeStart = true;
                        return pt.Y;
                    }
                    var p01 = this[i - 1];
                    var seg = new Segment(pt, p01);
                    var b = seg.Slope;
                    var m = xVal - p01.X;
                    return p01.Y + b * m;
                }
            }
            // Reached at or past the last station, so a query exactly at the last station also
            // sets exceededFinal.
            exceededFinal = true;
            return this.Values.Last();
        }

        /// <summary>
        /// Returns the value at a given x-value with linear extrapolation beyond the last station.
        /// </summary>
        /// <param name="xInput">The station to query.</param>
        /// <param name="extrapolationFactor">The slope applied beyond the last station.</param>
        public double QueryWithLinearExtrapolation(double xInput, double extrapolationFactor)
        {
            var yResult = Query(xInput, out var beforeStart, out var exceededFinal); // Query function gets the usable parts. 
            if (beforeStart)
                throw new NotSupportedException("Extrapolation before the first station is not supported.");
            if (exceededFinal)
            {
                var maxX = Stations.Last();
                var extrapolatedLength = xInput - maxX;
                // Extends the last elevation by extrapolationFactor per unit of station. With the
                // last station at 100, elevation 50, factor 0.02 and query 150, the result is 51.
                yResult += (extrapolatedLength * extrapolationFactor);
            }
            return yResult;
        }


        /// <summary>
        /// Sample at a discrete station along the Station/Elevation curve.
        /// </summary>
        /// <param name="station">The station to sample the curve</param>
        /// <returns>The elevation of the curve at the given station.</returns>
        /// <exception cref="ArgumentException">May throw exception if station is unbounded by profile and no extrapolation behavior is set.</exception>
        public override double Sample(double station)
        {
            //Search for an exact match 
            int result = Utility.MathHelpers.BinarySearch(Stations, station);
            if (result >= 0)
            {
                //A non-negative {result} is the station at which the curve matches the given station.
                return this.Values[result];
            }

            //Otherwise, we must interpolate using the leftward point by the current 
            result = ~result;// # Bitwise not yields the 'index of the nearest greater point'

            //Handle the easy case below floor. 
            if (result == 0 || result == Count)
            {
                // Past the last station the index is clamped to the last point, so the cases below
                // start from the end point.
                if (result == Count) result = Count - 1;

                // The enum's default value returns 0 before the switch, whichever member that is.
                if (ExtrapolationBehavior == default(ExtrapolationBehavior))
                    return 0.0;

                switch (ExtrapolationBehavior)
                {
                    case ExtrapolationBehavior.ReturnZero:
                        return 0.0;
                    case ExtrapolationBehavior.NearestValue:
                        return this.Values[result];
                    case ExtrapolationBehavior.ExtrapolateNearestSegment:
                        if (Count < 2) return Values[result];
                        var segStart = result == 0 ? 0 : Count - 2;
                        return Values[segStart] + Slope(segStart + 1) * (station - Stations[segStart]);
                    case ExtrapolationBehavior.ThrowException:
                        throw new ArgumentException("Station was out of range.");
                }
                throw new NotSupportedException("Unsupported extrapolation behavior.");
            }

            //Otherwise, we furnish an interpolation
            var pt2 = this[result];
            var pt1 = this[result - 1];
            // Interpolates between the bracketing points. For (0,0) and (10,20), station 5 gives
            // 10.
            var segment = new Segment(pt2, pt1);
            var slope = segment.Slope;
            var deltaX = station - pt1.X;
            return pt1.Y + slope * deltaX;
        }
    }
}
