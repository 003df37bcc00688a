/*
 * Turns polygons into raster cell indices by scanline filling, and interpolates point z-values
 * onto a raster grid by inverse distance weighting. PolygonRasterizer first clears the row lists
 * that the polygon's extent covers. It then records the x positions where each non-horizontal
 * segment crosses each row's cell-center line. Finally it sorts each row's list and pairs the
 * values into inclusive start/stop column ranges for a callback. The per-cell overloads expand
 * those ranges into flat indices, and the row lists are instance state reused across calls.
 * SurfaceRasterizer builds a normalized weight matrix in its constructor, so each Rasterize call
 * is only a weighted sum per cell.
 */
using Geospatial.Rasters;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.Rasterizers
{
    public class PolygonRasterizer
    {
        private readonly RasterDefinition _raster;
        /// <summary>
        /// One list per raster row holding the x coordinates where polygon edges cross that row's
        /// center line; allocated once and cleared per call only for the rows a polygon spans.
        /// </summary>
        private List<Double>[] _rowData;

        public PolygonRasterizer(RasterDefinition raster)
        {
            _raster = raster ?? throw new ArgumentNullException(nameof(raster));
            SetupArrays(raster.Rows);
        }

        private void SetupArrays(int rows)
        {
            _rowData = new List<double>[rows];
            for (int i = 0; i < rows; i++)
                _rowData[i] = new List<double>();
        }

        /// <summary>
        /// Expands each inclusive column range into flat indices row * Cols + col; for example,
        /// with Cols 10, row 2 and columns 3..5 this yields 23, 24 and 25.
        /// </summary>
        public void Rasterize(Polygon polygon, Action<int> fillCellAction)
        {
            Rasterize(polygon, (row, startC, stopC) =>
            {
                int offset = row * _raster.Cols;
                // If the start column is past the stop column (a span narrower than a cell
                // center), the loop runs zero times and nothing is reported.
                for (int c = startC; c <= stopC; c++)
                    fillCellAction(offset + c);
            });
        }

        public void Rasterize(ComplexPolygon polygon, Action<int> fillCellAction)
        {
            Rasterize(polygon, (row, startC, stopC) =>
            {
                int offset = row * _raster.Cols;
                for (int c = startC; c <= stopC; c++)
                    fillCellAction(offset + c);
            });
        }

        /// <summary>
        /// Interior cells are reported first and recorded; the segment pass then reports only
        /// indices the set has not seen, so boundary cells already filled as interior are not
        /// reported again.
        /// </summary>
        public void RasterizePartialPixel(Polygon polygon, Action<int> fillCellAction)
        {
            HashSet<int> partialIndices = new HashSet<int>();

            // First, fill the whole pixels.
            Rasterize(polygon, i =>
            {
                partialIndices.Add(i);
                fillCellAction(i);
            });

            // Second, for each segment in the polygon, compute which pixels it touches and fill
            // the partials.
            foreach (var segment in polygon.Segments)
            {
                segment.Rasterize(_raster, i =>
                {
                    if (partialIndices.Add(i))
                        fillCellAction(i);
                });
            }
        }

        /// <summary>
        /// Interior cells arrive with true, then every cell a segment touches arrives with false;
        /// the set is not seeded by the interior pass, so an interior cell under an edge gets true
        /// followed by false, and a caller applying calls in order keeps only cells no edge
        /// touches.
        /// </summary>
        public void RasterizeCompletePixel(Polygon polygon, Action<int, bool> fillOrUnfillCellAction)
        {
            HashSet<int> partialIndeces = new HashSet<int>();
            Rasterize(polygon, i => fillOrUnfillCellAction(i, true));
            foreach (var segment in polygon.Segments)
            {
                segment.Rasterize(_raster, i =>
                {
                    if (partialIndeces.Add(i))
                    {
                        fillOrUnfillCellAction(i, false);
                    }
                });
            }
        }

        /// <summary>
        /// Same two-pass scheme as the Polygon overload, driven by the complex polygon's Segments.
        /// </summary>
        public void RasterizePartialPixel(ComplexPolygon polygon, Action<int> fillCellAction)
        {
            HashSet<int> partialIndices = new HashSet<int>();

            // First, fill the whole pixels.
            Rasterize(polygon, i =>
            {
                partialIndices.Add(i);
                fillCellAction(i);
            });

            // Second, for each segment in the polygon, compute which pixels it touches and fill
            // the partials.
            foreach (var segment in polygon.Segments)
            {
                segment.Rasterize(_raster, i =>
                {
                    if (partialIndices.Add(i))
                        fillCellAction(i);
                });
            }
        }

        /// <summary>
        /// Same true-then-false sequence as the Polygon overload, applied to the complex polygon.
        /// </summary>
        public void RasterizeCompletePixel(ComplexPolygon polygon, Action<int, bool> fillOrUnfillCellAction)
        {
            HashSet<int> partialIndeces = new HashSet<int>();
            Rasterize(polygon, i =>
            {
                fillOrUnfillCellAction(i, true);
            });
            foreach (var segment in polygon.Segments)
            {
                segment.Rasterize(_raster, i =>
                {
                    if (partialIndeces.Add(i))
                    {
                        fillOrUnfillCellAction(i, false);
                    }
                });
            }
        }

        /// <summary>
        /// Extent gives the clamped row range to clear, segment crossings fill those rows, and the
        /// sort step turns them into column spans; the steps must run in this order because the
        /// clearing and sorting use the same row range.
        /// </summary>
        public void Rasterize(Polygon polygon, Action<int, int, int> rowStartStopColAction)
        {
            Extent extent = polygon.ComputeExtent();
            Initialize(extent, out int absMinRow, out int absMaxRow);
            BuildSegmentIntersectionList(polygon);
            SortIntersections(absMinRow, absMaxRow, rowStartStopColAction);
        }

        public void Rasterize(ComplexPolygon polygon, Action<int, int, int> rowStartStopColAction)
        {
            Extent extent = polygon.ComputeExtent();
            Initialize(extent, out int absMinRow, out int absMaxRow);
            // All rings write into the same row lists before sorting, so with the even-odd pairing
            // a region inside a hole ring gets an even crossing count and is left unfilled.
            foreach (Polygon ring in polygon.Rings)
            {
                BuildSegmentIntersectionList(ring);
            }
            SortIntersections(absMinRow, absMaxRow, rowStartStopColAction);
        }

        private void Initialize(Extent ext, out int absMinRow, out int absMaxRow)
        {
            // Row 0 is the top of the raster, so the extent's top (MaxY) gives the smallest row;
            // each side is clamped to the raster bounds before conversion and the indices are
            // clamped again below.
            absMinRow = _raster.Row(Math.Min(ext.MaxY, _raster.MaxY));
            absMaxRow = _raster.Row(Math.Max(ext.MinY, _raster.MinY));
            if (absMinRow < 0)
                absMinRow = 0;
            if (absMaxRow >= _raster.Rows)
                absMaxRow = _raster.Rows - 1;
            for (int r = absMinRow; r <= absMaxRow; r++)
            {
                _rowData[r].Clear();
            }
        }

        private void BuildSegmentIntersectionList(Polygon polygon)
        {
            // A tiny fraction of the cell size, used to nudge segment ends off a row's center
            // line.
            double eps = _raster.CellSize * 0.00001;

            // This builds the list of locations where the polygon's sides intersect the rows at cell center.
            for (int segmentIndex = 0; segmentIndex < polygon.SegmentCount; segmentIndex++)
            {
                Segment segment = polygon.Segments[segmentIndex];

                double deltaY = segment.DeltaY;
                // Horizontal segments never cross a center line transversally and would make the
                // division at deltaX zero.
                if (deltaY == 0.0) continue;

                double minY;
                double minX;
                double maxY;
                double maxX;

                //We traverse in the reverse order as the top-left is the 0,0 index
                int minYNeighborSegmentIndex;
                int maxYNeighborSegmentIndex;
                // Orders the ends so minX/minY is the lower end and deltaY is positive; the two
                // indices are the vertices later passed to IsVertexVerticallyBetweenNeighbors when
                // an end lies on a center line.
                if (deltaY > 0)
                {
                    minY = segment.A.Y;
                    minX = segment.A.X;
                    maxY = segment.B.Y;
                    maxX = segment.B.X;
                    maxYNeighborSegmentIndex = segmentIndex;
                    minYNeighborSegmentIndex = polygon.NextPointIndex(maxYNeighborSegmentIndex);
                }
                else
                {
                    minY = segment.B.Y;
                    minX = segment.B.X;
                    maxY = segment.A.Y;
                    maxX = segment.A.X;
                    deltaY = -deltaY;
                    minYNeighborSegmentIndex = segmentIndex;
                    maxYNeighborSegmentIndex = polygon.NextPointIndex(minYNeighborSegmentIndex);
                }

                // minR is the topmost row the segment touches (largest center Y) and maxR the
                // bottommost; segments outside the raster's rows are skipped.
                if (!_raster.RowsInRange(minY, maxY, out int minR, out int maxR, PixelRangeOptions.PartialPixelCovered))
                    continue;

                // Inverse slope: x at height y is minX + (y - minY) * deltaX; for A(0,0) to
                // B(4,2), deltaX is 2 and y 0.5 gives x 1.
                double deltaX = (maxX - minX) / deltaY;
                double minCellCenter = _raster.CellCenterY(minR);

                //Make sure lines don't exactly intersect the center.
                if (maxY == minCellCenter) maxY -= eps;
                if (minY == minCellCenter) minY -= eps;

                // Crossings for the top row of the segment's span.
                List<double> minL = _rowData[minR];
                if (maxY == minCellCenter)
                {
                    //Lines cross exactly at center
                    if (maxX < _raster.MaxX)
                    {
                        // For an end on the center line, a vertex lying vertically between its
                        // neighbors is a pass-through and keeps one crossing; a peak or valley
                        // removes it, keeping the row's crossing count even.
                        if (polygon.IsVertexVerticallyBetweenNeighbors(minYNeighborSegmentIndex))
                        {
                            if (!minL.Contains(maxX))
                                minL.Add(maxX);
                        }
                        else
                        {
                            minL.Remove(maxX);
                        }
                    }
                }
                else if (minY == minCellCenter)
                {
                    //Lines cross exactly at center
                    if (minX < _raster.MaxX)
                    {
                        if (polygon.IsVertexVerticallyBetweenNeighbors(maxYNeighborSegmentIndex))
                        {
                            if (!minL.Contains(minX))
                                minL.Add(minX);
                        }
                        else
                        {
                            minL.Remove(minX);
                        }
                    }
                }
                else if (maxY > minCellCenter && minY < minCellCenter)
                {
                    // Line crosses one dimension of row's center, so skip if it doesn't cross both - linearly
                    // interpolate the x value of the line at the row's center.
                    double inters = minX + (minCellCenter - minY) * deltaX;
                    // Crossings at or right of the raster's MaxX are dropped; a span left open by
                    // this is closed at MaxX during sorting.
                    if (inters < _raster.MaxX)
                        minL.Add(inters);
                }

                // Only segments spanning more than one row need the bottom row and the rows in
                // between.
                if (maxR > minR)
                {
                    List<double> maxL = _rowData[maxR];
                    double maxCellCenter = _raster.CellCenterY(maxR);
                    // Same nudge as above, checked against the bottom row's center.
                    if (minY == maxCellCenter) minY -= eps;
                    if (minY == maxCellCenter)
                    {
                        //Lines cross exactly at center
                        if (minX < _raster.MaxX)
                        {
                            if (polygon.IsVertexVerticallyBetweenNeighbors(maxYNeighborSegmentIndex))
                            {
                                if (!maxL.Contains(minX))
                                    maxL.Add(minX);
                            }
                            else
                            {
                                maxL.Remove(minX);
                            }
                        }
                    }
                    else if (minY < maxCellCenter)
                    {
                        // Linearly interpolate the x value of the line at the row's center.
                        double inters = minX + (maxCellCenter - minY) * deltaX;
                        if (inters < _raster.MaxX)
                            maxL.Add(inters);
                    }

                    // Rows strictly between top and bottom are crossed fully by the segment, so
                    // interpolation always applies.
                    for (int r = minR + 1; r < maxR; r++)
                    {
                        double inters = minX + (_raster.CellCenterY(r) - minY) * deltaX;
                        if (inters < _raster.MaxX)
                            _rowData[r].Add(inters);
                    }
                }
            }
        }

        /// <summary>
        /// Pairs sorted crossings as enter/exit x values (even-odd rule) and converts each pair to
        /// an inclusive column range.
        /// </summary>
        private void SortIntersections(int absMinRow, int absMaxRow, Action<int, int, int> rowStartStopColAction)
        {
            //Now compute the start/stop range of columns for each row from the sorted intersections.
            for (int r = absMinRow; r <= absMaxRow; r++)
            {
                List<double> list = _rowData[r];
                if (list.Count == 0) continue;
                list.Sort();

                // For example, crossings 3 and 12 with MaxX 10 leave [3] after the drop, which
                // becomes [3, 10] and fills from 3 to the right edge.
                if (list.Count % 2 > 0)
                    //If we got an odd number of transitions we will go to the end of the extent
                    list.Add(_raster.MaxX);

                for (int i = 0; i < list.Count; i += 2)
                {
                    double start = list[i];
                    double end = list[i + 1];
                    // Spans ending at or left of the raster's left edge are skipped; a start left
                    // of MinX is clamped to column 0.
                    if (end <= _raster.MinX)
                        //Not overlapping with the origin at all
                        continue;
                    int startCol;
                    if (start < _raster.MinX)
                    {
                        startCol = 0;
                    }
                    else
                    {
                        // A cell counts as inside only if its center lies within the span; if
                        // Col(2.7) is 2 with center 2.5, the start moves to column 3, and an end
                        // of 5.2 in column 5 with center 5.5 moves back to 4.
                        startCol = _raster.Col(start);
                        if (start > _raster.CellCenterX(startCol))
                            startCol++;
                    }
                    int endCol;
                    if (end >= _raster.MaxX)
                    {
                        endCol = _raster.Cols - 1;
                    }
                    else
                    {
                        endCol = _raster.Col(end);
                        if (end < _raster.CellCenterX(endCol))
                            endCol--;
                    }
                    rowStartStopColAction(r, startCol, endCol);
                }
            }
        }
    }

    /// <summary>
    /// Inverse distance weighting of a fixed point set onto every cell center of a raster.
    /// </summary>
    public class SurfaceRasterizer
    {
        /// <summary>
        /// Caps the weight when a cell center lies on or extremely near a point: 1/0 is infinity
        /// and is replaced by this value, as is NaN.
        /// </summary>
        private const double MaxWeight = 100000.0;
        private readonly RasterDefinition _raster;
        private readonly IList<Point> _points;
        /// <summary>
        /// One row per cell and one column per point, so memory grows with CellCount times point
        /// count.
        /// </summary>
        private readonly Double[,] _normalizedInvDistanceWeights;

        public RasterDefinition Raster => _raster;

        public SurfaceRasterizer(RasterDefinition raster, IList<Point> points)
        {
            if (raster == null)
                throw new ArgumentNullException("raster");
            // An empty point list is rejected because normalization would divide by a zero sum.
            if (points == null || points.Count == 0)
                throw new ArgumentNullException("points");
            _raster = raster;
            _points = points;

            //Store the weights because they only vary by z-value, so can reuse if z values are same across run calls.
            _normalizedInvDistanceWeights = new double[_raster.CellCount, points.Count];

            //Precompute since the number of cells to be computed is high.
            //Computing each inverse distance each time is a heavy hit.
            for (int i = 0; i < _raster.CellCount; i++)
            {
                var pt = _raster.CellCenter(i);
                double sum = 0;
                //Seems faster to compute within cache lines rather than across lines then divide
                for (int j = 0; j < points.Count; j++)
                {
                    // For distances 1 and 3 the raw weights are 1 and 0.333; their sum 1.333
                    // normalizes them to 0.75 and 0.25, so z values 10 and 20 give 12.5.
                    var weight = 1.0 / pt.DistanceTo(points[j]);
                    if (weight > MaxWeight || double.IsNaN(weight))
                        weight = MaxWeight;

                    _normalizedInvDistanceWeights[i, j] = weight;
                    sum += weight;
                }
                for (int j = 0; j < points.Count; j++)
                {
                    // After division each cell's weights sum to 1, so each result is a weighted
                    // average of the z values.
                    _normalizedInvDistanceWeights[i, j] = _normalizedInvDistanceWeights[i, j] / sum;
                }
            }
        }

        /// <summary>
        /// buffer is passed by ref so a new array can be handed back when it is null or the wrong
        /// length; otherwise it is reused and overwritten.
        /// </summary>
        public void Rasterize(Double[] zValues, ref Double[] buffer)
        {
            if (zValues == null || zValues.Length != _points.Count)
                throw new ArgumentException("Z Value buffer doesn't match input point length.");
            if (buffer == null || _raster.CellCount != buffer.Length)
                buffer = new Double[_raster.CellCount];

            //Only interpolate when none of the z values are NoData (-9999)
            if (zValues.All(a => a != -9999d))
            {
                RasterizeInternal(zValues, buffer);
            }
            else
            {
                // A single -9999 input makes every cell -9999 rather than interpolating with it.
                Array.Fill(buffer, -9999d);
            }
        }

        private void RasterizeInternal(Double[] zValues, Double[] buffer)
        {
            //parallelizing this, with a high number of surface values to interpolate was faster but ultimately
            // bottlenecked on memory bounds. SIMD also didn't make for a substantial speed gain due to this. 

            for (int c = 0; c < _raster.CellCount; c++)
            {
                // Reset because a reused buffer holds the previous call's results and the loop
                // accumulates.
                buffer[c] = 0;
                for (int p = 0; p < zValues.Length; p++)
                {
                    var zValue = zValues[p];
                    buffer[c] += zValue * _normalizedInvDistanceWeights[c, p];
                }
            }
        }
    }
}
