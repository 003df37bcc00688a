using System;
using System.Collections.Generic;
using Geospatial.Rasters;

namespace Geospatial.Vectors.Rasterizers
{
    /// <summary>
    /// Scanline fill: for each raster row it collects the x positions where polygon edges cross
    /// that row's cell-center line, sorts them, and fills the columns between each entry/exit pair.
    /// A cell counts as inside only when its center is inside. One instance keeps per-row state, so
    /// calls on the same instance must not overlap.
    /// </summary>
    public class PolygonRasterizer
    {
        private RasterDefinition _raster;
        /// <summary>
        /// One list of crossing x values per raster row. The lists are kept and cleared between
        /// calls, not rebuilt per call.
        /// </summary>
        private List<double>[] _rowData;
        /// <summary>
        /// Row range cleared by the last Initialize. Sorting and Replay visit only these rows, so
        /// rows outside it may still hold crossings from earlier calls.
        /// </summary>
        private int _absMinRow;
        private int _absMaxRow;

        /// <summary>
        /// This is done to bypass the error:
        /// Inconsistent accessibility: constructor is less accessible
        /// </summary>
        public static PolygonRasterizer MakeUninitializedPolygonRasterizer()
        {
            // The result has no raster and no row lists, so call Reset before rasterizing with it.
            return new PolygonRasterizer();

        }

        private PolygonRasterizer()
        {
            SetupArrays(0);
        }


        public PolygonRasterizer(RasterDefinition raster)
        {
            if (raster.IsNull()) throw new ArgumentNullException(nameof(raster));
            _raster = raster;
            SetupArrays(raster.Rows);
        }


        /// <summary>
        /// Points the rasterizer at a new raster and sizes the row lists to its row count. Every
        /// existing list is cleared first, so no crossings carry over. When growing, the old lists
        /// are reused and only the extra rows get new ones; for example, 100 rows growing to 120
        /// keeps 100 lists and adds 20.
        /// </summary>
        public void Reset(RasterDefinition raster)
        {
            _raster = raster;
            foreach (var r in _rowData) r.Clear();

            if (_rowData.Length != raster.Rows)
            {
                if (_rowData.Length < raster.Rows)
                {
                    //Expand memory
                    var rd = new List<double>[raster.Rows];
                    _rowData.CopyTo(rd.AsMemory());
                    var oldLen = _rowData.Length;
                    _rowData = rd;
                    for (var i = oldLen; i < raster.Rows; i++) _rowData[i] = new List<double>();
                }
                else
                {
                    //must cut down
                    var rd = new List<double>[raster.Rows];
                    // Shrinking drops the lists past the new row count.
                    _rowData.AsMemory().Slice(0, raster.Rows).CopyTo(rd.AsMemory());
                    _rowData = rd;
                }
            }
        }


        private void SetupArrays(int rows)
        {
            _rowData = new List<double>[rows];
            for (var i = 0; i < rows; i++) _rowData[i] = new List<double>();
        }


        #region Partial Pixel & No Raster Demands Scalar Overloads

        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this polygon (no caching or buffering)
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        public void Rasterize(Polygon polygon, Action<int> fillCellAction)
        {
            //NOTE: this is my absolute worst nightmare.
            //Capture-determined actions/anonymous methods add parameters to the action body that eliminate
            //existing optimizations on the method body (eg., inlining, vectorization etc.) simply becase a
            //delegate object needs to be constructed externally to pass in the action body.  Compiler has no
            //insight into this.  THIS IS HORRIBLE.
            Rasterize(polygon, (row, startC, stopC) =>
            {
                // Cell indices are row-major (row * Cols + col); for example, 50 columns, row 3
                // and column 7 give 157. The column range is inclusive at both ends.
                var rowStart = row * _raster.Cols;

                for (var i = startC; i <= stopC; i++)
                    fillCellAction(rowStart + i);
            });
        }


        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this polygon (no caching or buffering)
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="t">Some payload the consumer wishes to supply to the next closure</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        /// <returns>True if the polygon actually rasterized some pixels, false otherwise</returns>
        public bool Rasterize<T>(Polygon polygon, T t, Action<int, T> fillCellAction)
        {
            //NOTE TO DEVELOPERS:
            //This is *NOT* an example of how to avoid the ungodly allocations that plague this class.
            (Action<int, T> a, T b, int c) payload = (fillCellAction, t, _raster.Cols);

            // The lambda reads everything from the tuple and captures nothing, so the action and
            // payload travel as an argument.
            return Rasterize(polygon, payload, (row, startC, stopC, pl) =>
            {
                var rowStart = row * pl.Item3;
                for (var i = startC; i <= stopC; i++)
                    pl.Item1(rowStart + i, pl.Item2);
            });
        }


        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this complex polygon (no caching or buffering)
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        public void Rasterize(ComplexPolygon polygon, Action<int> fillCellAction)
        {
            Rasterize(polygon, (row, startC, stopC) =>
            {
                var rowStart = row * _raster.Cols;

                for (var i = startC; i <= stopC; i++)
                    fillCellAction(rowStart + i);
            });
        }

        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this complex polygon (no caching or buffering)
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="payload">Some payload the consumer wishes to supply to the next closure</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        /// <returns>True if the region actually rasterized some pixels, false otherwise</returns>
        public bool Rasterize<T>(ComplexPolygon polygon, T payload, Action<int, T> fillCellAction)
        {
            //NOTE TO DEVELOPERS:
            //This is *NOT* an example of how to avoid the ungodly allocations that plague this class.
            (Action<int, T> a, T b, int c) pl = (fillCellAction, payload, _raster.Cols);

            return Rasterize(polygon, pl, (row, startC, stopC, b) =>
            {
                var rowStart = row * b.Item3;
                for (var i = startC; i <= stopC; i++)
                    b.Item1(rowStart + i, b.Item2);
            });
        }


        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this polygon (no caching or buffering)
        /// Will also rasterize pixels that are partially covered by any of perimeter segments of this polygon.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        public void RasterizePartialPixel(Polygon polygon, Action<int> fillCellAction)
        {
            //Rasterization of polygons and segments cannot directly
            //inform each other.  We need to build a third party structure
            //for this such that we don't double-count pixels in case
            //both, the backing polygon *and* perimeter segment, rasterize
            //the same pixel.

            //after testing, using a .NET HashSet<int> is only really worth the allocation
            //if the rasterizations are large (say >1M pixels per frame)

            var done_pixels = new HashSet<int>();

            // Interior cells are reported and recorded first, so the segment pass below reports
            // only boundary cells the fill did not reach, and each index reaches the action once.
            Rasterize(polygon, i =>
            {
                done_pixels.Add(i);
                fillCellAction(i);
            });

            foreach (var s in polygon.Segments)
                s.Rasterize(_raster, i =>
                {
                    if (done_pixels.Add(i))
                        fillCellAction(i);
                });
        }


        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this polygon (no caching or buffering)
        /// Will also rasterize pixels that are partially covered by any of perimeter segments of this polygon.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="t">Some payload the consumer wishes to supply to the next closure</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        /// <returns>True if the polygon actually rasterized some pixels, false otherwise</returns>
        public bool RasterizePartialPixel<T>(Polygon polygon, T t, Action<int, T> fillCellAction)
        {
            // True if either the fill or any segment pass reports cells.
            var foundIt = false;

            //Rasterization of polygons and segments cannot directly
            //inform each other.  We need to build a third party structure
            //for this such that we don't double-count pixels in case
            //both, the backing polygon *and* perimeter segment, rasterize
            //the same pixel.

            //after testing, using a .NET HashSet<int> is only really worth the allocation
            //if the rasterizations are large (say >1M pixels per frame)

            HashSet<int> hs = new HashSet<int>();
            (Action<int, T> a, T b, HashSet<int> c) pl = (fillCellAction, t, hs);

            // Interior cells go first; the set in the tuple lets the segment pass skip them.
            foundIt |= Rasterize(polygon, pl, (i, payload) =>
            {
                payload.Item3.Add(i);
                payload.Item1(i, payload.Item2);
            });

            foreach (var s in polygon.Segments)
                foundIt |= s.Rasterize(_raster, pl, (i, payload) =>
                {
                    if (payload.Item3.Add(i))
                        payload.Item1(i, payload.Item2);
                });

            return foundIt;
        }


        /// <summary>
        /// Invokes an action on the pixels encapsulated only by whole pixels found within this polygon.
        /// Will invoke an action on the pixels where each found pixel's bool arg (boolean) indicates
        /// if the pixel is universally a whole pixel within this polygon or a pixel that is encountered on the perimeter
        /// segment of the polygon.
        ///
        /// This method is guarantteed to pickup the intersection set of the RasterizePartialPixel(..) and Rasterize(..) methods.
        /// </summary>
        /// <param name="polygon">The polygon whose pixels should be captured</param>
        /// <param name="fillOrUnfillCellAction">
        /// Action given a pixel index to execute against with a second boolean argument flagging its wholeness in the backing
        /// polygon structure
        /// </param>
        public void RasterizeCompletePixel(Polygon polygon, Action<int, bool> fillOrUnfillCellAction)
        {
            //Rasterization of polygons and segments cannot directly
            //inform each other.  We need to build a third party structure
            //for this such that we don't double-count pixels in case
            //both, the backing polygon *and* perimeter segment, rasterize
            //the same pixel.

            //after testing, using a .NET HashSet<int> is only really worth the allocation
            //if the rasterizations are large (say >1M pixels per frame)

            var done_pixels = new HashSet<int>();

            // Interior cells are flagged true (whole) and cells from the segment pass false
            // (partial).
            Rasterize(polygon, i => { fillOrUnfillCellAction(i, true); });

            foreach (var s in polygon.Segments)
                s.Rasterize(_raster, i =>
                {
                    if (done_pixels.Add(i))
                        fillOrUnfillCellAction(i, false);
                });
        }


        /// <summary>
        /// Invokes an action on the pixels encapsulated only by whole pixels found within this polygon.
        /// Will invoke an action on the pixels where each found pixel's bool arg (boolean) indicates
        /// if the pixel is universally a whole pixel within this polygon or a pixel that is encountered on the perimeter
        /// segment of the polygon.
        ///
        /// This method is guarantteed to pickup the intersection set of the RasterizePartialPixel(..) and Rasterize(..) methods.
        /// </summary>
        /// <param name="polygon">The polygon whose pixels should be captured</param>
        /// <param name="t">Some payload the consumer wishes to supply to the next closure</param>
        /// <param name="fillOrUnfillCellAction">
        /// Action given a pixel index to execute against with a second boolean argument flagging its wholeness in the backing
        /// polygon structure
        /// </param>
        public bool RasterizeCompletePixel<T>(Polygon polygon, T t, Action<int, bool, T> fillOrUnfillCellAction)
        {
            var done_pixels = new HashSet<int>();
            (Action<int, bool, T> a, T t) payload = (fillOrUnfillCellAction, t);
            var foundIt = false;

            // Interior cells are flagged true and segment cells false.
            foundIt |= Rasterize(polygon, payload, (i, payload) =>
            {
                payload.Item1(i, true, payload.Item2);
            });

            (Action<int, bool, T> a, T t, HashSet<int> done_pixels) pl2 = (fillOrUnfillCellAction, t, done_pixels);
            foreach (var s in polygon.Segments)
                foundIt |= s.Rasterize(_raster, pl2, (i, payload) =>
                {
                    if (payload.done_pixels.Add(i))
                        payload.a(i, false, payload.t);
                });


            return foundIt;
        }

        #endregion

        #region Partial Pixel & No Raster Overloads

        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this complex polygon (no caching or buffering)
        /// Will also rasterize pixels that are partially covered by any of perimeter segments of this polygon.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        public void RasterizePartialPixel(ComplexPolygon polygon, Action<int> fillCellAction)
        {
            //Rasterization of polygons and segments cannot directly
            //inform each other.  We need to build a third party structure
            //for this such that we don't double-count pixels in case
            //both, the backing polygon *and* perimeter segment, rasterize
            //the same pixel.

            //after testing, using a .NET HashSet<int> is only really worth the allocation
            //if the rasterizations are large (say >1M pixels per frame)

            var done_pixels = new HashSet<int>();

            // Same two passes as for a single polygon: fill first, then segments that add only
            // unseen cells.
            Rasterize(polygon, i =>
            {
                done_pixels.Add(i);
                fillCellAction(i);
            });

            foreach (var s in polygon.Segments)
                s.Rasterize(_raster, i =>
                {
                    if (done_pixels.Add(i))
                        fillCellAction(i);
                });
        }


        /// <summary>
        /// Invokes a given action on each pixel encapsulated by this complex polygon (no caching or buffering)
        /// Will also rasterize pixels that are partially covered by any of perimeter segments of this polygon.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="payload">Some payload the consumer wishes to supply to the next closure</param>
        /// <param name="fillCellAction">Action the consumer wishes to execute on each containing pixel</param>
        public void RasterizePartialPixel<T>(ComplexPolygon polygon, T payload, Action<int, T> fillCellAction)
        {
            //Rasterization of polygons and segments cannot directly
            //inform each other.  We need to build a third party structure
            //for this such that we don't double-count pixels in case
            //both, the backing polygon *and* perimeter segment, rasterize
            //the same pixel.

            //after testing, using a .NET HashSet<int> is only really worth the allocation
            //if the rasterizations are large (say >1M pixels per frame)

            var done_pixels = new HashSet<int>();

            (Action<int, T> fillCellAction, T payload, HashSet<int> done_pixels) t =
                (fillCellAction, payload, done_pixels);

            // Interior cells are recorded in the tuple's set, so the segment pass reports only new
            // cells.
            Rasterize(polygon, t, (i, payload) =>
            {
                payload.done_pixels.Add(i);
                payload.fillCellAction(i, payload.payload);
            });

            foreach (var s in polygon.Segments)
                s.Rasterize(_raster, t, (i, payload) =>
                {
                    if (payload.done_pixels.Add(i))
                        payload.fillCellAction(i, payload.payload);
                });
        }


        /// <summary>
        /// Invokes an action on the pixels encapsulated only by whole pixels found within this polygon.
        /// Will invoke an action on the pixels where each found pixel's bool arg (boolean) indicates
        /// if the pixel is universally a whole pixel within this polygon or a pixel that is encountered on the perimeter
        /// segment of the polygon.
        ///
        /// This method is guarantteed to pickup the intersection set of the RasterizePartialPixel(..) and Rasterize(..) methods.
        /// </summary>
        /// <param name="polygon">The polygon whose pixels should be captured</param>
        /// <param name="fillOrUnfillCellAction">
        /// Action given a pixel index to execute against with a second boolean argument flagging its wholeness in the backing
        /// polygon structure
        /// </param>
        public void RasterizeCompletePixel(ComplexPolygon polygon, Action<int, bool> fillOrUnfillCellAction)
        {
            //Rasterization of polygons and segments cannot directly
            //inform each other.  We need to build a third party structure
            //for this such that we don't double-count pixels in case
            //both, the backing polygon *and* perimeter segment, rasterize
            //the same pixel.

            //after testing, using a .NET HashSet<int> is only really worth the allocation
            //if the rasterizations are large (say >1M pixels per frame)

            var done_pixels = new HashSet<int>();

            // Interior cells are recorded and flagged true; segment cells not already seen are
            // flagged false, so each index is reported once.
            Rasterize(polygon, i =>
            {
                done_pixels.Add(i);
                fillOrUnfillCellAction(i, true);
            });

            foreach (var s in polygon.Segments)
                s.Rasterize(_raster, i =>
                {
                    if (done_pixels.Add(i))
                        fillOrUnfillCellAction(i, false);
                });
        }

        #endregion

        #region Rasterization Cases

        /// <summary>
        /// Invokes a given action on each row extent of the prescribed polygon instance for the underlying raster.
        /// The supplied polygon may not be rasterized to the underlying raster, this method evaluates if any part
        /// of the polygon is covered by pixels in the coverage.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="rowStartStopColAction">Action for each row range found within the Polygon instance</param>
        public void Rasterize(Polygon polygon, Action<int, int, int> rowStartStopColAction)
        {
            // Order matters: Initialize sets and clears the row range, the crossings are built,
            // sorting turns them into entry/exit pairs, and only then are they replayed. Replaying
            // unsorted crossings would pair the wrong x values.
            var ext = polygon.Extent;
            Initialize(ext);
            BuildSegmentIntersectionList(polygon);
            SortIntersections();
            Replay(rowStartStopColAction);
        }


        /// <summary>
        /// Invokes a given action on each row extent of the prescribed polygon instance for the underlying raster.
        /// The supplied polygon may not be rasterized to the underlying raster, this method evaluates if any part
        /// of the polygon is covered by pixels in the coverage.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="t">Some payload the consumer wishes to supply to the next closure</param>
        /// <param name="rowStartStopColAction">Action for each row range found within the Polygon instance</param>
        /// <returns>True if the polygon actually rasterized some pixels, false otherwise</returns>
        public bool Rasterize<T>(Polygon polygon, T t, Action<int, int, int, T> rowStartStopColAction)
        {
            var ext = polygon.Extent;
            Initialize(ext);
            BuildSegmentIntersectionList(polygon);
            SortIntersections();
            return Replay(t, rowStartStopColAction);
        }


        /// <summary>
        /// Invokes a given action on each row extent of the prescribed complex polygon instance for the underlying raster.
        /// The supplied polygon may not be rasterized to the underlying raster, this method evaluates if any part
        /// of the complex polygon is covered by pixels in the coverage.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="rowStartStopColAction">Action for each row range found within the Polygon instance</param>
        public void Rasterize(ComplexPolygon polygon, Action<int, int, int> rowStartStopColAction)
        {
            var ext = polygon.Extent;
            Initialize(ext);
            // All rings write into the same row lists, so after sorting a hole's crossings pair up
            // with the outer ring's and the hole is left unfilled (even-odd rule).
            foreach (var r in polygon.Rings)
                BuildSegmentIntersectionList(r);

            SortIntersections();
            Replay(rowStartStopColAction);
        }


        /// <summary>
        /// Invokes a given action on each row extent of the prescribed complex polygon instance for the underlying raster.
        /// The supplied polygon may not be rasterized to the underlying raster, this method evaluates if any part
        /// of the complex polygon is covered by pixels in the coverage.
        /// </summary>
        /// <param name="polygon">Polygon instance</param>
        /// <param name="payload">Some payload the consumer wishes to supply to the next closure</param>
        /// <param name="rowStartStopColAction">Action for each row range found within the Polygon instance</param>
        /// <returns>True if the region actually rasterized some pixels, false otherwise</returns>
        public bool Rasterize<T>(ComplexPolygon polygon, T payload, Action<int, int, int, T> rowStartStopColAction)
        {
            var ext = polygon.Extent;
            Initialize(ext);
            foreach (var r in polygon.Rings)
                BuildSegmentIntersectionList(r);

            SortIntersections();

            return Replay(payload, rowStartStopColAction);
        }

        #endregion

        /// <summary>
        /// Row indices grow as Y falls. The extent top, capped at the raster top, gives the first
        /// row, and the extent bottom, capped at the raster bottom, gives the last. Both are
        /// clamped to valid rows, and only those rows are cleared.
        /// </summary>
        private void Initialize(Extent ext)
        {
            _absMinRow = _raster.Row(Math.Min(ext.MaxY, _raster.MaxY));
            _absMaxRow = _raster.Row(Math.Max(ext.MinY, _raster.MinY));

            if (_absMinRow < 0) _absMinRow = 0;
            if (_absMaxRow >= _raster.Rows) _absMaxRow = _raster.Rows - 1;

            for (var r = _absMinRow; r <= _absMaxRow; r++) _rowData[r].Clear();
        }


        /// <summary>
        /// Adds one x per crossed row center for every non-horizontal segment. Horizontal segments
        /// add nothing because they lie along a line rather than cross it; their neighbouring
        /// segments supply the crossings.
        /// </summary>
        private void BuildSegmentIntersectionList(Polygon polygon)
        {
            // A nudge of a hundred-thousandth of a cell (0.0001 for a cell size of 10) that moves
            // an endpoint lying exactly on a center line.
            var eps = _raster.CellSize * 0.00001;

            for (var i = 0; i < polygon.SegmentCount; i++)
            {
                var segment = polygon.Segments[i];
                double deltaY = segment.DeltaY;
                if (deltaY != 0.0)
                {
                    double minY, minX, maxY, maxX;
                    int ptIdx_1, ptIdx_2;

                    if (deltaY > 0.0)
                    {
                        //Low -> High Y
                        minY = segment.A.Y;
                        minX = segment.A.X;
                        maxY = segment.B.Y;
                        maxX = segment.B.X;
                        ptIdx_2 = i;
                        ptIdx_1 = polygon.NextPointIndex(ptIdx_2);
                    }
                    else
                    {
                        //High -> Low/Y
                        minY = segment.B.Y;
                        minX = segment.B.X;
                        maxY = segment.A.Y;
                        maxX = segment.A.X;
                        // deltaY is made positive, so min/max always run from the low end to the
                        // high end, whichever way the segment points. ptIdx_1 goes with the high
                        // end and ptIdx_2 with the low end.
                        deltaY = -deltaY;
                        ptIdx_1 = i;
                        ptIdx_2 = polygon.NextPointIndex(ptIdx_1);
                    }


                    // PartialPixelCovered returns every row the segment's Y span touches. The code
                    // below treats strtRow as the topmost of these and stopRow as the lowest.
                    if (_raster.RowsInRange(minY, maxY, out var strtRow, out var stopRow,
                            PixelRangeOptions.PartialPixelCovered))
                    {
                        // Change in x per unit of Y from the low end. For example, low (0,0) and
                        // high (4,2) give 2, so the crossing at y=1 is x=2.
                        var invSlope = (maxX - minX) / deltaY;
                        var cellCenterY = _raster.CellCenterY(strtRow);


                        // An endpoint exactly on a center line is moved just below it, so a
                        // segment counts that line only when the vertex is its low end. A vertex
                        // the outline passes through is then counted once, a peak by neither
                        // neighbour and a trough by both, which keeps the entry/exit parity.
                        if (maxY == cellCenterY)
                            maxY -= eps;

                        if (minY == cellCenterY)
                            minY -= eps;

                        var row_data = _rowData[strtRow];
                        // A top vertex on the line is kept once only if it lies vertically between
                        // its neighbours; otherwise its x is taken out.
                        if (maxY == cellCenterY)
                        {
                            if (maxX < _raster.MaxX)
                                if (polygon.IsVertexVerticallyBetweenNeighbors(ptIdx_1))
                                {
                                    if (!row_data.Contains(maxX))
                                        row_data.Add(maxX);
                                }
                                else
                                    row_data.Remove(maxX);
                        }
                        else
                        {
                            if (minY == cellCenterY)
                            {
                                if (minX < _raster.MaxX)
                                    if (polygon.IsVertexVerticallyBetweenNeighbors(ptIdx_2))
                                    {
                                        if (!row_data.Contains(minX))
                                            row_data.Add(minX);
                                    }
                                    else
                                        row_data.Remove(minX);
                            }
                            else
                            {
                                // Only a strict crossing counts; a segment wholly above or below
                                // this row's center adds nothing here.
                                if (maxY > cellCenterY && minY < cellCenterY)
                                {
                                    var xIntercept = minX + (cellCenterY - minY) * invSlope;

                                    // Crossings at or right of the raster's right edge are
                                    // dropped; SortIntersections closes any pair left open with
                                    // MaxX.
                                    if (xIntercept < _raster.MaxX)
                                        row_data.Add(xIntercept);
                                }
                            }
                        }


                        // The row of the low end gets a crossing only when minY lies below that
                        // row's center.
                        if (stopRow > strtRow)
                        {
                            //go to end
                            var row_data_i = _rowData[stopRow];

                            var cellCenterY_i = _raster.CellCenterY(stopRow);

                            if (minY == cellCenterY_i)
                                minY -= eps;

                            if (minY == cellCenterY_i)
                            {
                                if (minX < _raster.MaxX)
                                    if (polygon.IsVertexVerticallyBetweenNeighbors(ptIdx_2))
                                    {
                                        if (!row_data_i.Contains(minX))
                                            row_data_i.Add(minX);
                                    }
                                    else
                                        row_data_i.Remove(minX);
                            }
                            else
                            {
                                if (minY < cellCenterY_i)
                                {
                                    var xIntercept = minX + (cellCenterY_i - minY) * invSlope;

                                    if (xIntercept < _raster.MaxX)
                                        row_data_i.Add(xIntercept);
                                }
                            }


                            //fill in between
                            for (var f = strtRow + 1; f < stopRow; f++)
                            {
                                // Rows strictly between the end rows always have their center
                                // inside the segment's Y span, so each gets exactly one crossing.
                                var xIntercepat = minX + (_raster.CellCenterY(f) - minY) * invSlope;

                                if (xIntercepat < _raster.MaxX)
                                    _rowData[f].Add(xIntercepat);
                            }
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Re-emits cells from the row lists of the last rasterization without rebuilding them, so
        /// it only has meaning after a Rasterize call on this instance.
        /// </summary>
        public void Replay(Action<int> pixelAction)
        {
            Replay((row, startC, stopC) =>
            {
                var rowStart = row * _raster.Cols;

                for (var i = startC; i <= stopC; i++)
                    pixelAction(rowStart + i);
            });
        }


        /// <summary>
        /// Returns true if any span was passed to the action.
        /// </summary>
        public bool Replay<T>(T t, Action<int, int, int, T> rowStartStopColAction)
        {
            var foundsAny = false;

            for (var rowIndex = _absMinRow; rowIndex <= _absMaxRow; rowIndex++)
            {
                var row_data = _rowData[rowIndex];
                if (row_data.Count > 0)
                {
                    // Crossings are read as entry/exit pairs; SortIntersections guarantees an even
                    // count.
                    for (var j = 0; j < row_data.Count; j += 2)
                    {
                        var intersectionPair_1 = row_data[j + 0];
                        var intersectionPair_2 = row_data[j + 1];

                        // A span ending at or left of the raster's left edge covers no column.
                        if (intersectionPair_2 > _raster.MinX)
                        {
                            //Need to confirm the second intesction value is in view

                            int startCol;
                            // Entries left of the raster start at column 0. Otherwise this is the
                            // first column whose center is at or right of the entry: with cell
                            // size 1 and MinX 0, 2.3 gives column 2 and 2.7 gives column 3.
                            if (intersectionPair_1 < _raster.MinX)
                                startCol = 0;
                            else
                            {
                                startCol = _raster.Col(intersectionPair_1);
                                if (intersectionPair_1 > _raster.CellCenterX(startCol))
                                    startCol++;
                            }

                            int stopCol;
                            // Exits at or past the right edge run to the last column. Otherwise
                            // this is the last column whose center is at or left of the exit: 5.4
                            // gives column 4 and 5.6 gives column 5.
                            if (intersectionPair_2 >= _raster.MaxX)
                                stopCol = _raster.Cols - 1;
                            else
                            {
                                stopCol = _raster.Col(intersectionPair_2);
                                if (intersectionPair_2 < _raster.CellCenterX(stopCol))
                                    stopCol--;
                            }


                            // A span lying between two cell centers yields startCol greater than
                            // stopCol, and the per-cell loops then run zero times.
                            if (stopCol >= 0 && startCol < _raster.Cols)
                            {
                                rowStartStopColAction(rowIndex, startCol, stopCol, t);
                                foundsAny = true;
                            }
                        }
                    }
                }
            }

            return foundsAny;
        }


        /// <summary>
        /// Same column rules as the generic Replay.
        /// </summary>
        public void Replay(Action<int, int, int> rowStartStopColAction)
        {
            for (var rowIndex = _absMinRow; rowIndex <= _absMaxRow; rowIndex++)
            {
                var row_data = _rowData[rowIndex];
                if (row_data.Count > 0)
                    for (var j = 0; j < row_data.Count; j += 2)
                    {
                        var intersectionPair_1 = row_data[j + 0];
                        var intersectionPair_2 = row_data[j + 1];

                        if (intersectionPair_2 > _raster.MinX)
                        {
                            //Need to confirm the second intesction value is in view

                            int startCol;
                            if (intersectionPair_1 < _raster.MinX)
                                startCol = 0;
                            else
                            {
                                startCol = _raster.Col(intersectionPair_1);
                                if (intersectionPair_1 > _raster.CellCenterX(startCol))
                                    startCol++;
                            }

                            int stopCol;
                            if (intersectionPair_2 >= _raster.MaxX)
                                stopCol = _raster.Cols - 1;
                            else
                            {
                                stopCol = _raster.Col(intersectionPair_2);
                                if (intersectionPair_2 < _raster.CellCenterX(stopCol))
                                    stopCol--;
                            }

                            rowStartStopColAction(rowIndex, startCol, stopCol);
                        }
                    }
            }
        }


        /// <summary>
        /// Sorting turns each row's crossings into ascending entry/exit pairs.
        /// </summary>
        private void SortIntersections()
        {
            for (var r = _absMinRow; r <= _absMaxRow; r++)
            {
                var items = _rowData[r];
                if (items.Count > 0)
                {
                    items.Sort();

                    //closing off isn't explicit in this case, because we block off
                    //renderable pixels on the RHS with the underlying RasterDefinition
                    //field _raster.MaxX extent, which defines the rightmost 'x' value
                    if (items.Count % 2 > 0)
                        items.Add(_raster.MaxX);
                }
            }
        }
    }
}
