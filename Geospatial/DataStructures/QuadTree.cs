/*
 * Stores values of type T at 2D coordinates in a grid of root bins held by RootBinLevel<T>, and
 * answers rectangle, circle, line and point queries, removals and bulk edits by passing them to
 * that grid. Constructors either build the root grid from given bounds or, in the three-int form,
 * leave it null until the first Insert creates a tiny grid around that point. Whenever the root
 * grid has more bins than the cap, ResizeGridLessBins merges it into fewer, larger bins, and
 * Insert stores whatever grid SetPoint returns. Most public methods first screen out the shared
 * NullQuadTree, a missing grid and NaN input, and return an empty or neutral result. Rectangle is
 * a separate immutable box with edge-inclusive tests.
 */
using Geospatial.Vectors;
using System;
using System.Collections.Generic;

namespace Geospatial.DataStructures
{
    /// <summary>
    /// Wrapper around a single replaceable root grid; every path that assigns _grid also refreshes
    /// RootBinCount from it.
    /// </summary>
    public class QuadTree<T>
    {
        /// <summary>
        /// Null only after the three-int constructor until the first Insert, so the query methods
        /// test for null before using it.
        /// </summary>
        private RootBinLevel<T> _grid;
        /// <summary>
        /// Copied from _grid.BinCount after each grid replacement, so it always describes the
        /// current root level.
        /// </summary>
        public int RootBinCount { get; private set; }
        /// <summary>
        /// Leaf bin size kept only for the deferred constructor, and read when the first Insert
        /// builds the grid.
        /// </summary>
        private int _proposedBinSize;
        /// <summary>
        /// Bins per dimension kept only for the deferred constructor, and read when the first
        /// Insert builds the grid.
        /// </summary>
        private int _proposedNumBins;
        /// <summary>
        /// Root bin cap, compared against in ResizeGridLessBins and passed to SetPoint on every
        /// insert.
        /// </summary>
        private int _maxBinsRoot;
        
        /// <summary>
        /// Returns whether the quadtree has changed since the last time you call it.
        /// You must call it once before the quad tree is modified to ensure that it reports correctly
        /// </summary>
        public bool Dirty 
        { 
            get 
            { 
                // With no grid yet there is nothing to report, and the getter returns false
                // without touching any state.
                if (_grid == null) return false;
                bool ret = _grid.Dirty;
                // Reading clears the flag, so two reads with no change in between give true and
                // then false; use PeekDirty to look without clearing.
                _grid.Dirty = false;
                return ret;
            } 
        }

        /// <summary>
        /// The first point gives left and bottom and the second gives right and top; unlike the
        /// double overloads this one does not test for NaN.
        /// </summary>
        public QuadTree(Point boundingBoLeft, Point boundingBoRight, int numBins, int binSize, int maxBins)
        {
            _grid = new RootBinLevel<T>(boundingBoLeft.X, boundingBoLeft.Y, boundingBoRight.X, boundingBoRight.Y, numBins, binSize);
            RootBinCount = _grid.BinCount;

            // Must be set before the cap check below, because ResizeGridLessBins loops until the
            // bin count is at or under this field.
            _maxBinsRoot = maxBins;

            //If we have by chance accidentally created a huge number of bins, we can remove most of them
            if (RootBinCount > _maxBinsRoot)
            {
                _grid = ResizeGridLessBins();
                RootBinCount = _grid.BinCount;
            }
        }

        public bool PeekDirty()
        {
            // Reports the same flag as Dirty but leaves it set.
            return _grid != null && _grid.Dirty;
        }

        /// <summary>
        /// Deferred form: no grid and no bounds yet, so queries return empty results and Left,
        /// Bottom, Right and Top return NaN until the first Insert.
        /// </summary>
        public QuadTree(int numBins, int binSize, int maxBins)
        {
            _maxBinsRoot = maxBins;

            _proposedBinSize = binSize;
            _proposedNumBins = numBins;
        }

        /// <summary>
        /// Constructs a quadtree for these bounds with default bin settings
        /// </summary>
        public QuadTree(Point boundingBoLeft, Point boundingBoRight)
        {
            // Defaults are 64 bins per dimension and 64 values per leaf bin, with the cap set to
            // 100 just below.
            _grid = new RootBinLevel<T>(boundingBoLeft.X, boundingBoLeft.Y, boundingBoRight.X, boundingBoRight.Y, 64, 64);
            RootBinCount = _grid.BinCount;

            // Any default grid that comes out above 100 root bins is shrunk by the check that
            // follows.
            _maxBinsRoot = 100;

            //If we have by chance accidentally created a huge number of bins, we can remove most of them
            if (RootBinCount > _maxBinsRoot)
            {
                _grid = ResizeGridLessBins();
                RootBinCount = _grid.BinCount;
            }
        }

        /// <summary>
        /// Constructs a quadtree for these bounds
        /// </summary>
        /// <param name="numBins">Number of bins in each dimension in the root level</param>
        /// <param name="binSize">Number of values that can fit in a leaf bin</param>
        /// <param name="maxBins">Caps the number of bins in the root level</param>
        public QuadTree(double BoundingBoxLeft, double BoundingBoxBottom, double BoundingBoxRight, double BoundingBoxTop, int numBins, int binSize, int maxBins)
        {
            // Only NaN is rejected here; other values go straight to RootBinLevel.
            if (double.IsNaN(BoundingBoxLeft) || double.IsNaN(BoundingBoxRight) || double.IsNaN(BoundingBoxTop) || double.IsNaN(BoundingBoxBottom))
            {
                throw new ArgumentException("Cannot have NaN as a bounds");
            }

            _grid = new RootBinLevel<T>(BoundingBoxLeft, BoundingBoxBottom, BoundingBoxRight, BoundingBoxTop, numBins, binSize);
            RootBinCount = _grid.BinCount;

            _maxBinsRoot = maxBins;

            //If we have by chance accidentally created a huge number of bins, we can remove most of them
            if (RootBinCount > _maxBinsRoot)
            {
                _grid = ResizeGridLessBins();
                RootBinCount = _grid.BinCount;
            }
        }

        /// <summary>
        /// Constructs a quadtree for these bounds with default bin settings
        /// </summary>
        /// <param name="BoundingBoxLeft">Left side of bounding box for data</param>
        /// <param name="BoundingBoxBottom">Bottom side of bounding box for data</param>
        /// <param name="BoundingBoxRight">Right side of bounding box for data</param>
        /// <param name="BoundingBoxTop">Top side of bounding box for data</param>
        public QuadTree(double BoundingBoxLeft, double BoundingBoxBottom, double BoundingBoxRight, double BoundingBoxTop)
        {
            if (double.IsNaN(BoundingBoxLeft) || double.IsNaN(BoundingBoxRight) || double.IsNaN(BoundingBoxTop) || double.IsNaN(BoundingBoxBottom))
            {
                throw new ArgumentException("Cannot have NaN as a bounds");
            }

            // Same defaults as the Point-based default constructor: 64 bins per dimension, leaf
            // size 64, cap 100.
            _grid = new RootBinLevel<T>(BoundingBoxLeft, BoundingBoxBottom, BoundingBoxRight, BoundingBoxTop, 64, 64);
            RootBinCount = _grid.BinCount;

            _maxBinsRoot = 100;

            //If we have by chance accidentally created a huge number of bins, we can remove most of them
            if (RootBinCount > _maxBinsRoot)
            {
                _grid = ResizeGridLessBins();
                RootBinCount = _grid.BinCount;
            }
        }

        public void Insert(double xCart, double yCart, T value)
        {
            // Writes to the shared NullQuadTree are dropped so the sentinel never gets a grid, and
            // NaN points are silently ignored.
            if (this == NullQuadTree || double.IsNaN(xCart) || double.IsNaN(yCart))
            {
                return;
            }

            if (_grid == null)
            {
                // The first point becomes the top-right corner of a 0.001-wide box; for example,
                // inserting (10, 20) gives bounds (9.999, 19.999) to (10, 20).
                _grid = new RootBinLevel<T>(xCart - .001, yCart - .001, xCart, yCart, _proposedNumBins, _proposedBinSize);
                RootBinCount = _grid.BinCount;
                //If we have by chance accidentally created a huge number of bins, we can remove most of them
                if (RootBinCount > _maxBinsRoot)
                {
                    _grid = ResizeGridLessBins();
                    RootBinCount = _grid.BinCount;
                }
            }

            // SetPoint receives the cap and returns the grid to keep, which is stored back so that
            // later calls use it.
            RootBinLevel<T> bins = _grid.SetPoint(xCart, yCart, value, _maxBinsRoot);
            _grid = bins;
            RootBinCount = _grid.BinCount;
        }

        /// <summary>
        /// Takes a grid and creates a new one with fewer, larger root bins
        /// </summary>
        private RootBinLevel<T> ResizeGridLessBins()
        {
            // Only the counts and the maximum edges change; MinX, MinY and BinSize are reused from
            // the current grid.
            int WorkingRow = _grid.RowCount;
            int WorkingCol = _grid.ColCount;
            int NewRowCount = WorkingRow;
            int NewColCount = WorkingCol;
            int NewBinCount = _grid.BinCount;
            double NewMaxX = _grid.MaxX;
            double NewMaxY = _grid.MaxY;

            // Each pass halves rows and columns and quarters the bin count, repeating until the
            // count is at or under the cap.
            while (NewBinCount > _maxBinsRoot)
            {
                double newGridSize;
                // The +1 here and the -1 below cancel, so the cell size is simply the current span
                // divided by the current count.
                double oldWidth = NewMaxX - _grid.MinX + 1;
                double oldHeight = NewMaxY - _grid.MinY + 1;
                // Cell size is taken along the dimension with more bins, or along x when the
                // counts are equal.
                if (NewColCount > NewRowCount)
                {
                    newGridSize = (oldWidth - 1) / NewColCount;
                }
                else if (NewColCount < NewRowCount)
                {
                    newGridSize = (oldHeight - 1) / NewRowCount;
                }
                else
                {
                    newGridSize = (oldWidth - 1) / NewColCount;
                }

                // An odd row count is padded with one extra row of cells above MaxY so that
                // halving is exact; each new row adds one bin per column.
                if (NewRowCount % 2 != 0)
                {
                    NewMaxY = NewMaxY + newGridSize;
                    NewRowCount++;
                    NewBinCount += NewColCount;
                }

                // Same padding for columns, added to the right of MaxX; it uses the row count as
                // already padded. Example: 15x15 = 225 bins, cap 100 → rows 16 (240 bins), cols 16
                // (256 bins), then halved to 8x8 = 64 bins, which ends the loop.
                if (NewColCount % 2 != 0)
                {
                    NewMaxX = NewMaxX + newGridSize;
                    NewColCount++;
                    NewBinCount += NewRowCount;
                }

                NewRowCount = NewRowCount / 2;
                NewColCount = NewColCount / 2;
                NewBinCount = NewBinCount / 4;
            }

            // Bounds grow only upward and rightward, so Right() and Top() can end up beyond the
            // bounds that were asked for.
            return new RootBinLevel<T>(_grid.MinX, _grid.MinY, NewMaxX, NewMaxY, NewBinCount, _grid.BinSize, NewColCount, NewRowCount, true);
        }

        /// <summary>
        /// Queries a rectangle, returning a partial cover and a full cover
        /// </summary>
        /// <param name="Left">Left side of rectangle</param>
        /// <param name="Bottom">Bottom side of rectangle</param>
        /// <param name="Right">Right side of rectangle</param>
        /// <param name="Top">Top side of rectangle</param>
        /// <param name="partialCover">Bins that only partially overlap with the rectangle</param>
        /// <param name="fullyCovered">Bins fully covered by the rectangle</param>
        public void QueryRectangle(double Left, double Bottom, double Right, double Top, out List<Bin<T>> partialCover, out List<Bin<T>> fullyCovered)
        {
            // On the guard path both out lists are new empty lists, so callers never receive null
            // from this wrapper.
            if (this == NullQuadTree || _grid == null || double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Top) || double.IsNaN(Bottom))
            {
                partialCover = new List<Bin<T>>();
                fullyCovered = new List<Bin<T>>();
                return;
            }

            _grid.QueryRectangle(Left, Bottom, Right, Top, out partialCover, out fullyCovered);
        }

        /// <summary>
        /// Gets all the values within specified rectangle
        /// </summary>
        /// <param name="Left">Left side of rectangle</param>
        /// <param name="Bottom">Bottom side of rectangle</param>
        /// <param name="Right">Right side of rectangle</param>
        /// <param name="Top">Top side of rectangle</param>
        /// <returns>List of values within rectangle</returns>
        public List<T> GetAllValuesWithinRectangle(double Left, double Bottom, double Right, double Top)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Top) || double.IsNaN(Bottom))
            {
                return new List<T>();
            }

            // Returns the stored values of type T rather than bins; the empty list on the guard
            // path is indistinguishable from a query that found nothing.
            return _grid.QueryRectangleReturnKeys(Left, Bottom, Right, Top);
        }

        public List<Point> GetAllCoordinatesWithinRectangle(double Left, double Bottom, double Right, double Top)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Top) || double.IsNaN(Bottom))
            {
                return new List<Point>();
            }

            // Same guard as the value query, but returns the stored coordinates.
            return _grid.QueryRectangleReturnCoordinates(Left, Bottom, Right, Top);
        }

        public List<Tuple<T,Point>> GetAllValuesAndCoordinatesWithinRectangle(double Left, double Bottom, double Right, double Top)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Top) || double.IsNaN(Bottom))
            {
                return new List<Tuple<T,Point>>();
            }

            // Each tuple pairs a value with its coordinate, which avoids running two separate
            // queries and matching up the results.
            return _grid.QueryRectangleReturnKeysAndCoordinates(Left, Bottom, Right, Top);
        }

        public int QueryRectangleValueCount(double Left, double Bottom, double Right, double Top)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Top) || double.IsNaN(Bottom))
            {
                return 0;
            }

            // Returns the count from the grid; the guard path gives 0.
            return _grid.QueryRectangleCount(Left, Bottom, Right, Top);
        }

        public int QueryRectangleValueRoughCount(double Left, double Bottom, double Right, double Top)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Top) || double.IsNaN(Bottom))
            {
                return 0;
            }

            // Calls a separate grid routine from QueryRectangleValueCount; the wrapper adds only
            // the guard, and the guard path gives 0.
            return _grid.QueryRectangleRoughCount(Left, Bottom, Right, Top);
        }

        public bool CoordinateExists(double xCart, double yCart)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart))
            {
                return false;
            }

            // True when the grid's point query returns at least one coordinate; the grid decides
            // what counts as a match.
            return _grid.QueryPointReturnCoordinate(xCart, yCart).Count != 0;
        }

        /// <summary>
        /// Queries bins within the circle, returning partial bins as well as bins fully within it
        /// </summary>
        /// <param name="xCenter">Center of query circle</param>
        /// <param name="yCenter">Center of query circle</param>
        /// <param name="radius">Radius of query circle</param>
        /// <param name="partialCover">Returned partially covered bins</param>
        /// <param name="fullyCovered">Returned fully covered bins</param>
        public void QueryCircle(double xCenter, double yCenter, double radius, out List<Bin<T>> partialCover, out List<Bin<T>> fullyCovered)
        {
            // NaN radius is screened here along with the centre, and the out lists are new and
            // empty on the guard path.
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCenter) || double.IsNaN(yCenter) || double.IsNaN(radius))
            {
                partialCover = new List<Bin<T>>();
                fullyCovered = new List<Bin<T>>();
                return;
            }
            _grid.QueryCircle(xCenter, yCenter, radius, out partialCover, out fullyCovered);
        }

        /// <summary>
        /// Gets all the keys for bins within the given circle, including bins that are partially covered
        /// </summary>
        /// <param name="xCenter">Center of query circle</param>
        /// <param name="yCenter">Center of query circle</param>
        /// <param name="radius">Radius of query circle</param>
        public List<T> GetAllValuesWithinCircle(double xCenter, double yCenter, double radius)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCenter) || double.IsNaN(yCenter) || double.IsNaN(radius))
            {
                return new List<T>();
            }

            // Returns values from the grid's circle query; empty on the guard path.
            return _grid.QueryCircleReturnKeys(xCenter, yCenter, radius);
        }

        public List<Point> GetAllCoordinatesWithinCircle(double xCenter, double yCenter, double radius)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCenter) || double.IsNaN(yCenter) || double.IsNaN(radius))
            {
                return new List<Point>();
            }

            return _grid.QueryCircleReturnCoordinates(xCenter, yCenter, radius);
        }

        public List<Tuple<T, Point>> GetAllValuesAndCoordinatesWithinCircle(double xCenter, double yCenter, double radius)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCenter) || double.IsNaN(yCenter) || double.IsNaN(radius))
            {
                return new List<Tuple<T, Point>>();
            }

            return _grid.QueryCircleReturnKeysAndCoordinates(xCenter, yCenter, radius);
        }

        /// <summary>
        /// On the guard path the distance is 0 and coords is a default Point, which looks like a
        /// hit at distance zero, so callers should check keys.Count instead.
        /// </summary>
        public void QueryCircleNearestPointToCenter(double xCenter, double yCenter, double radius, out double distanceBetweenPts, out List<T> keys, out Point coords)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCenter) || double.IsNaN(yCenter) || double.IsNaN(radius))
            {
                distanceBetweenPts = 0.0;
                keys = new List<T>();
                coords = new Point();
                return;
            }

            _grid.QueryCircleNearestPointToCenter(xCenter, yCenter, radius, out distanceBetweenPts, out keys, out coords);
        }

        /// <summary>
        /// Calls GetAllValuesFromPoint on the grid, a different routine from the one
        /// GetValueFromPoint below uses.
        /// </summary>
        public List<T> GetAllValuesFromPoint( double xCart, double yCart)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart))
            {
                return new List<T>();
            }

            return _grid.GetAllValuesFromPoint(xCart, yCart);
        }

        public List<T> GetValueFromPoint(double xCart, double yCart)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart))
            {
                return new List<T>();
            }
            
            // Calls QueryPointReturnKey on the grid; the guard path gives an empty list.
            return _grid.QueryPointReturnKey(xCart, yCart);
        }

        public List<T> GetAllValuesFromLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart1) || double.IsNaN(yCart1) || double.IsNaN(xCart2) || double.IsNaN(yCart2))
            {
                return new List<T>();
            }
            // Both endpoints are screened for NaN before the grid's line query runs.
            return _grid.QueryLineReturnKeys(xCart1, yCart1, xCart2, yCart2);
        }

        public List<Point> GetAllCoordinatesFromLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart1) || double.IsNaN(yCart1) || double.IsNaN(xCart2) || double.IsNaN(yCart2))
            {
                return new List<Point>();
            }

            return _grid.QueryLineReturnCoordinates(xCart1, yCart1, xCart2, yCart2);
        }

        public List<Tuple<T,Point>> GetAllValuesAndCoordinatesFromLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart1) || double.IsNaN(yCart1) || double.IsNaN(xCart2) || double.IsNaN(yCart2))
            {
                return new List<Tuple<T,Point>>();
            }

            return _grid.QueryLineReturnKeysAndCoordinates(xCart1, yCart1, xCart2, yCart2);
        }

        /// <summary>
        /// The guard path returns a new empty Bin rather than null.
        /// </summary>
        public Bin<T> QueryPoint(double xCart, double yCart)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart))
            {
                return new Bin<T>();
            }

            return _grid.QueryPoint(xCart, yCart);
        }

        public List<Bin<T>> GetAllLeafBins(double Left, double Bottom, double Right, double Top)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(Left) || double.IsNaN(Right) || double.IsNaN(Top) || double.IsNaN(Bottom))
            {
                return new List<Bin<T>>();
            }

            // Rectangle-limited form; the overload below covers the whole grid.
            return _grid.GetAllLeafBins(Left, Bottom, Right, Top);
        }

        public List<Bin<T>> GetAllLeafBins()
        {
            if (this == NullQuadTree || _grid == null) return new List<Bin<T>>();
            // Covers the whole grid by passing the grid's own bounds as the query rectangle.
            return _grid.GetAllLeafBins(_grid.MinX, _grid.MinY, _grid.MaxX, _grid.MaxY);
        }

        public Dictionary<Bin<T>, List<Bin<T>>> GetAllNeighborsOfBins()
        {
            if (this == NullQuadTree || _grid == null)
            {
                return new Dictionary<Bin<T>, List<Bin<T>>>();
            }

            // Returns an empty dictionary when the grid is missing or this is the sentinel.
            return _grid.GetAllNeighborsOfBins();
        }

        public List<Bin<T>> QueryLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            // Unlike the other line methods this guard does not test the endpoints for NaN, so
            // such values reach _grid.QueryLine.
            if (this == NullQuadTree || _grid == null)
            {
                return new List<Bin<T>>();
            }

            return _grid.QueryLine(xCart1, yCart1, xCart2, yCart2);
        }

        public List<T> RemoveCoordinate(double xCart, double yCart)
        {
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart))
            {
                return new List<T>();
            }
            // Returns the list the grid's RemovePoint gives for this coordinate, and an empty list
            // on the guard path.
            return _grid.RemovePoint(xCart, yCart);
        }

        public List<T> RemoveCoordinate(double xCart, double yCart, double error)
        {
            // The tolerance is screened for NaN along with the coordinate before
            // RemovePointWithError runs.
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart) || double.IsNaN(error))
            {
                return new List<T>();
            }
            return _grid.RemovePointWithError(xCart, yCart, error);
        }

        public bool RemoveCoordinate(double xCart, double yCart, double error, T value)
        {
            // This overload also takes a specific value and returns the grid's bool result; the
            // guard path returns false.
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart) || double.IsNaN(error))
            {
                return false;
            }

            return _grid.RemovePointWithError(xCart, yCart, error, value);
        }

        public bool RemoveCoordinate(double xCart, double yCart, T value)
        {
            // Exact-coordinate form of the value-specific removal; the guard path returns false.
            if (this == NullQuadTree || _grid == null || double.IsNaN(xCart) || double.IsNaN(yCart))
            {
                return false;
            }

            return _grid.RemovePoint(xCart, yCart, value);
        }

        public List<T> GetAllValuesFromBin(Bin<T> bin)
        {
            if (this == NullQuadTree || _grid == null)
            {
                return new List<T>();
            }

            // The bin is passed as given, and the grid resolves it.
            return _grid.GetAllValuesFromBin(bin);
        }

        /// <summary>
        /// Shared sentinel built by the deferred constructor with all-zero settings. Its _grid
        /// stays null because Insert refuses it, and methods test for it by reference.
        /// </summary>
        public static readonly QuadTree<T> NullQuadTree = new QuadTree<T>(0, 0, 0);

        public void ModifyKeysParallel(Func<T, T> modification)
        {
            if (this == NullQuadTree || _grid == null)
            {
                return;
            }

            // The wrapper adds only the guard; no check or conversion is applied to the function
            // here.
            _grid.ModifyKeysParallel(modification);
        }

        public void ModifyKeys(Func<T, T> modification)
        {
            if (this == NullQuadTree || _grid == null)
            {
                return;
            }

            // Same guard as ModifyKeysParallel, but calls the grid's ModifyKeys instead.
            _grid.ModifyKeys(modification);
        }

        public double Left()
        {
            if (this == NullQuadTree || _grid == null)
            {
                // NaN marks that no bounds exist yet, so callers can test with double.IsNaN before
                // using the value.
                return double.NaN;
            }

            return _grid.MinX;
        }

        public double Bottom()
        {
            if(this == NullQuadTree || _grid == null)
            {
                return double.NaN;
            }

            return _grid.MinY;
        }

        public double Right()
        {
            if(this == NullQuadTree || _grid == null)
            {
                return double.NaN;
            }

            // After a resize this may lie right of the requested right edge.
            return _grid.MaxX;
        }

        public double Top()
        {
            if(this == NullQuadTree || _grid == null)
            {
                return double.NaN;
            }

            // After a resize this may lie above the requested top edge.
            return _grid.MaxY;
        }
    }

    /// <summary>
    /// Axis-aligned box where y grows upward: Height is Top minus Bottom.
    /// </summary>
    public class Rectangle
    {
        public readonly double Left;
        public readonly double Right;
        public readonly double Top;
        public readonly double Bottom;

        public double Width { get { return Right - Left; } }
        public double Height { get { return Top - Bottom; } }

        /// <summary>
        /// Arguments come in the order left, right, top, bottom, which differs from QuadTree's
        /// left, bottom, right, top order.
        /// </summary>
        public Rectangle(double l, double r, double t, double b)
        {
            Left = l;
            Right = r;
            Top = t;
            Bottom = b;
        }

        /// <summary>
        /// Edges are inclusive, so a rectangle contains an equal copy of itself.
        /// </summary>
        public bool Contains(Rectangle other)
        {
            if (Left > other.Left)
                return false;

            if (Top < other.Top)
                return false;

            if (Right < other.Right)
                return false;

            if (Bottom > other.Bottom)
                return false;

            return true;
        }

        /// <summary>
        /// Points on an edge count as inside; for example, (0,10,10,0) contains (10, 5). A NaN
        /// coordinate fails every comparison and so is reported as contained.
        /// </summary>
        public bool Contains(double x, double y)
        {
            if (Left > x)
                return false;

            if (Top < y)
                return false;

            if (Right < x)
                return false;

            if (Bottom > y)
                return false;

            return true;
        }

        /// <summary>
        /// Touching edges count as intersecting; for example, (0,10,10,0) and (10,20,10,0) share x
        /// = 10 and return true.
        /// </summary>
        public bool Intersects(Rectangle other)
        {
            if (Right < other.Left)
                return false;

            if (Bottom > other.Top)
                return false;

            if (Left > other.Right)
                return false;

            if (Top < other.Bottom)
                return false;

            return true;
        }
    }
}
