/*
 * Builds a table of hydraulic properties (water area, top width, wetted perimeter and area
 * centroid x) at a set of water-surface elevations over a cross-section polyline, then thins the
 * table for interpolation. The constructor picks sample elevations from the vertex elevations and
 * sums each segment's wetted share at every elevation into GeomProp. When kTolRatio is positive,
 * it refines and filters that table by Manning conveyance into HydrProp. It bisects intervals
 * where conveyance interpolates poorly, drops entries that add no conveyance beyond a
 * vertical-wall projection, and finishes with a Douglas-Peucker pass on conveyance against
 * elevation.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility;

namespace Geospatial.PairedData;

public class HydraulicProfile
{
    /// <summary>
    /// Unfiltered properties, one entry per sample elevation in ascending order.
    /// </summary>
    public HydraulicProperties[] GeomProp;
    /// <summary>
    /// Thinned table; it is the same array as GeomProp when the profile is flat or thinning is
    /// disabled.
    /// </summary>
    public HydraulicProperties[] HydrProp;
    /// <summary>
    /// Manning n is used only to compare conveyances. It divides every conveyance and projection
    /// alike, so the comparisons and tolerance ratios come out the same for any positive n.
    /// </summary>
    public double AssumedNValueForConveyance = 0.03;

    /// <summary>
    /// areaElevFilterTol is the smallest elevation gap kept between samples and bisection steps.
    /// kTolRatio is the allowed relative conveyance error. laminarDepth is an optional thin layer
    /// above the lowest point that gets its own sample.
    /// </summary>
    public HydraulicProfile(ProfileBuilder profile, double areaElevFilterTol, double kTolRatio, double laminarDepth)
    {
        int npt = profile.PointCount;
        double minElev = profile.Y.Min();
        double maxElev = profile.Y.Max();
        double depthRange = maxElev - minElev;
        double topWidth = profile.X[npt - 1] - profile.X[0];

        // A profile with no relief gets a zero-area entry at its elevation. When laminarDepth is
        // nonzero it also gets a rectangular layer that deep, whose width and wetted perimeter are
        // both the full horizontal span.
        if (depthRange <= 0.0)
        {
            if (laminarDepth == 0.0)
            {
                HydrProp = new HydraulicProperties[1];
                HydrProp[0] = new HydraulicProperties(minElev, 0.0, topWidth, topWidth, topWidth * 0.5);
            }
            else
            {
                HydrProp = new HydraulicProperties[2];
                HydrProp[0] = new HydraulicProperties(minElev, 0.0, topWidth, topWidth, topWidth * 0.5);
                HydrProp[1] = new HydraulicProperties(minElev + laminarDepth, laminarDepth * topWidth, topWidth, topWidth, topWidth * 0.5);
            }
            GeomProp = HydrProp;
            return;
        }

        double[] elevations = ComputeSampleElevations(profile, minElev, laminarDepth, areaElevFilterTol);
        GeomProp = ComputeProfileHydraulicProperties(profile, elevations);

        // A non-positive or NaN ratio disables thinning.
        if (kTolRatio <= 0.0 || Double.IsNaN(kTolRatio))
        {
            HydrProp = GeomProp;
            return;
        }

        // trialHP takes GeomProp in order, plus bisected midpoints where conveyance interpolates
        // poorly. The laminar pair is copied as is, so the interval between them is never
        // subdivided.
        var trialHP = new List<HydraulicProperties>();
        trialHP.Add(GeomProp[0]);
        if (laminarDepth > 0.0)
        {
            trialHP.Add(GeomProp[1]);
            for (int i = 2; i < GeomProp.Length; i++)
            {
                EnsureHPInterpolationTolerance(areaElevFilterTol, kTolRatio, GeomProp[i - 1], GeomProp[i], trialHP);
            }
        }
        else
        {
            for (int i = 1; i < GeomProp.Length; i++)
            {
                EnsureHPInterpolationTolerance(areaElevFilterTol, kTolRatio, GeomProp[i - 1], GeomProp[i], trialHP);
            }
        }
        // A trial entry is kept only when its conveyance beats what the last kept entry would give
        // with vertical walls raised to that elevation. If the trial entry just before it was
        // skipped, up to eight bisections between those two trial entries place an extra entry
        // near the crossing. Bisection stops once the interval is narrower than areaElevFilterTol.
        var keepHP = new List<HydraulicProperties>();
        keepHP.Add(trialHP[0]);
        for (int i = 1; i < trialHP.Count; i++)
        {
            HydraulicProperties nextHP = trialHP[i];
            HydraulicProperties last = keepHP[^1];
            if (nextHP.Conveyance(AssumedNValueForConveyance) > last.ProjectedConveyance(nextHP.Elevation, AssumedNValueForConveyance))
            {
                if (last.Elevation != trialHP[i - 1].Elevation)
                {
                    var minHP = trialHP[i - 1];
                    var maxHP = trialHP[i];
                    var midHP = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal);
                    for (int j = 1; j <= 8; j++)
                    {
                        if (maxHP.Elevation - minHP.Elevation < areaElevFilterTol)
                            break;
                        if (midHP.Conveyance(AssumedNValueForConveyance) < last.ProjectedConveyance(midHP.Elevation, AssumedNValueForConveyance))
                            minHP = midHP;
                        else
                            maxHP = midHP;
                        midHP = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal);
                    }

                    keepHP.Add(midHP);
                }
                keepHP.Add(nextHP);
            }
        }
        FilterOnConveyance(kTolRatio, keepHP);
        // If the top trial entries were dropped, the top trial entry is raised one unit at a time,
        // adding the full span's width in area each step with its width and perimeter unchanged.
        // This continues until its conveyance beats the projection from the last kept entry, and
        // that crossing is then bisected the same way.
        if (keepHP.Last().TopWidth < trialHP.Last().TopWidth)
        {
            double dz = 1.0;
            double da = dz * topWidth;
            HydraulicProperties lastHP = trialHP.Last();
            HydraulicProperties lastLastHP;
            do
            {
                lastLastHP = lastHP;
                lastHP.Elevation = lastHP.Elevation + dz;
                lastHP.Area = lastHP.Area + da;
            } while (!(lastHP.Conveyance(AssumedNValueForConveyance) > keepHP.Last().ProjectedConveyance(lastHP.Elevation, AssumedNValueForConveyance)));

            var minHP = lastLastHP;
            var maxHP = lastHP;
            var midHP = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal);
            for (int j = 1; j <= 8; j++)
            {
                if (maxHP.Elevation - minHP.Elevation < areaElevFilterTol)
                    break;
                if (midHP.Conveyance(AssumedNValueForConveyance) < keepHP.Last().ProjectedConveyance(midHP.Elevation, AssumedNValueForConveyance))
                    minHP = midHP;
                else
                    maxHP = midHP;
                midHP = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal);
            }
            keepHP.Add(midHP);
        }

        HydrProp = keepHP.ToArray();
    }

    /// <summary>
    /// Collects the minimum, the laminar level and every vertex elevation at or above it; a vertex
    /// within elevTol of the previous one becomes the higher of the two plus elevTol. After
    /// sorting, values too close to the last kept one are dropped, and a value elevTol above the
    /// top is appended if the top was dropped. Example: Y = {10, 12, 12.005, 15}, elevTol 0.01, no
    /// laminar depth gives candidates 10, 10, 12, 12.015, 15, which reduce to {10, 12, 12.015, 15}.
    /// </summary>
    private double[] ComputeSampleElevations(ProfileBuilder profile, double minElev, double laminarDepth, double elevTol)
    {
        var ys = new List<double>();
        ys.Add(minElev);
        if (laminarDepth > 0.0)
        {
            ys.Add(minElev + laminarDepth);
        }
        for (int i = 0; i < profile.PointCount; i++)
        {
            if (!(laminarDepth > 0.0 & profile.Y[i] < (minElev + laminarDepth)))
            {
                if (i > 0 && Math.Abs(profile.Y[i] - profile.Y[i - 1]) <= elevTol)
                {
                    ys.Add(Math.Max(profile.Y[i], profile.Y[i - 1]) + elevTol);
                }
                else
                {
                    ys.Add(profile.Y[i]);
                }
            }
        }
        ys.Sort();
        var delYs = new List<double>(ys.Count);
        delYs.Add(ys.First());
        // Slightly under elevTol, so a value exactly elevTol above the last kept one is still
        // kept.
        double del = elevTol * 0.99999;
        for (int i = 1; i < ys.Count; i++)
        {
            if (ys[i] > (delYs.Last() + del))
            {
                delYs.Add(ys[i]);
            }
        }
        
        if (delYs.Last() < ys.Last())
        {
            delYs.Add(ys.Last() + elevTol);
        }

        return delYs.ToArray();
    }

    /// <summary>
    /// For each sample elevation, adds up every segment's water area, surface width, wetted length
    /// and first moment of area about x = 0. The moments are divided by area at the end to give the
    /// centroid x.
    /// </summary>
    private HydraulicProperties[] ComputeProfileHydraulicProperties(ProfileBuilder profile, double[] elevations)
    {
        var result = new HydraulicProperties[elevations.Length];
        for (int i = 0; i < elevations.Length; i++)
        {
            result[i].Elevation = elevations[i];
        }

        for (int i = 1; i < profile.PointCount; i++)
        {
            var p1 = new Point(profile.X[i - 1], profile.Y[i - 1]);
            var p2 = new Point(profile.X[i], profile.Y[i]);
            var xmin = p1.X;
            var xmax = p2.X;
            var dx = xmax - xmin;
            var xMid = xmin + dx * 0.5;

            // A level segment adds a rectangle whose depth is the target minus the segment
            // elevation. At the lowest sample it still adds its width and perimeter with zero
            // area, so a flat bottom starts with nonzero width.
            if (p1.Y == p2.Y)
            {
                var elevation = p1.Y;
                for (int j = 0; j < result.Length; j++)
                {
                    double targetElevation = result[j].Elevation;
                    if (targetElevation >= elevation)
                    {
                        if (targetElevation > elevation | j == 0) // make sure any v profile intersections give full area, second point is ignored when max elev of profile
                        {
                            var area = (targetElevation - elevation) * dx;
                            var cx = area * xMid;
                            result[j].Area += area;
                            result[j].TopWidth += dx;
                            result[j].WettedPerimeter += dx;
                            result[j].CentroidX += cx;
                        }
                    }
                }
            }
            else
            {
                // rV is true when the segment rises left to right, which puts the wetted triangle
                // against xmin; otherwise it sits against xmax.
                double ymin;
                double ymax;
                bool rV;
                if (p1.Y < p2.Y)
                {
                    ymin = p1.Y;
                    ymax = p2.Y;
                    rV = true;
                }
                else
                {
                    ymin = p2.Y;
                    ymax = p1.Y;
                    rV = false;
                }
                double segL = p1.DistanceTo(p2);
                double yDelta = ymax - ymin;
                double partArea0 = dx * (ymax - ymin) * 0.5;
                for (int j = 0; j < result.Length; j++)
                {
                    double targetElevation = result[j].Elevation;
                    if (targetElevation <= ymin)
                        continue;
                    else if (targetElevation >= ymax)
                    {
                        // Fully submerged: the triangle below ymax plus the rectangle above it.
                        // Example: p1 (0,0), p2 (4,2) and target 3 give 4 + 4 = 8 area, with the
                        // triangle centroid at x = 4/3.
                        double partArea1 = (targetElevation - ymax) * dx;
                        result[j].Area += partArea0 + partArea1;
                        result[j].TopWidth += dx;
                        result[j].WettedPerimeter += segL;
                        if (rV)
                        {
                            result[j].CentroidX += partArea1 * xMid + partArea0 * (xmin + dx / 3.0);
                        }
                        else
                        {
                            result[j].CentroidX += partArea1 * xMid + partArea0 * (xmax - dx / 3.0);
                        }
                    }
                    else
                    {
                        // Partly submerged: the wetted triangle is scaled by the filled fraction
                        // of the rise. With p1 (0,0), p2 (4,2) and target 1, that fraction is 0.5,
                        // giving width 2, area 1, half the segment length as perimeter and
                        // centroid x = 2/3.
                        double dyFill = targetElevation - ymin;
                        double areaGain = dyFill / yDelta;
                        double dxFill = dx * (areaGain);
                        double wpFill = areaGain * segL;
                        double partArea1 = dxFill * dyFill * 0.5;
                        result[j].Area += partArea1;
                        result[j].TopWidth += dxFill;
                        result[j].WettedPerimeter += wpFill;
                        if (rV)
                        {
                            result[j].CentroidX += partArea1 * (xmin + dxFill / 3.0);
                        }
                        else
                        {
                            result[j].CentroidX += partArea1 * (xmax - dxFill / 3.0);
                        }
                    }
                }
            }
        }

        // Walks down from the top, so each zero-area entry takes the centroid of the nearest
        // higher entry with area; xCenter stays 0 if none above has area.
        double xCenter = 0.0;
        for (int i = result.Length - 1; i >= 0; i += -1)
        {
            if (result[i].Area > 0.0)
            {
                result[i].CentroidX = result[i].CentroidX / result[i].Area;
                xCenter = result[i].CentroidX;
            }
            else
            {
                result[i].CentroidX = xCenter;
            }
        }

        return result;
    }

    /// <summary>
    /// Appends maxHP to hydrProp. First it recurses on the lower half [minHP, midpoint] while
    /// conveyance rises across a gap wider than elevTol and the midpoint's conveyance strays from
    /// the ends' average by more than kTolRatio. Entries therefore arrive in ascending elevation,
    /// and only lower halves are subdivided.
    /// </summary>
    private void EnsureHPInterpolationTolerance(double elevTol, double kTolRatio, HydraulicProperties minHP, HydraulicProperties maxHP, List<HydraulicProperties> hydrProp)
    {
        double minK = minHP.Conveyance(AssumedNValueForConveyance);
        double maxK = maxHP.Conveyance(AssumedNValueForConveyance);
        double dy = maxHP.Elevation - minHP.Elevation;
        if (minK < maxK & dy > elevTol)
        {
            double targetK = (minK + maxK) * 0.5;
            HydraulicProperties midHP = minHP.MidPoint(maxHP, HydraulicProperties.AreaInterpolation.Trapazoidal);
            if (ConveyanceTolRatio(targetK, midHP.Conveyance(AssumedNValueForConveyance)) > kTolRatio)
                EnsureHPInterpolationTolerance(elevTol, kTolRatio, minHP, midHP, hydrProp);
        }

        hydrProp.Add(maxHP);
    }

    private double ConveyanceTolRatio(double basek, double compareK)
    {
        // Relative difference against basek; for example, 100 against 97 gives 0.03, and a zero
        // basek yields infinity or NaN.
        return Math.Abs(basek - compareK) / basek;
    }

    /// <summary>
    /// Runs Douglas-Peucker on HPs with both ends always kept. Kept entries are then shifted to the
    /// front in their original order before the list is trimmed.
    /// </summary>
    private void FilterOnConveyance(double KTolRatio, List<HydraulicProperties> HPs)
    {
        var keeps = new List<int>(HPs.Count);
        int first = 0;
        int last = HPs.Count - 1;
        keeps.Add(first);
        keeps.Add(last);
        FilterDouglasPeuckerRamer(first, last, KTolRatio, HPs, keeps);
        
        if (keeps.Count != HPs.Count) //if no removal of points, save an iteration
        {
            var keepFlag = new bool[HPs.Count];
            foreach (var i in keeps)
            {
                keepFlag[i] = true;
            }
            int removedCount = 0;
            for (int i = 0; i < HPs.Count; i++)
            {
                if (keepFlag[i])
                {
                    if (removedCount > 0)
                    {
                        HPs[i - removedCount] = HPs[i];
                    }

                    continue;
                }
                else
                    removedCount += 1;
            }

            HPs.RemoveRange(HPs.Count - removedCount - 1, removedCount);
        }
    }

    /// <summary>
    /// Finds the interior entry whose conveyance departs most, relative to itself, from linear
    /// interpolation by elevation between first and last. If that departure exceeds KTolRatio, the
    /// entry is kept and both sides are processed recursively. Indices arrive unordered, which is
    /// harmless because they are only used as flags.
    /// </summary>
    private void FilterDouglasPeuckerRamer(int first, int last, double KTolRatio, List<HydraulicProperties> HPs, List<int> keepIndex)
    {
        if (last - first > 1)
        {
            double maxDeviant = 0.0;
            int maxIndex = 0;
            for (int i = first + 1; i <= last - 1; i++)
            {
                var hp = HPs[i];
                double interp_k = InterpolateConveyance(hp.Elevation, HPs[first], HPs[last]);
                double err = ConveyanceTolRatio(hp.Conveyance(AssumedNValueForConveyance), interp_k);
                if (err > maxDeviant)
                {
                    maxDeviant = err;
                    maxIndex = i;
                }
            }

            if (maxDeviant > KTolRatio)
            {
                keepIndex.Add(maxIndex);
                FilterDouglasPeuckerRamer(first, maxIndex, KTolRatio, HPs, keepIndex);
                FilterDouglasPeuckerRamer(maxIndex, last, KTolRatio, HPs, keepIndex);
            }
        }
    }

    /// <summary>
    /// Linearly interpolates the two entries' conveyances by elevation; elev may lie outside them.
    /// </summary>
    public double InterpolateConveyance(double elev, HydraulicProperties belowHP, HydraulicProperties aboveHP)
    {
        var ip = new InterpolateProperties(elev, belowHP, aboveHP);
        return ip.InterpolateValue(belowHP.Conveyance(AssumedNValueForConveyance), aboveHP.Conveyance(AssumedNValueForConveyance));
    }

    private struct InterpolateProperties
    {
        public double AboveFrac, BelowFrac, ElevDelta;

        public InterpolateProperties(double elev, HydraulicProperties belowHP, HydraulicProperties aboveHP)
        {
            ElevDelta = elev - belowHP.Elevation;
            // Example: below at 10, above at 14 and elev 11 give AboveFrac 0.25 and BelowFrac
            // 0.75; equal elevations divide by zero.
            AboveFrac = ElevDelta / (aboveHP.Elevation - belowHP.Elevation);
            BelowFrac = 1.0 - AboveFrac;
        }

        public double InterpolateValue(double belowValue, double aboveValue)
        {
            return belowValue * BelowFrac + aboveValue * AboveFrac;
        }
    }
}

/// <summary>
/// Properties at one water-surface elevation. CentroidX holds a running first moment while
/// accumulating and the centroid x after normalization.
/// </summary>
public struct HydraulicProperties
{
    public double Elevation;
    public double Area;
    public double TopWidth;
    public double WettedPerimeter;
    public double CentroidX;

    public HydraulicProperties(double elev, double a, double tw, double wp, double centX)
    {
        this.Elevation = elev;
        this.Area = a;
        this.TopWidth = tw;
        this.WettedPerimeter = wp;
        this.CentroidX = centX;
    }

    public void Clear()
    {
        this.Elevation = 0.0;
        this.Area = 0.0;
        this.WettedPerimeter = 0.0;
        this.TopWidth = 0.0;
        this.CentroidX = 0.0;
    }

    public double HydraulicDepth()
    {
        if (TopWidth == 0.0)
            return 0.0;
        else
            return Area / TopWidth;
    }

    public double HydraulicRadius()
    {
        if (WettedPerimeter == 0.0)
            return 0.0;
        else
            return Area / WettedPerimeter;
    }

    public double Conveyance(double mannN)
    {
        // Manning conveyance A·R^(2/3)/n.
        return Area * Math.Pow(HydraulicRadius(), (2.0 / 3.0)) / mannN;
    }

    /// <summary>
    /// Conveyance if the section kept going straight up from this elevation with vertical walls:
    /// area grows by TopWidth per unit depth, and the perimeter grows by two walls.
    /// </summary>
    public double ProjectedConveyance(double elevAbove, double mannN)
    {
        double projDepth = elevAbove - Elevation;
        double projArea = Area + TopWidth * projDepth;
        double projWidth = WettedPerimeter + projDepth * 2.0;
        double projectedHydraulicRadius = projArea / projWidth;
        return projArea * Math.Pow(projectedHydraulicRadius, (2.0 / 3.0)) / mannN;
    }

    public HydraulicProperties MidPoint(HydraulicProperties hp, AreaInterpolation areaInter)
    {
        var result = new HydraulicProperties();
        // Midpoint fields other than area are rounded to single precision.
        result.Elevation = Convert.ToSingle((this.Elevation + hp.Elevation) * 0.5);
        result.TopWidth = Convert.ToSingle((this.TopWidth + hp.TopWidth) * 0.5);
        result.WettedPerimeter = Convert.ToSingle((this.WettedPerimeter + hp.WettedPerimeter) * 0.5);
        result.CentroidX = Convert.ToSingle((this.CentroidX + hp.CentroidX) * 0.5);

        if (areaInter == AreaInterpolation.Linear)
        {
            result.Area = (this.Area + hp.Area) * 0.5;
        }
        else if (this.Elevation < hp.Elevation)
        {
            
            // Builds area up from the lower entry using the mean of its width and the midpoint
            // width. Example: lower entry at elevation 10 with area 0 and width 4, upper at
            // elevation 12 with width 8, gives a midpoint at elevation 11, width 6, area 5.
            double dy = result.Elevation - this.Elevation;
            result.Area = this.Area + ((this.TopWidth + result.TopWidth) * 0.5) * dy;
        }
        else
        {
            double dy = result.Elevation - hp.Elevation;
            result.Area = hp.Area + ((hp.TopWidth + result.TopWidth) * 0.5) * dy;
        }

        return result;
    }

    public override string ToString()
    {
        return "el=" + this.Elevation + " a=" + this.Area + " tw=" + this.TopWidth + " wp=" + this.WettedPerimeter + " cx=" + this.CentroidX;
    }

    public enum AreaInterpolation
    {
        Linear,
        Trapazoidal
    }
}
