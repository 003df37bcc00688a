/*
 * Holds a piecewise-linear curve as a list of (X, Y) points and measures the region between it and
 * the line Y = 0, treating each adjacent pair of points as one segment. IntegrateArea sums signed
 * trapezoid areas, so parts below zero subtract. ComputeCentroid and ComputeForShape instead split
 * each segment into a rectangle plus a triangle, or into two triangles where the segment crosses
 * zero, each piece with a positive area and its own centroid. ComputeCentroid folds those pieces
 * into area-weighted sums, while ComputeForShape hands each piece to a caller's callback. Every
 * pass walks Points in list order, with dX taken as the later X minus the earlier X.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.PairedData
{
    public class FunctionalPairedDataF
    {
        /// <summary>
        /// One rectangle or triangle cut from the segment between Points[PrevPointIdx] and
        /// Points[NextPointIdx], with that piece's area and centroid; a segment can yield one or
        /// two Shapes carrying the same indices.
        /// </summary>
        public class Shape
        {
            public bool IsRectangle;
            public int PrevPointIdx, NextPointIdx;
            public float Area;
            public PointF CenterOfMass;
            public Shape(bool isRect, int pidx, int nIdx, float area, PointF com)
            {
                IsRectangle = isRect;
                PrevPointIdx = pidx;
                NextPointIdx = nIdx;
                Area = area;
                CenterOfMass = com;
            }
        }

        /// <summary>
        /// Public and mutable; Start, End, Width and every computation read it fresh, so edits made
        /// after construction are picked up. Start and End throw from First/Last when the list is
        /// empty.
        /// </summary>
        public List<PointF> Points;
        public float Start
        {
            get
            {
                return Points.First().X;
            }
        }

        public float End
        {
            get
            {
                return Points.Last().X;
            }
        }

        public float Width
        {
            get
            {
                // Points at X = 2 and X = 7 give 5; the result is negative if the list ends at a
                // smaller X than it starts.
                return End - Start;
            }
        }

        /// <summary>
        /// Pairs x[i] with y[i] in array order; empty arrays are accepted and give an empty Points
        /// list.
        /// </summary>
        public FunctionalPairedDataF(float[] x, float[] y)
        {
            if(x == null || y == null || x.Length != y.Length)
            {
                throw new ArgumentException();
            }

            this.Points = new List<PointF>(x.Length);
            for(int i=0; i<x.Length; i++)
            {
                Points.Add(new PointF(x[i], y[i]));
            }
        }

        /// <summary>
        /// Area-weighted mean of every piece's centroid: each segment adds area*x, area*y and area
        /// to the three totals, which are divided at the end. Areas here are unsigned, so a lobe
        /// below zero pulls the centroid down rather than cancelling a lobe above. With fewer than
        /// two points, or with every Y at zero, totalArea stays 0 and both coordinates come out
        /// NaN.
        /// </summary>
        public PointF ComputeCentroid()
        {
            double totalXArea = 0;
            double totalYArea = 0;
            double totalArea = 0;

            for(int i=1;i<Points.Count; i++)
            {
                var prev = Points[i - 1];
                var next = Points[i];
                ComputeCenterOfMassTrapezoid(prev, next, ref totalXArea, ref totalYArea, ref totalArea);
            }

            return new PointF((float)(totalXArea / totalArea), (float)(totalYArea / totalArea));
        }

        /// <summary>
        /// Signed area: points (0,2),(4,-2) give +2 above zero and -2 below, netting 0. Fewer than
        /// two points give 0.
        /// </summary>
        public double IntegrateArea()
        {
            double area = 0;
            for(int i=1; i<Points.Count; i++)
            {
                var prev = Points[i - 1];
                var next = Points[i];
                area += ComputeAreaTrapezoid(prev, next);
            }
            return area;
        }

        /// <summary>
        /// Signed area between one segment and Y = 0. Ends of the same sign give a rectangle at the
        /// height nearer zero plus a triangle, and both terms are negative for negative ends. When
        /// an end is 0 the piece is a triangle, and its area is 0 if both ends are. Otherwise the
        /// segment is cut where it crosses zero and the two signed triangle areas are added.
        /// </summary>
        static private double ComputeAreaTrapezoid(PointF prev, PointF cur)
        {
            float dX = cur.X - prev.X;
            float dY;

            //Both positive or both negative, straightforward
            //calculation.
            if (cur.Y> 0 && prev.Y > 0)
            {
                float hgt = Math.Min(cur.Y, prev.Y);
                dY = Math.Abs(cur.Y - prev.Y);
                return hgt * dX + 0.5f * dY * dX;
            }
            else if (cur.Y < 0 && prev.Y < 0)
            {
                float hgt = Math.Max(cur.Y, prev.Y);
                dY = -1f * Math.Abs(cur.Y - prev.Y);
                return hgt * dX + 0.5f * dY * dX;
            }
            else
            {
                if(cur.Y == 0)
                {
                    //treat as a triangle, with a "rectangle" shape along the y axis
                    //of zero height
                    return prev.Y * dX * 0.5f;
                } else if(prev.Y == 0)
                {
                    return cur.Y * dX * 0.5f;
                }
                else
                {
                    //Calculate how far along x before the segment crosses the y axis then apply the
                    //trapezoid formula to the two sub-trapezoids defined
                    float slope = (cur.Y - prev.Y) / dX;
                    // Horizontal distance from prev.X to the zero crossing: for (0,2),(4,-2) the
                    // slope is -1, so this is 2 and the remaining 2 units lie below zero.
                    float dXRight = Math.Abs(prev.Y / slope);
                    float areaLeft = 0.5f * dXRight * prev.Y;
                    float dXLeft = 0.5f * (dX - dXRight) * cur.Y;

                    return areaLeft + dXLeft;
                }
            }
        }

        /// <summary>
        /// Reports every piece of every segment to ReportShape in point order, using the same split
        /// as ComputeCentroid; the callback is invoked directly, one piece at a time.
        /// </summary>
        public void ComputeForShape(Action<Shape> ReportShape)
        {
            for (int i = 1; i < Points.Count; i++)
            {
                OperateOnShape(i - 1, i, ReportShape);
            }
        }

        /// <summary>
        /// Splits one segment into pieces whose areas are positive when X increases. Ends of the
        /// same sign give a rectangle up to the smaller magnitude plus a triangle for the rest. One
        /// end at zero gives a single triangle. Ends of opposite sign give two triangles meeting at
        /// the crossing. Both ends at zero report one triangle of zero area.
        /// </summary>
        private void OperateOnShape(int prevIdx, int nextIdx, Action<Shape> ReportShape)
        {
            var prev = Points[prevIdx];
            var next = Points[nextIdx];
            var dX = next.X - prev.X;
            var dY = next.Y - prev.Y;

            var Y_min = Math.Min(prev.Y, next.Y);
            var Y_max = Math.Max(prev.Y, next.Y);
            // For (0,1),(3,4) this reports a rectangle of area 3 centred at (1.5, 0.5), then a
            // triangle of area 4.5 centred at (2, 2), its X two thirds of the way toward the
            // taller end.
            if (prev.Y > 0 && next.Y > 0)// Both positive
            {
                //RECTANGLE
                float height = Y_min;
                float Area = height * dX;
                float midX = prev.X + (0.5f * dX);
                float midY = 0.5f * height;
                ReportShape(new Shape(true, prevIdx, nextIdx, Area, new PointF(midX, midY)));

                //TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                if (prev.Y < next.Y)
                {
                    midX = prev.X + (2.0f / 3.0f) * dX;
                }
                else
                {
                    midX = prev.X + (1.0f / 3.0f) * dX;
                }
                midY = Y_min + (1f / 3.0f) * absSlope;
                ReportShape(new Shape(false, prevIdx, nextIdx, TriArea, new PointF(midX, midY)));
            }
            else if (next.Y < 0 && prev.Y < 0)//both negative
            {
                //RECTANGLE
                float height = Y_max;
                // For negative ends, Y_max is the end nearer zero, so the rectangle reaches down
                // to it and the triangle hangs below; Abs keeps the reported area positive while
                // midY stays negative.
                float Area = Math.Abs(height * dX);
                float midX = prev.X + (0.5f * dX);
                float midY = 0.5f * height;
                ReportShape(new Shape(true, prevIdx, nextIdx, Area, new PointF(midX, midY)));

                //TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                // The triangle's centroid sits two thirds of the way toward the more negative end.
                if (prev.Y > next.Y)
                {
                    midX = prev.X + (2.0f / 3.0f) * dX;
                }
                else
                {
                    midX = prev.X + (1.0f / 3.0f) * dX;
                }
                midY = Y_max - ((1f / 3.0f) * absSlope);
                ReportShape(new Shape(false, prevIdx, nextIdx, TriArea, new PointF(midX, midY)));
            }
            else if (next.Y == 0)
            {
                //Bottom half TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                // With next at zero, the full height is at prev, so the centroid is one third of
                // the way along from prev and at prev.Y / 3 (since -dY equals prev.Y), keeping the
                // sign of prev.Y.
                float midX = prev.X + (1.0f / 3.0f) * dX;
                float midY = -(1f / 3.0f) * dY;
                ReportShape(new Shape(false, prevIdx, nextIdx, TriArea, new PointF(midX, midY)));
            }
            else if (prev.Y == 0)
            {
                //Bottom half TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                // Mirror of the case above: the full height is at next, so the centroid is two
                // thirds of the way along and at next.Y / 3.
                float midX = prev.X + (2.0f / 3.0f) * dX;
                float midY = (1f / 3.0f) * dY;
                ReportShape(new Shape(false, prevIdx, nextIdx, TriArea, new PointF(midX, midY)));
            }
            else
            {
                //create two triangles below and above Y=0
                float slope = dY / dX;
                // dxRight is the distance from prev.X to the crossing and dxLeft is the rest of
                // the way to next.X; for (0,2),(4,-2) both are 2, giving triangles of area 2
                // centred near (0.67, 0.67) and (3.33, -0.67).
                float dxRight = Math.Abs(prev.Y / slope);
                float dxLeft = dX - dxRight;
                float areaLeft = 0.5f * dxRight * Math.Abs(prev.Y);
                float areaRight = 0.5f * dxLeft * Math.Abs(next.Y);
                float midXLeft = prev.X + (1f / 3f) * dxRight;

                float midYLeft = (1f / 3f) * prev.Y;
                float midXRight = next.X - (1f / 3f) * dxLeft;
                float midYRight = (1f / 3f) * next.Y;

                ReportShape(new Shape(false, prevIdx, nextIdx, areaLeft, new PointF(midXLeft, midYLeft)));
                ReportShape(new Shape(false, prevIdx, nextIdx, areaRight, new PointF(midXRight, midYRight)));
            }
        }

        /// <summary>
        /// Uses the same split as OperateOnShape, but instead of reporting the pieces it adds area
        /// times centroid X, area times centroid Y, and area to the caller's running totals.
        /// </summary>
        static private void ComputeCenterOfMassTrapezoid(PointF prev, PointF next, ref double xAreaSum, ref double yAreaSum, ref double netAreaSum)
        {
            float dX = next.X - prev.X;
            float dY = next.Y - prev.Y;

            //assumes a trapezoid with vertices (f(prev.X),0)(prev.X,prev.Y) (next.X, next.Y) (f(next.X), 0)
            //Will calculate the area contribution of the trapezoid and composite product of the center of
            //mass of the trapezoid and its area.
            //Will add the CoM and net area to running sums passed in via parameters.

            //Form bounded by vertices: (not showing 0 y coordinates)
            //(prev.X, prev.Y) (next.X, next.Y)
            //(prev.X, 0) (next.X, 0)
            //If the two points are at different signs on Y (Y = 0 lies between the points),
            //Subdivide the trapezoid into two pieces and solve each, adjusting for their da's.

            float Y_min = Math.Min(prev.Y, next.Y);
            float Y_max = Math.Max(prev.Y, next.Y);

            float tempASum = 0f, tempXSum = 0f, tempYSum = 0f;
            // Captures the three float locals, so each piece of this segment adds into the same
            // per-segment sums, which reach the double totals only once at the end.
            Action<float, float, float> Increment = (float a, float cX, float cY) =>
            {
                tempXSum += a * cX;
                tempYSum += a * cY;
                tempASum += a;
            };

            if (prev.Y > 0 && next.Y > 0)// Both positive
            {
                //RECTANGLE
                float height = Y_min;
                float Area = height * dX;
                float midX = prev.X + (0.5f * dX);
                float midY = 0.5f * height;
                Increment(Area, midX, midY);

                //TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                if (prev.Y < next.Y)
                {
                    midX = prev.X + (2.0f / 3.0f) * dX;
                }
                else
                {
                    midX = prev.X + (1.0f / 3.0f) * dX;
                }
                midY = Y_min + (1f / 3.0f) * absSlope;
                Increment(TriArea, midX, midY);
            }
            else if (next.Y < 0 && prev.Y < 0)//both negative
            {
                //RECTANGLE
                float height = Y_max;
                float Area = Math.Abs(height * dX);
                float midX = prev.X + (0.5f * dX);
                float midY = 0.5f * height;
                Increment(Area, midX, midY);

                //TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                if (prev.Y > next.Y)
                {
                    midX = prev.X + (2.0f / 3.0f) * dX;
                }
                else
                {
                    midX = prev.X + (1.0f / 3.0f) * dX;
                }
                midY = Y_max - ((1f / 3.0f) * absSlope);
                Increment(TriArea, midX, midY);
            }
            else if (next.Y == 0)
            {
                //Bottom half TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                float midX = prev.X + (1.0f / 3.0f) * dX;
                float midY = -(1f / 3.0f) * dY;
                Increment(TriArea, midX, midY);
            }
            else if (prev.Y == 0)
            {
                //Bottom half TRIANGLE
                float absSlope = Math.Abs(dY);
                float TriArea = 0.5f * absSlope * dX;
                float midX = prev.X + (2.0f / 3.0f) * dX;
                float midY = (1f / 3.0f) * dY;
                Increment(TriArea, midX, midY);
            }
            else
            {
                //create two triangles below and above Y=0
                float slope = dY / dX;
                // The crossing is found as in OperateOnShape; both triangle areas are positive, so
                // the two lobes add weight to the centroid instead of cancelling.
                float dxRight = Math.Abs(prev.Y / slope);
                float dxLeft = dX - dxRight;
                float areaLeft = 0.5f * dxRight * Math.Abs(prev.Y);
                float areaRight = 0.5f * dxLeft * Math.Abs(next.Y);
                float midXLeft = prev.X + ((1f / 3f) * dxRight);

                float midYLeft = (1f / 3f) * prev.Y;
                float midXRight = next.X - ((1f / 3f) * dxLeft);
                float midYRight = (1f / 3f) * next.Y;

                Increment(areaLeft, midXLeft, midYLeft);
                Increment(areaRight, midXRight, midYRight);
            }

            xAreaSum += tempXSum;
            yAreaSum += tempYSum;
            netAreaSum += tempASum;
        }
    }
}
