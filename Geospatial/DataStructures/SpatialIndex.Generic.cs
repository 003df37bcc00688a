using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.Rasterizers;
using Utility;
using Utility.Extensions;

namespace Geospatial.DataStructures
{
    /// <summary>
    /// You can remove items by calling delete
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public class SpatialIndex<T> : SpatialIndex, ISpatialQuery<T>, IRasterDefinition
    {
        private List<T>[] _bins; // row * colcount + col
        private PolygonRasterizer _polyRasterizer;

        RasterDefinition IRasterDefinition.RasterDefinition => Raster;
        /// <summary>
        /// This extent changes when the index is resized.
        /// You must treat this property as read only.
        /// </summary>

        public Extent Extent => Raster.Extent;
        /// <summary>
        /// If a point is outside of the SI extents, the SI will try to resize itself to accomodate. This number
        /// controls the limit at which resizing occurs. It starts at twice the initial bin count.
        /// </summary>
        public int MaxResizedBinCount { get; set; }
        /// <summary>
        /// You must treat this as a readonly value
        /// </summary>
        public List<T>[] Bins => _bins;

        public List<T> Bin(Pixel px)
        {
            return _bins[Raster.CellIndex(px.Row, px.Column)];
        }
        public List<T> Bin(int row, int col)
        {
            return _bins[Raster.CellIndex(row, col)];
        }

        /// <summary>
        /// This is one bin over the unit square. Points outside it can be taken in through the
        /// resize methods.
        /// </summary>
        public static SpatialIndex<T> DefaultSpatialIndex()
        {
            // the unit square index
            return new SpatialIndex<T>(new Extent(0, 1, 0, 1), 1);
        }
        /// <param name="maxBinCount">If ext is not perfectly divisible by binCount, the total index will encapsulate ext.</param>
        public SpatialIndex(Extent ext, int maxBinCount = 4096)
        {
            Initialize(RasterDefinition.ComputeBoundingRaster(ext, maxBinCount));
        }
        public SpatialIndex(RasterDefinition rasterDefinition)
        {
            Initialize(rasterDefinition);
        }
        private void Initialize(RasterDefinition raster)
        {
            // A null raster or a non-finite extent cannot be split into bins.
            if (raster == null || !raster.Extent.IsFinite())
                throw new Exception("Spatial index constructed with invalid bin raster.");


            Raster = raster;

            _bins = new List<T>[Raster.CellCount];
            // Each bin gets its own list up front, so adds and queries never meet a null bin.
            for (int b = 0; b < _bins.Length; b++)
                _bins[b] = new List<T>();
            _polyRasterizer = new PolygonRasterizer(Raster);
            // The growth limit is fixed here at twice the starting cell count.
            MaxResizedBinCount = Raster.CellCount * 2;
        }


        public void Add(Point pt, T key)
        {
            _bins[Raster.CellIndex(pt)].Add(key);
        }
        public void Add(double x, double y, T key)
        {
            _bins[Raster.CellIndex(x, y)].Add(key);
        }
        public void Add(IList<Point> points, T key)
        {
            for (var i = 0; i < points.Count; i++)
                Add(points[i], key);
        }
        public void Add(Segment seg, T key)
        {
            seg.Rasterize(Raster, (idx) =>
            {
                _bins[idx].Add(key);
            });
        }
        public void Add(Polyline polyline, T key)
        {
            foreach (var seg in polyline.Segments)
                Add(seg, key);
        }
        public void Add(Extent extent, T key)
        {
            PixelRange range = Raster.GetPixelRange(extent, PixelRangeOptions.PartialPixelCovered);
            // A null range means the extent misses the grid, so nothing is filed.
            if (range.IsNull()) { return; }
            for (int row = range.MinRow; row <= range.MaxRow; row++)
                for (int col = range.MinCol; col <= range.MaxCol; col++)
                    _bins[Raster.CellIndex(row, col)].Add(key);
        }
        private static readonly bool AddTriangleAsExtent = true;
        public void Add(Triangle tri, T key)
        {
            // With this flag set, a triangle is filed in every cell of its bounding box, so
            // queries may return it for cells it does not touch.
            if (AddTriangleAsExtent)
            {
                Add(tri.Extent, key);
                return;
            }
            tri.Rasterize(Raster, (int n) => { _bins[n].Add(key); });
        }
        private static readonly bool AddPgonAsExtent = false;
        public void Add(Polygon polygon, T key)
        {
            if (AddPgonAsExtent)
            {
                polygon.ComputeExtent();
                Add(polygon.ComputeExtent(), key);
                return;
            }
            // The polygon is filed in every cell it covers, even partly.
            _polyRasterizer.RasterizePartialPixel(polygon, (int n) => { _bins[n].Add(key); });
        }
        public void Add(ComplexPolygon polygon, T key)
        {
            _polyRasterizer.RasterizePartialPixel(polygon, (int n) => { _bins[n].Add(key); });
        }

        /// <summary>
        /// If point is outside of index it won't be added. 
        /// </summary>
        public void AddInBounds(Point pt, T key)
        {
            if(Raster.Contains(pt))
                Add(pt, key);
        }
        /// <summary>
        /// If point is outside of index, the index is resized first. Returns false if the resize is not allowed.
        /// </summary>
        public bool TryAddWithResize(Point point, T key)
        {
            // Resize runs first so the cell index below falls inside the grid. A false return
            // means the key was not added.
            if (!this.Resize(point.X, point.Y))
                return false;
            _bins[Raster.CellIndex(point)].Add(key);

            return true;
        }

        /// <summary>
        /// Only non-empty bins count toward binsWithData.
        /// </summary>
        private void AddRange(PixelRange range, List<T> segmentList, out int binsWithData)
        {
            binsWithData = 0;
            for (int row = range.MinRow; row <= range.MaxRow; row++)
                for (int col = range.MinCol; col <= range.MaxCol; col++)
                {
                    var bin = _bins[Raster.CellIndex(row, col)];
                    if (!bin.IsNullOrEmpty())
                    {
                        binsWithData++;
                        segmentList.AddRange(bin);
                    }
                }
        }

        /// <param name="ensureDistinct">In the likely event that more than one point matches a bin the indexed element could be added more than once. Setting this to <c>true</c> will result in slightly longer operation as we search for the dupes, but is recommended to avoid unecessary processing time spent on duplicates.. </param>
        public List<T> GetElementsAtPoints(IList<Point> pts, bool ensureDistinct = true)
        {
            // Points in the same cell share one entry, so each bin is read once. Points outside
            // the raster are skipped.
            HashSet<int> binsCovered = new HashSet<int>();
            for (int c = 0; c < pts.Count; c++)
            {
                var pt = pts[c];
                if (Raster.Contains(pt))
                    binsCovered.Add(Raster.CellIndex(pt));
            }
            List<T> results = new List<T>();
            foreach (int bin in binsCovered)
                results.AddRange(_bins[bin]);
            // Distinct is still needed because one item may be filed in several of these bins.
            if (ensureDistinct) results = results.Distinct().ToList();
            return results;
        }
        /// <summary>
        /// returns all segments that exist within the same cell index this point
        /// </summary>
        public List<T> GetElements(double x, double y)
        {
            if (Raster.Contains(x, y))
            {
                var cellIndex = Raster.CellIndex(x, y);
                // This is the index's own list, not a copy, so changing it changes the index.
                return _bins[cellIndex];
            }
            else
                return new List<T>();
        }
        public List<T> GetElements(Point pt)
        {
            return GetElements(pt.X, pt.Y);
        }

        public List<T> GetElements(Segment segment, bool dedupe = true)
        {
            List<T> segmentList = new List<T>();
            int binCt = 0; // new, for performance
            // A segment that misses the grid is not rasterized, and the result is an empty list.
            if (segment.ClipToExtent(Raster))
            {
                Action<int> action = (int n) =>
                {
                    var bin = _bins[n];
                    if (!bin.IsNullOrEmpty())
                    {
                        binCt++;
                        segmentList.AddRange(bin);
                    }
                };
                segment.Rasterize(Raster, action);
            }
            // Distinct only runs when two or more non-empty bins contributed, because an item
            // filed in several bins repeats once per bin. A key added twice to the same bin still
            // comes back twice.
            if (binCt <= 1 || !dedupe) // optimization makes a huge diff
                return segmentList;
            else
                return segmentList.Distinct().ToList();
        }
        public List<T> GetElements(Polyline pline, bool dedupe = true)
        {
            List<T> segmentList = new List<T>();
            // The set keeps each bin once, even when several segments of the polyline pass through
            // it, so no bin's items are appended twice by the polyline itself.
            var intersectedBins = new HashSet<int>();

            // bin all segments on the query pline
            // and add the actual data in a second loop
            foreach (var seg in pline.Segments)
            {
                if (seg.ClipToExtent(Raster))
                {
                    seg.Rasterize(this.Raster, (n) => { intersectedBins.Add(n); });

                }
            }
            int binCt = 0;
            // now just look in the existent bins only
            foreach (var intersected in intersectedBins)
            {
                var bin = _bins[intersected];
                if (!bin.IsNullOrEmpty())
                {
                    binCt++;
                    segmentList.AddRange(bin);
                }
            }

            // Dedupe runs only when more than one non-empty bin was read.
            if (binCt <= 1 || !dedupe) // this optimization is huge, it will cut seconds off the elapsed time of larger rasers
                return segmentList;
            else
                return segmentList.Distinct().ToList();
        }
        public List<T> GetElements(Polygon pgon)
        {
            throw new Exception("Don't call this. It doesn't work. It's here to make sure you don't accidentally call the polyline version.");
        }
        /// <summary>
        /// For relatively short segments, this function is equivalent to retrieving the point (extent) index by performing a flat cell retrieval.
        /// For longer segments, the bins covered by a rectangle buffered by distance around the segment are returned.
        /// </summary>
        public List<T> GetElements(Segment segment, double distance, bool dedupe = true)
        {
            // A zero, negative or NaN distance is rejected.
            if (double.IsNaN(distance) || distance <= 0)
                throw new ArgumentException("distance");
            
            // Short segments use the buffered bounding box instead. For example, with cell size 10
            // a segment of length 35 is under 40 and takes this path.
            if (segment.Length < Raster.CellSize * 4)
            {
                return GetElements(segment.MinX - distance, segment.MaxX + distance, segment.MinY - distance, segment.MaxY + distance);
            }
            else
            {
                List<T> segmentList = new List<T>();

                // One flag per raster cell is allocated on every call, so the cost grows with the
                // whole grid rather than with the query size.
                var intersectedBins = new bool[Raster.Rows, Raster.Cols];
                
                int startRow = int.MaxValue, endRow = int.MinValue;

                // v runs along the segment and perp runs across it, both scaled to distance. The
                // corners below form a rectangle reaching distance past each end and each side of
                // the segment.
                var v = segment.UnitVector().Ratio(distance);
                var perp = segment.PerpendicularUnitVector().Ratio(distance);

                var c1 = segment.A.Translate(-v.X + perp.X, -v.Y + perp.Y);
                var c2 = segment.B.Translate(v.X + perp.X, v.Y + perp.Y);
                var c3 = segment.B.Translate(v.X - perp.X, v.Y - perp.Y);
                var c4 = segment.A.Translate(-v.X - perp.X, -v.Y - perp.Y);

                var seg1 = new Segment(c1, c2);
                var seg2 = new Segment(c2, c3);
                var seg3 = new Segment(c3, c4);
                var seg4 = new Segment(c4, c1);

                Action<Pixel> cellAction = (px) =>
                {
                    intersectedBins[px.Row, px.Column] = true;
                    if (px.Row < startRow)
                        startRow = px.Row;
                    if (px.Row > endRow)
                        endRow = px.Row;
                };

                seg1.Rasterize(Raster, cellAction);
                seg2.Rasterize(Raster, cellAction);
                seg3.Rasterize(Raster, cellAction);
                seg4.Rasterize(Raster, cellAction);


                // When the four edges marked no cell, startRow stays int.MaxValue and endRow
                // int.MinValue, so both row loops are skipped and an empty list is returned.
                for (int row = startRow; row <= endRow; row++)
                {
                    //This is the important part that fills between the gaps.
                    //First we find the lower and upper bounds
                    int rowBegin = -1, rowEnd = -1;
                    // Only the first and last marked columns matter. With a single marked column,
                    // rowEnd stays -1 and the fill loop below does nothing.
                    for (int col = 0; col < Raster.Cols; col++)
                    {
                        if (intersectedBins[row, col])
                        {
                            if (rowBegin == -1)
                                rowBegin = col;
                            else
                                rowEnd = col;
                        }
                    }
                    if (rowBegin != -1)
                    {
                        //Then we just fill with any cells between rowBegin and rowEnd
                        //There's a possibility that we catch a cell too many.
                        for (int col = rowBegin + 1; col < rowEnd; col++)
                            intersectedBins[row, col] = true;
                    }
                }

                int binCt = 0; // new, for performance
                for (int row = startRow; row <= endRow; row++)
                {
                    for (int col = 0; col < Raster.Cols; col++)
                    {
                        if (intersectedBins[row, col])
                        {
                            // This uses the same row-major layout as the bins, row * Cols + col.
                            var bin = _bins[row * Raster.Cols + col];

                            if (!bin.IsNullOrEmpty())
                            {
                                binCt++;
                                segmentList.AddRange(bin);
                            }
                        }
                    }
                }

                // This follows the same rule as the other queries: dedupe runs only when items may
                // repeat across two or more bins.
                if (binCt <= 1 || !dedupe) // this optimization is huge, it will cut seconds off the elapsed time of larger rasers
                    return segmentList;
                else
                    return segmentList.Distinct().ToList();
            }
        }

        public List<T> GetElements(double x, double y, double distance, bool dedupe = true)
        {
            // this is a much faster function because there's no need to rasterize like the other function
            return GetElements(x - distance, x + distance, y - distance, y + distance, dedupe);
        }
        public List<T> GetElements(Point ptm, double distance, bool dedupe = true)
        {
            return GetElements(ptm.X - distance, ptm.X + distance, ptm.Y - distance, ptm.Y + distance, dedupe);
        }
        

        List<T> ISpatialQuery<T>.GetElements(Point pt, double distance, out bool isApproximate)
        {
            isApproximate = true;
            // isApproximate is true because results are whole bins, which are candidates near the
            // query area rather than exact matches.
            return this.GetElements(pt, distance);
        }
        List<T> ISpatialQuery<T>.GetElements(Extent ext, out bool isApproximate)
        {
            isApproximate = true;
            return this.GetElements(ext);
        }

        public void GetBinRange(Extent ext, out List<int> completelyCoveredBins, out List<int> partiallyCoveredBins)
        {
            completelyCoveredBins = new List<int>();
            partiallyCoveredBins = new List<int>();
            // Partial coverage is requested, so every cell the extent touches ends up in one of
            // the two output lists.
            var range = Raster.GetPixelRange(ext, PixelRangeOptions.PartialPixelCovered);
            if (range.IsNull()) { return; }
            
            // so the pixelrange returns straight raster bins, without checking the extent
            // so here, keep in mind that the pixels coordinates are guaranteed to exist within the grid, but
            // that the extent may overlap any or all of the extrenal borders

            // edge bins are only partially covered when the extent does not reach past the raster edge on that side

            bool overlapsColMax = (ext.MaxY > this.Raster.MaxY);
            bool overlapsColMin = (ext.MinY < this.Raster.MinY);
            bool overlapsRowMin = (ext.MinX < this.Raster.MinX);
            bool overlapsRowMax = (ext.MaxX > this.Raster.MaxX);

            for (int row = range.MinRow; row <= range.MaxRow; row++)
            {
                // Edge rows and columns count as partial unless the extent reaches past the raster
                // edge on that side, in which case the whole edge cell lies inside it.
                bool isOnOverlappedRowEdge = ((row == range.MinRow) && !overlapsColMax) || ((row == range.MaxRow) && !overlapsColMin);
                for (int col = range.MinCol; col <= range.MaxCol; col++)
                {
                    // this should be relatively optimized...there's no need to check information that we know is already valid inside the range
                    var partialCoverage = isOnOverlappedRowEdge ||
                        ((col == range.MinCol) && !overlapsRowMin) ||
                        ((col == range.MaxCol) && !overlapsRowMax);
                    
                    if (partialCoverage)
                        partiallyCoveredBins.Add(Raster.CellIndex(row, col));
                    else
                        completelyCoveredBins.Add(Raster.CellIndex(row, col));
                }
            }
        }
        public void GetBinRange(Polygon pgon, out List<int> completelyCoveredBins, out List<int> partiallyCoveredBins)
        {
            completelyCoveredBins = new List<int>();
            partiallyCoveredBins = new List<int>();
            var ext = pgon.ComputeExtent();
            var range = Raster.GetPixelRange(ext, PixelRangeOptions.PartialPixelCovered);
            if (range.IsNull()) { return; }

            for (int row = range.MinRow; row <= range.MaxRow; row++)
            {
                for (int col = range.MinCol; col <= range.MaxCol; col++)
                {
                    var cell = this.Raster.CellExtent(row, col);
                    // Cells inside the bounding box but outside the polygon go in neither list.
                    if (pgon.Contains(cell)) // it's entirely contained by the polygon
                        completelyCoveredBins.Add(Raster.CellIndex(row, col));
                    else if (pgon.AreaIntersects(cell))  // overlaps the edge....test these for intersections
                        partiallyCoveredBins.Add(Raster.CellIndex(row, col));
                }
            }
        }


        public void GetBinRangeBuffered(Polygon pgon, double buffer, out List<int> completelyCoveredBins, out List<int> partiallyCoveredBins)
        {
            completelyCoveredBins = new List<int>();
            partiallyCoveredBins = new List<int>();
            var ext = pgon.ComputeExtent();
            ext = ext.Extend(buffer);
            
            // An extent that misses the grid leaves both lists empty.
            if (!this.Raster.Overlaps(ext.MinX, ext.MaxX, ext.MinY, ext.MaxY))
                return; // none of the bins are valid.

            // This index is built on the same raster, so its bin numbers match the bin numbers of
            // this index.
            var seg_si = new SpatialIndex<int>(this.Raster);
            // Each polygon edge is filed under its segment number; only whether a bin has any
            // entry is used below.
            for (int i = 0; i < pgon.SegmentCount; i++)
                seg_si.Add(pgon.Segments[i], i);

            var tin = pgon.ComputeTin();

            // Every bin of the grid is tested, not only those near the polygon.
            for (int b = 0; b <= seg_si.Bins.Count()-1; b++)
            {
                // the segment bins have any data, then the pixel center may be within a different (or theoretically 0) segment tin
                // leaving partials to be examined manually...so, add them as a partial
                if (seg_si.Bins[b].Count > 0)
                    partiallyCoveredBins.Add(b);
                else // otherwise, the center point determines inclusion
                {
                    var center = seg_si.Raster.CellCenter(b);
                    if (tin.ContainsPoint(center))
                        completelyCoveredBins.Add(b);
                    else if (buffer > 0 && seg_si.GetElements(center.X, center.Y, seg_si.Raster.CellSize / 2 + buffer, false).Count > 0)
                        partiallyCoveredBins.Add(b);
                }
            }
            return;

        }
        /// <summary>
        /// returns all segments that exist within the same cell index as the input query extent
        /// </summary>
        public List<T> GetElements(IExtent extent, bool dedupe = true)
        {
            return GetElements(extent.Extent, dedupe);
        }

        /// <summary>
        /// returns all segments that exist within the same cell index as the input query extent
        /// </summary>
        public List<T> GetElements(Extent extent, bool dedupe = true)
        {
            return GetElements(extent.MinX, extent.MaxX, extent.MinY, extent.MaxY, dedupe);
        }
        public List<T> GetElements(RasterDefinition raster, bool dedupe = true)
        {
            return GetElements(raster.Extent, dedupe);
        }
        public List<T> GetElements(double minX, double maxX, double minY, double maxY, bool dedupe = true)
        {
            List<T> elements = new List<T>();
            
            // a query that doesn't overlap the index has no elements
            if (!Raster.Overlaps(minX, maxX, minY, maxY))
                return elements;

            var range = Raster.GetPixelRange(minX, maxX, minY, maxY, PixelRangeOptions.PartialPixelCovered);
            // binCt counts only non-empty bins and drives the dedupe choice below.
            AddRange(range, elements, out int binCt);
            if (binCt <= 1 || !dedupe) // this optimization is huge, it will cut seconds off the elapsed time of larger rasers
                return elements;
            else
                return elements.Distinct().ToList();
        }

        #region Resizing
        public bool Resize(Extent ext)
        {
            // Two opposite corners are enough, since each call only grows the grid and the second
            // call keeps the growth from the first.
            return (this.Resize(ext.Left, ext.Top) && this.Resize(ext.Right, ext.Bot));
        }
        public bool Resize(Segment seg)
        {
            return (this.Resize(seg.A.X, seg.A.Y) && this.Resize(seg.B.X, seg.B.Y));
        }
        public bool Resize(Polyline pline)
        {
            return (this.Resize(pline.ComputeExtent()));
        }

        /// <summary>
        /// Calling this method will enlarge the size of the grid some each time until it has space to
        /// contain the double value. This is the recommended method to call to add new bins dynamically.
        /// </summary>
        public bool Resize(double x, double y)
        {
            // An inside point needs no change. The limit in MaxResizedBinCount is not raised by
            // resizing, so repeated growth toward far points eventually returns false.
            if (Raster.Contains(x, y)) { return true; }
            GetBinExpansion(x, y, out int left, out int right, out int up, out int down);
            return Resize(left, right, up, down);
        }

        /// <summary>
        /// Adds the given number of bins on the left, right, top and bottom, keeping the existing bins.
        /// Returns false if the new bin count would exceed MaxResizedBinCount.
        /// </summary>
        public bool Resize(int tilesLeft, int tilesRight, int tilesUp, int tilesDown)
        {
            // Tile counts are added to the current size. The new bin count is checked against
            // MaxResizedBinCount before anything changes, so a refused resize leaves the index as
            // it was.
            int cols = Raster.Cols + tilesLeft + tilesRight;
            int rows = Raster.Rows + tilesUp + tilesDown;
            int count = cols * rows;
            
            if (count > MaxResizedBinCount)
            {
                return false;
            }

            var left = this.Raster.Left;
            var top = this.Raster.Top;
            // Row 0 is the top row, so only left and up additions move the origin. For example,
            // Left 0, Top 10, cell size 2, with 3 tiles left and 1 up, gives origin (-6, 12).
            var newL = left - tilesLeft * Raster.CellSize;
            var newT = top + tilesUp * Raster.CellSize;
            
            var newGrid = new RasterDefinition(new Point(newL, newT), Raster.CellSize, rows, cols);
            // The item total before and after must match. With nonnegative tile counts every old
            // bin is carried over; a negative count would drop bins and throw when those bins held
            // items.
            int elementCreationCount = _bins.Sum(a => a.Count);
            List<T>[] newBins = new List<T>[count];
            
            for (int row = 0; row < rows; row++)
            {
                for (int col = 0; col < cols; col++)
                {
                    int newindex = row * cols + col;
                    // newRow and newCol are the old row and column of this cell. Cells added
                    // around the edge get fresh empty lists.
                    int newRow = row - tilesUp, newCol = col - tilesLeft;
                    if (newCol < 0 || newCol >= Raster.Cols || newRow < 0 || newRow >= Raster.Rows)
                    {
                        newBins[newindex] = new List<T>();
                    }
                    else
                    {
                        int oldindex = newRow * Raster.Cols + newCol;
                        // Old lists are moved, not copied, so every item stays in the same place
                        // on the map.
                        newBins[newindex] = _bins[oldindex];
                    }
                }
            }
            
            this.Raster = newGrid;
            this._bins = newBins;
            this._polyRasterizer = new PolygonRasterizer(newGrid);
            var total = _bins.Sum(a => a.Count);
            if (elementCreationCount != total)
                throw new Exception("Spatial Index resizing error.");
            return true;
        }
        /// <summary>
        /// Converts the new x and y value to the # of tiles required to contain the value
        /// (taking into account negative x and y addresses)
        /// and then compute the new bincount after the tiles would be added to the binCount
        /// </summary>
        public int NewBinCount(double addX, double addY)
        {
            // This is the same expansion Resize(x, y) would apply, so callers can compare it with
            // MaxResizedBinCount first. For example, a 10 by 10 grid with a point 2.5 cells left
            // and 1.2 cells above gives 13 columns by 12 rows, or 156 bins.
            GetBinExpansion(addX, addY, out int l, out int r, out int u, out int d);
            return ((this.Raster.Cols + l + r) * (this.Raster.Rows + u + d));
        }
        #endregion

        /// <summary>
        /// Determines the number of cell tiles that the x y point extends beyond the raster grid.
        /// </summary>
        private void GetBinExpansion(double x, double y, out int tilesLeft, out int tilesRight, out int tilesUp, out int tilesDown)
        {
            var cellsize = Raster.CellSize;
            if (x < Raster.Left)
            {
                var between = Raster.Left - x;
                // The count is rounded up so the point lands inside. For example, Left 0, cell
                // size 1 and x = -2.5 give 3 tiles and a new Left of -3.
                tilesLeft = (int)Math.Ceiling(between / cellsize);
                tilesRight = 0;
            }
            else if (x > Raster.Right)
            {
                var between = x - Raster.Right;
                tilesLeft = 0;
                tilesRight = (int)Math.Ceiling(between / cellsize);
            }
            else
            {
                tilesLeft = 0; tilesRight = 0;
            }
            // Below the bottom means tiles down, and above the top means tiles up. A value exactly
            // on an edge adds nothing.
            if (y < Raster.Bottom)
            {
                var between = Raster.Bottom - y;
                tilesUp = 0;
                tilesDown = (int)Math.Ceiling(between / cellsize);
            }
            else if (y > Raster.Top)
            {
                var between = y - Raster.Top;
                tilesUp = (int)Math.Ceiling(between / cellsize);
                tilesDown = 0;
            }
            else
            {
                tilesUp = 0; tilesDown = 0;
            }
        }

        /// <summary>
        /// Removes the key from the bin of the point.
        /// Do not mess with the point value. Remove it using your current reference to it.
        /// </summary>
        public void Delete(Point pt, T key)
        {
            // List.Remove drops only the first matching key in that bin. The point must map to the
            // same cell it was added with.
            _bins[Raster.CellIndex(pt)].Remove(key);
        }

        /// <summary>
        /// Removes the current data attached to a point in the index and adds the new in the proper bin (if necessary)
        /// Do not mess with the point value. Remove it using your current reference to it.
        /// </summary>
        /// <returns>False if the move could not be made because the index resizing would blow memory</returns>
        public bool TryMoveWithResize(Point prevPt, Point newPt, T key)
        {
            // The resize runs before the key is removed. If the resize is refused, this returns
            // false with the key still in the index.
            if (!this.Resize(newPt.X, newPt.Y))
                return false;
            _bins[Raster.CellIndex(prevPt)].Remove(key);
            return this.TryAddWithResize(newPt, key);
        }
        /// <summary>
        /// Replaces each key with the value returned by the modification
        /// </summary>
        public void ModifyKeys(Func<T, T> modification)
        {
            // A key filed in several bins is transformed once per bin, and each copy is replaced
            // independently.
            foreach (var listT in this.Bins)
                for (int i = 0; i < listT.Count; i++)
                    listT[i] = modification(listT[i]);
        }

        #region Tests
        public string Find(T item)
        {
            // This is a linear scan of every bin, and it reports only the first bin that holds the
            // item.
            for (int bin = 0; bin <= this.Bins.Count() - 1; bin++)
            {
                if (this.Bins[bin].Contains(item))
                {
                    var found = "Item " + item.ToString() + " found in bin " + bin.ToString() + ", at ";
                    var center = this.Raster.CellCenter(bin);
                    found += "(" + center.X.ToString() + "," + center.Y.ToString() + ")";

                    found += " (cellsize = " + this.Raster.CellSize.ToString() + ")";
                    return found;
                }
            }
            return "Item not found";
        }

        #endregion

    }
}
