/*
 * Fills connected regions of a grid into a mask in three ways. FloodFillOn and FloodFillEquatable
 * grow a region breadth-first over the eight neighbors of each linear index. A caller predicate
 * compares the current pixel's value with the neighbor's value to decide each step. They write a
 * fill value into a caller-owned mask, which also serves as the visited set. ScanlineFill and
 * AddLine spread horizontal spans through vertically adjacent rows using a stack of FFSegment
 * records. AdamFloodFill and its helpers set every false cell 4-connected to a start point to
 * true, sweeping rows downward and recursing into areas the sweep passed by.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;

namespace Geospatial.Rasters
{
    public static class FloodFillOperations
    {
        /// <summary>
        /// Marks every pixel reachable from startingPoint through steps that shouldCross(fromValue,
        /// toValue) allows. Cells already holding fillValue on entry are never revisited, so they
        /// act like filled cells and block the fill. The predicate sees the value of the pixel a
        /// step comes from, so a pixel rejected from one neighbor can still be accepted later from
        /// another.
        /// </summary>
        public static void FloodFillOn(RasterDefinition raster, float[] baseData, Point startingPoint, Func<float, float, bool> shouldCross, byte[] fillMask, byte fillValue)
        {
            Pixel startPix = raster.CellIndex2D(startingPoint);

            // Unpack cached values
            int rows = raster.Rows;
            int cols = raster.Cols;

            // Decide if you continue
            HashSet<int> nextFront = new HashSet<int>();
            HashSet<int> front = new HashSet<int>();

            // Prime the algo (check the edge on the starting point and start)
            int startIdxLinear = startPix.To1D(cols);
            // The seed is marked unconditionally; shouldCross is only consulted for neighbors.
            fillMask[startIdxLinear] = fillValue;
            front.Add(startIdxLinear);

            // Inline this because TPL was causing issues (with minor performance degregations I think)
            Action<float, int> expandThere = (localValue, proposedIdx) =>
            {
                // Marking a cell when it is queued means a cell enters at most one later front.
                if (fillMask[proposedIdx] != fillValue
                    && shouldCross(localValue, baseData[proposedIdx]))
                {
                    nextFront.Add(proposedIdx);
                    fillMask[proposedIdx] = fillValue;
                }
            };

            // Dijkstra's flood fill
            while (front.Count != 0)
            {
                // Each pass expands one ring: pixels accepted from the current front go to
                // nextFront, so pixels are reached in order of step count from the seed.
                foreach (int pixl in front)
                {
                    startPix = raster.CellIndex2D(pixl);
                    float localValue = baseData[pixl];

                    // Edge flags keep the ±1 and ±cols arithmetic from wrapping across a row or
                    // leaving the array, which relies on row-major layout with cols entries per
                    // row. With cols = 4, pixel 5 tries 4, 0, 8, 6, 2, 10, 9, then 1.
                    bool left = startPix.Column == 0;
                    bool right = startPix.Column == cols - 1;
                    bool top = startPix.Row == 0;
                    bool bottom = startPix.Row == rows - 1;

                    if (!left)
                    {
                        int leftIdx = pixl - 1;
                        expandThere(localValue, leftIdx);
                        if (!top) expandThere(localValue, leftIdx - cols);
                        if (!bottom) expandThere(localValue, leftIdx + cols);
                    }

                    if (!right)
                    {
                        int rightIdx = pixl + 1;
                        expandThere(localValue, rightIdx);
                        if (!top) expandThere(localValue, rightIdx - cols);
                        if (!bottom) expandThere(localValue, rightIdx + cols);
                    }

                    if (!bottom) expandThere(localValue, pixl + cols);
                    if (!top) expandThere(localValue, pixl - cols);
                }

                // The lambda captures the nextFront variable, not the set, so after this swap it
                // adds to the fresh set created next. Calling Clear on the old set instead would
                // empty the new front.
                front = nextFront;
                nextFront = new HashSet<int>();
            }
        }

        /// <summary>
        /// Same breadth-first fill as FloodFillOn, generalized to equatable value types. A cell
        /// counts as visited when its mask element Equals fillValue, so a mask already equal to
        /// fillValue everywhere stops after the seed.
        /// </summary>
        public static void FloodFillEquatable<Tin, Tout>(
            RasterDefinition raster, 
            Tin[] baseData, 
            Point startingPoint, 
            Func<Tin, Tin, bool> shouldCross, 
            Tout[] fillMask, 
            Tout fillValue)
            where Tin : struct, IEquatable<Tin>
            where Tout : struct, IEquatable<Tout>
        {
            Pixel startPix = raster.CellIndex2D(startingPoint);

            // Unpack cached values
            int rows = raster.Rows;
            int cols = raster.Cols;

            // Decide if you continue
            HashSet<int> nextFront = new HashSet<int>();
            HashSet<int> front = new HashSet<int>();

            // Prime the algo (check the edge on the starting point and start)
            int startIdxLinear = startPix.To1D(cols);
            fillMask[startIdxLinear] = fillValue;
            front.Add(startIdxLinear);

            // Inline this because TPL was causing issues (with minor performance degregations I think)
            Action<Tin, int> expandThere = (localValue, proposedIdx) =>
            {
                if (!(fillMask[proposedIdx].Equals(fillValue))
                    && shouldCross(localValue, baseData[proposedIdx]))
                {
                    nextFront.Add(proposedIdx);
                    fillMask[proposedIdx] = fillValue;
                }
            };

            // Dijkstra's flood fill
            while (front.Count != 0)
            {
                foreach (int pixl in front)
                {
                    startPix = raster.CellIndex2D(pixl);
                    Tin localValue = baseData[pixl];

                    bool left = startPix.Column == 0;
                    bool right = startPix.Column == cols - 1;
                    bool top = startPix.Row == 0;
                    bool bottom = startPix.Row == rows - 1;

                    if (!left)
                    {
                        int leftIdx = pixl - 1;
                        expandThere(localValue, leftIdx);
                        if (!top) expandThere(localValue, leftIdx - cols);
                        if (!bottom) expandThere(localValue, leftIdx + cols);
                    }

                    if (!right)
                    {
                        int rightIdx = pixl + 1;
                        expandThere(localValue, rightIdx);
                        if (!top) expandThere(localValue, rightIdx - cols);
                        if (!bottom) expandThere(localValue, rightIdx + cols);
                    }

                    if (!bottom) expandThere(localValue, pixl + cols);
                    if (!top) expandThere(localValue, pixl - cols);
                }

                front = nextFront;
                nextFront = new HashSet<int>();
            }
        }

        /// <summary>
        /// One span [StartX, EndX) on row Y awaiting processing. Dir is -1 if it was found above
        /// its parent, +1 below, or 0 for the seed. ScanLeft and ScanRight say whether the span may
        /// still continue past that end.
        /// </summary>
        private struct FFSegment
        {
            public int StartX;
            public int EndX;
            public int Y;
            public sbyte Dir;
            public bool ScanLeft;
            public bool ScanRight;

            public FFSegment(int startX, int endX, int y, sbyte dir, bool scanLeft, bool scanRight)
            {
                this.StartX = startX;
                this.EndX = endX;
                this.Y = y;
                this.Dir = dir;
                this.ScanLeft = scanLeft;
                this.ScanRight = scanRight;
            }
        }

        /// <summary>
        /// Marks true in fillMask, indexed [row, column], the pixels where shouldFill returns
        /// false, spreading through horizontal and vertical neighbors. A true result acts as a
        /// boundary. AddLine only queues unmarked pixels and marks them at once, so no pixel is
        /// queued twice.
        /// </summary>
        private static void ScanlineFill(RasterDefinition raster, float[,] baseData, bool[,] fillMask, int x, int y, Func<float, bool> shouldFill)
        {
            // A seed that is itself a boundary fills nothing.
            if (shouldFill(baseData[y, x])) return;
            fillMask[y, x] = true;

            // Constants (rows/cols)
            int rows = raster.Rows;
            int cols = raster.Cols;

            // Linear Algorithm pushes lines to the stack
            Stack<FFSegment> stack = new Stack<FFSegment>();
            // With Dir 0, both neighbor rows of the seed span are scanned in full.
            stack.Push(new FFSegment(x, x + 1, y, 0, true, true));

            do
            {
                // Draws a line, specified by internal state
                FFSegment line = stack.Pop();

                // The span is widened left, then right, while neighbors are not boundaries. [newX,
                // newEndX) becomes its full extent, and the adjacent rows are searched under that
                // extent.
                int newX = line.StartX;
                int newEndX = line.EndX;

                // Recurse left
                if (line.ScanLeft)
                {
                    // The conditional stops at column 0 before reading newX - 1; the right scan
                    // stops at cols the same way.
                    while (newX > 0 ? !shouldFill(baseData[line.Y, newX - 1]) : false)
                    {
                        fillMask[line.Y, --newX] = true;
                    }
                }

                // Recurse Right
                if (line.ScanRight)
                {
                    while (newEndX < cols ? !shouldFill(baseData[line.Y, newEndX]) : false)
                    {
                        fillMask[line.Y, newEndX++] = true;
                    }
                }

                // Accept
                line.StartX--;
                // With the decrement above, the original span grows by one pixel on each side,
                // giving the range that the parent's row skips. A seed at x = 5 yields the range
                // [4, 7).
                line.EndX++;

                // Find segments on lines Y - 1, and Y + 1
                if (line.Y > 0)
                {
                    // Add segments in the opposite direction of the pop first
                    // to cross the gap left by reaching into the acceptable domain
                    bool ignoreEndInOpposite = line.Dir <= 0;
                    // A span moving down (Dir +1) came from the row above, so that row is scanned
                    // only outside the widened span. For Dir 0 or -1 the whole row is scanned.
                    AddLine(baseData, fillMask, stack, newX, newEndX, line.Y - 1, line.StartX, line.EndX, -1, ignoreEndInOpposite, shouldFill);
                }
                if (line.Y < rows - 1)
                {
                    // Add segments in the opposite direction of the pop first
                    // to cross the gap left by reaching into the acceptable domain
                    bool ignoreEndInOpposite = line.Dir >= 0;
                    // For Dir -1, the row below is the parent's row and skips the widened span.
                    AddLine(baseData, fillMask, stack, newX, newEndX, line.Y + 1, line.StartX, line.EndX, 1, ignoreEndInOpposite, shouldFill);
                }
            } while (stack.Count != 0);
        }

        /// <summary>
        /// Scans columns [startX, endX) of row y, marking fillable pixels and pushing each run as a
        /// segment moving in dir. When isNextInDir is false, columns in [ignoreStart, ignoreEnd)
        /// are skipped.
        /// </summary>
        private static void AddLine(
            float[,] inputData, // Input data
            bool[,] array, // Contains FILL VALUES
            Stack<FFSegment> stack, // Contains LINES (not fill in values)
            int startX, int endX, 
            int y,
            int ignoreStart, int ignoreEnd, 
            sbyte dir, bool isNextInDir, 
            Func<float, bool> shouldFill)
        {
            int spanStart = -1;

            for (int i = startX; i < endX; ++i)
            {
                // A pixel joins the run only if it is not skipped, not yet marked, and not a
                // boundary.
                if ((isNextInDir || i < ignoreStart || i >= ignoreEnd) 
                    && !array[y, i]
                    && (!shouldFill(inputData[y, i])))
                {
                    // We found a span to be filled
                    array[y, i] = true;

                    // Continue an open span
                    if (spanStart >= 0) continue; 
                    else
                    {
                        // Mark the start of a span
                        spanStart = i;
                        continue;
                    }
                }

                // Push the newly discovered span (built of newly discovered pixels)
                // onto the stack
                if (spanStart >= 0)
                {
                    // A run closed inside the range cannot extend right, but one starting at
                    // startX may continue left. Example: startX = 2, endX = 8, skipped range [4,
                    // 7), and columns 2, 3 and 7 fillable. At i = 4, [2, 4) is pushed with
                    // ScanLeft true, then i jumps past the skipped range. After the loop, [7, 8)
                    // is pushed with ScanRight true.
                    stack.Push(new FFSegment(spanStart, i, y, dir, spanStart == startX, false));
                    spanStart = -1;
                }

                // Continue search in the opposite direction to the centerline (x)
                // if we are in "first" scan
                if (!isNextInDir && i < ignoreEnd && i >= ignoreStart)
                {
                    // The loop increment then lands on ignoreEnd.
                    i = ignoreEnd - 1;
                }
            }

            if (spanStart >= 0)
            {
                // A run reaching endX may continue beyond it, so ScanRight is set.
                stack.Push(new FFSegment(spanStart, endX, y, dir, spanStart == startX, true));
            }
        }

        /// <summary>
        /// Pushes px's neighbor indices in the order the breadth-first fills try them: eight inside
        /// the grid, five on an edge, three at a corner.
        /// </summary>
        private static void AddNeighbors(RasterDefinition raster, Pixel px, Stack<int> list)
        {
            // Cache
            int rows = raster.Rows;
            int cols = raster.Cols;

            // Linear index
            int thisIdx = px.To1D(cols);

            bool left = px.Column == 0;
            bool right = px.Column == cols - 1;
            bool top = px.Row == 0;
            bool bottom = px.Row == rows - 1;

            if (!left)
            {
                int leftIdx = thisIdx - 1;
                list.Push(leftIdx);
                if (!top) list.Push(leftIdx - cols);
                if (!bottom) list.Push(leftIdx + cols);
            }
            if (!right)
            {
                int rightIdx = thisIdx + 1;
                list.Push(rightIdx);
                if (!top) list.Push(rightIdx - cols);
                if (!bottom) list.Push(rightIdx + cols);
            }
            if (!bottom) list.Push(thisIdx + cols);
            if (!top) list.Push(thisIdx - cols);
        }

        #region Recursive flood fill
        /// <summary>   
        /// Simple recursive floodfill implementation without using stack.
        /// Floodfill starts filling closest pixels to the point and
        /// recursively continues to other areas.This implementation tracks
        /// recursion depths and uses recursion height as an indicator to
        /// determine whether a jump is necessary to a distant location
        /// parallel to the vertical middle bar.
        /// </summary>   
        public static void AdamFloodFill(bool[,] array, int x, int y)
        {
            // true marks a filled cell or a wall, so a start cell that is already true does
            // nothing. Cells are indexed [y, x], so width is dimension 1 and height is dimension
            // 0.
            if (array[y, x])
                return;

            AdamFillInternal(array, x, y, array.GetLength(1), array.GetLength(0));
        }

        /// <summary>
        /// Before filling, moves the start up while the cell above is open, then left while the
        /// cell to the left is open, repeating until a round moves nowhere. AdamFillCore only
        /// advances downward, so a higher start leaves less to reach by recursion.
        /// </summary>
        private static void AdamFillInternal(bool[,] array, int x, int y, int width, int height)
        {
            int x1, y1;
            var hop = true;

            do
            {
                x1 = x;
                y1 = y;

                while (y1 != 0 && !array[y1 - 1, x]) y1--;
                while (x1 != 0 && !array[y1, x1 - 1]) x1--;

                if (x1 == x && y1 == y)
                    hop = false;
                else
                {
                    x = x1;
                    y = y1;
                }

            } while (hop);
            AdamFillCore(array, x, y, width, height);
        }

        /// <summary>
        /// Fills one row per iteration, moving downward. Each row's run grows left and right from
        /// x, and the next row starts under its leftmost cell.
        /// </summary>
        private static void AdamFillCore(bool[,] array, int x, int y, int width, int height)
        {
            // Holds the previous row's run length, so x + depth is always one past that run's end.
            // Extending left lowers x and raises depth; skipping blocked cells does the reverse.
            var depth = 0; //recursion depth
            do
            {
                var count = 0;
                var x1 = x;
                // Below the first row, slide right along the previous run to the first open cell,
                // ending the sweep if the run has none.
                if (depth != 0 && array[y, x])
                {
                    do
                    {
                        if (--depth == 0)
                            return;
                        x++;
                    } while (array[y, x]);

                    x1 = x;
                }

                while (x != 0 && !array[y, x - 1])
                {
                    array[y, --x] = true;

                    // The sweep never returns upward, so open cells above the left extension get
                    // their own fill.
                    if (y != 0 && !array[y - 1, x])
                        AdamFillInternal(array, x, y - 1, width, height);
                    count++;
                    depth++;
                }

                // count ends as this row's run length, from x up to x1 exclusive.
                while (x1 < width && !array[y, x1])
                {
                    array[y, x1] = true;
                    count++;
                    x1++;
                }

                // The row stopped short of the previous run's end, so cells under the rest of that
                // run may be disconnected here. Each open cell starts its own sweep. Example: the
                // previous run starts at x = 2 with depth 8 and ends at 10. This run stops at
                // blocked x1 = 5, so columns 6 to 9 are checked.
                if (count < depth)
                {
                    var x2 = x + depth;
                    while (++x1 < x2)
                    {
                        if (!array[y, x1])
                            AdamFillCore(array, x1, y, width, height);
                    }
                }
                else if (count > depth && y != 0)
                {
                    // The row extends past the previous run, so cells above x + depth + 1 through
                    // x1 - 1 may be unvisited. The cell above x + depth is already true, because
                    // the previous run stopped there.
                    var x2 = x + depth;
                    while (++x2 < x1)
                    {
                        if (!array[y - 1, x2])
                            AdamFillInternal(array, x2, y - 1, width, height);
                    }
                }
                // The sweep ends on an empty run or at the last row.
                depth = count;
            } while (depth != 0 && ++y < height);
        }
        #endregion Recursive flood fill
    }
}
