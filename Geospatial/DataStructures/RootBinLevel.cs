/*
 * Keeps a grid of square Bin<T> cells over a rectangle. Each cell is the root of a tree of child
 * bins reached through FirstQuadrant to FourthQuadrant. Inserts, removals and point, line,
 * rectangle and circle queries are routed to the right cell. The constructors widen zero-width
 * extents, choose a row and column count and one shared side length, and number each bin from the
 * NextIDNumber counter. An insert outside the bounds makes ResizeGrid build a larger grid,
 * coarsening it by repeated halving when more than maxRootBins cells would be needed, and copy the
 * stored values across; SetPoint then returns that new instance, so callers must keep the returned
 * root. Region queries first sort bins into fully and partially covered lists, then take every
 * value from full bins and filtered values from partial ones.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Geospatial.DataStructures
{
    internal class RootBinLevel<T>
    {
        /// <summary>
        /// Source of bin IDs: each new top-level bin gets the result of Interlocked.Increment on
        /// this field, so a fresh instance numbers its bins from 1 and the numbers stay distinct
        /// even under concurrent creation.
        /// </summary>
        internal int NextIDNumber;
        /// <summary>
        /// Set to true by both constructors and by ResizeGrid.
        /// </summary>
        internal bool Dirty;
        /// <summary>
        /// The first constructor sets it to the top-level BinSideLen; the second constructor leaves
        /// it at its default of 0.
        /// </summary>
        internal double SmallestBinSideLength;
        #region Public Members

        /// <summary>
        /// Normally RowCount * ColCount; ResizeGrid overwrites it while it computes a coarser grid,
        /// after which it no longer matches RowCount * ColCount on this instance.
        /// </summary>
        public int BinCount { get; private set; }
        public int RowCount { get; private set; }
        public int ColCount { get; private set; }
        /// <summary>
        /// Bins are square, so this one value serves both axes; DetermineWhatBin divides x and y
        /// offsets by it to get the column and row.
        /// </summary>
        public double BinSideLen { get; private set; }
        /// <summary>
        /// MinX and MinY are the lower-left origin from which every bin index and bin center is
        /// measured.
        /// </summary>
        public double MinX { get; private set; }
        public double MinY { get; private set; }
        public double MaxX { get; private set; }
        public double MaxY { get; private set; }

        /// <summary>
        /// Passed unchanged to every Bin&lt;T&gt; created here and to the grid that ResizeGrid
        /// builds.
        /// </summary>
        public int BinSize { get; private set; }

        /// <summary>
        /// Width and height of the covered area, used by the bounds checks that guard every index
        /// calculation; the first constructor recomputes them from the widened MaxX and MaxY.
        /// </summary>
        private double _sizeX;
        private double _sizeY;

        /// <summary>
        /// Indexed [row, col]: the row follows y upward from MinY and the column follows x
        /// rightward from MinX. Entries stay null when the second constructor runs with createGrid
        /// false.
        /// </summary>
        public Bin<T>[,] BinArr { get; private set; }

        /// <summary>
        /// Lazily yields the top-level bins row by row, left to right within a row; child bins are
        /// not visited.
        /// </summary>
        public IEnumerable<Bin<T>> Bins 
        { 
            get
            {
                for (int i = 0; i < BinArr.GetLength(0); i++)
                {
                    for (int j = 0; j < BinArr.GetLength(1); j++)
                    {
                        yield return BinArr[i, j];
                    }
                }
            }
        }

        #endregion

        #region Constructors
        /// <summary>
        /// Sizes a grid from a requested bin count. Rows and columns follow the aspect ratio of the
        /// area, and every bin gets the same side. MaxX and MaxY are then pushed out so the grid
        /// ends on whole bins. Throws when a min exceeds its max.
        /// </summary>
        internal RootBinLevel(double minX, double minY, double maxX, double maxY, int numBins, int binSize)
        {
            Dirty = true;
            BinSize = binSize;

            // The second constructor has no such check; only this one rejects inverted bounds.
            if (minX > maxX || minY > maxY)
                throw new Exception("Min coordinates cannot be bigger than max coordinates.");

            // A single point needs only one bin; numBins = 1 falls into the one-by-one branch
            // further down.
            if (maxX == minX && maxY == minY)
                numBins = 1;

            // Widens a zero-width x range so sizes are nonzero and the ratio stays finite. For
            // example, 0 becomes [-0.01, 0.01] and 100 becomes [99, 101]. For -100, max*0.99 gives
            // -99 and min*1.01 gives -101, so for negative values max still ends above min.
            if (maxX == minX)
            {
                if (maxX == 0)
                {
                    maxX += 0.01;
                    minX -= 0.01;
                }
                else if (maxX > 0)
                {
                    maxX *= 1.01;
                    minX *= 0.99;
                }
                else
                {
                    maxX *= 0.99;
                    minX *= 1.01;
                }
            }

            // Same widening as for x, applied to a zero-height y range.
            if (maxY == minY)
            {
                if (maxY == 0)
                {
                    maxY += 0.01;
                    minY -= 0.01;
                }
                else if (maxY > 0)
                {
                    maxY *= 1.01;
                    minY *= 0.99;
                }
                else
                {
                    maxY *= 0.99;
                    minY *= 1.01;
                }
            }
            MinX = minX;
            MinY = minY;
            // Provisional sizes, used only for the aspect ratio; they are recomputed once the grid
            // has been extended to whole bins.
            _sizeX = maxX - minX;
            _sizeY = maxY - minY;


            /// This will cause the total size to change.

            MaxX = maxX;
            MaxY = maxY;

            int columns, rows;
            double ratio = _sizeX / _sizeY;

            if (numBins <= 1)
            {
                rows = 1;
                columns = 1;
                numBins = 1;
            }
            else if (minY == maxY)
            {
                rows = 1;
                columns = numBins;
            }
            else if (minX == maxX)
            {
                rows = numBins;
                columns = 1;
            }
            else
            {
                // Solving rows*cols = numBins with cols/rows = ratio gives rows =
                // sqrt(numBins/ratio). Example: a 100 by 50 area with 8 bins gives ratio 2 and
                // sqrt(8/2) = 2, so 4 columns and 2 rows. A 100 by 30 area with 10 bins gives
                // ratio 3.33 and gcd about 1.732, so floor(5.77) = 5 columns and 1 row. Flooring
                // can therefore give fewer bins than requested.
                double gcd = Math.Sqrt(numBins / ratio);
                columns = (int)Math.Floor(gcd * ratio);
                rows = (int)Math.Floor(gcd);

                // A very wide area can floor rows to zero. For example, ratio 100 with 4 bins
                // gives sqrt(0.04) = 0.2, so rows are 0; the whole request then becomes one row of
                // numBins columns. The columns == 0 case does the same for very tall areas.
                if (rows == 0)
                {
                    rows = 1;
                    columns = numBins;
                }
                else if (columns == 0)
                {
                    columns = 1;
                    rows = numBins;
                }

            }

            // BinCount reflects the floored layout, not the requested numBins (5 rather than 10 in
            // the 100 by 30 example).
            BinCount = rows * columns;
            RowCount = rows;
            ColCount = columns;
            BinArr = new Bin<T>[rows, columns];
            // Taking the larger per-axis size makes square bins that still reach both edges. For
            // 100 by 30 split into 5 by 1, max(20, 30) = 30.
            double widthOfBin = Math.Max((_sizeX / columns), (_sizeY / rows));
            BinSideLen = widthOfBin;
            SmallestBinSideLength = BinSideLen;

            // Extends the grid so it ends on whole bins. With 5 columns of side 30, MaxX moves
            // from 100 to 150. The sizes are recomputed so that later bounds checks match BinArr
            // exactly.
            MaxX = MinX + ColCount * BinSideLen;
            MaxY = MinY + RowCount * BinSideLen;
            _sizeX = MaxX - MinX;
            _sizeY = MaxY - MinY;

            /// Create Array.
            for (int i = 0; i < rows; i++)
            {
                for (int j = 0; j < columns; j++)
                {
                    // Bin (i, j) spans x from MinX + j*w to MinX + (j+1)*w and y from MinY + i*w
                    // to MinY + (i+1)*w. Only its center and side are handed to Bin<T>.
                    double xMinForBin = MinX + (j * widthOfBin);
                    double yMaxForBin = MinY + ((i + 1) * widthOfBin);
                    double xMaxForBin = xMinForBin + widthOfBin;
                    double yMinForBin = yMaxForBin - widthOfBin;
                    double xCenterForBin = (xMinForBin + xMaxForBin) / 2;
                    double yCenterForBin = (yMaxForBin + yMinForBin) / 2;

                    Geospatial.Vectors.Point boundsCenter = new Geospatial.Vectors.Point(xCenterForBin, yCenterForBin);
					// Each bin receives BinSize, its center, its side and the next ID from the
					// shared counter.
					BinArr[i, j] = new Bin<T>(binSize, boundsCenter, widthOfBin, Interlocked.Increment(ref NextIDNumber));
                }
            }
        }


        /// Only works for square binning
        internal RootBinLevel(double minX, double minY, double maxX, double maxY, int numBins, int binSize, int numCols, int numRows, bool createGrid)
		{
			// Builds a grid with caller-chosen row and column counts; ResizeGrid uses it this way.
			// Unlike the first constructor, this one checks no bounds order, does not extend MaxX
			// or MaxY to whole bins, and leaves SmallestBinSideLength untouched.
			Dirty = true;
			BinSize = binSize;

			// Degenerate ranges are widened exactly as in the first constructor.
			if (maxX == minX && maxY == minY)
				numBins = 1;

			if (maxX == minX)
			{
				if (maxX == 0)
				{
					maxX += 0.01;
					minX -= 0.01;
				}
				else if (maxX > 0)
				{
					maxX *= 1.01;
					minX *= 0.99;
				}
				else
				{
					maxX *= 0.99;
					minX *= 1.01;
				}
			}
			if (maxY == minY)
			{
				if (maxY == 0)
				{
					maxY += 0.01;
					minY -= 0.01;
				}
				else if (maxY > 0)
				{
					maxY *= 1.01;
					minY *= 0.99;
				}
				else
				{
					maxY *= 0.99;
					minY *= 1.01;
				}
			}
			MinX = minX;
			MinY = minY;
			_sizeX = maxX - minX;
			_sizeY = maxY - minY;

			/// This will cause the total size to change.
			MaxX = maxX;
			MaxY = maxY;
			double ratio = _sizeX / _sizeY;

			// The given numRows and numCols are replaced only in the degenerate cases below.
			// Otherwise they are used as passed, and numBins has no effect on BinCount.
			if (numBins <= 1)
			{
				numRows = 1;
				numCols = 1;
				numBins = 1;
			}
			else if (minY == maxY)
			{
				numRows = 1;
				numCols = numBins;
			}
			else if (minX == maxX)
			{
				numRows = numBins;
				numCols = 1;
			}
			
			else if (numRows == 0)
			{
				// A zero row count turns into one row of numBins columns; a zero column count,
				// below, turns into one column of numBins rows.
				numRows = 1;
				numCols = numBins;
			}
			else if (numCols == 0)
			{
				numCols = 1;
				numRows = numBins;
			}

			// BinCount comes from the row and column counts only, whatever numBins was passed.
			BinCount = numRows * numCols;
			RowCount = numRows;
			ColCount = numCols;
			BinArr = new Bin<T>[numRows, numCols];

			double widthOfBin;
			// The side comes from the axis with the larger count. Example: 3 columns and 1 row
			// over x from 0 to 150 gives 150/3 = 50. The other axis is not checked, so the bins
			// span numRows*widthOfBin vertically, which can differ from _sizeY.
			if (numCols >= numRows)
				widthOfBin = _sizeX / numCols;
			else
				widthOfBin = _sizeY / numRows;

			BinSideLen = widthOfBin;

			/// Create Array.
			if (createGrid)
			{
				// When createGrid is false this block is skipped and every BinArr entry stays
				// null.
				for (int i = 0; i < numRows; i++)
				{
					for (int j = 0; j < numCols; j++)
					{
						// The parameter minX holds the same value as MinX here, so bin placement
						// matches the first constructor's layout rule.
						double xMinForBin = minX + (j * widthOfBin);
						double yMaxForBin = minY + ((i + 1) * widthOfBin);
						double xMaxForBin = xMinForBin + widthOfBin;
						double yMinForBin = yMaxForBin - widthOfBin;
						double xCenterForBin = (xMinForBin + xMaxForBin) / 2;
						double yCenterForBin = (yMaxForBin + yMinForBin) / 2;

						Geospatial.Vectors.Point boundsCenter = new Geospatial.Vectors.Point(xCenterForBin, yCenterForBin);
						BinArr[i, j] = new Bin<T>(binSize, boundsCenter, widthOfBin, Interlocked.Increment(ref NextIDNumber));
					}
				}
			}
		}
		#endregion

		#region Public Member Functions

		/// <summary>
		/// Inserts a value and returns the root that now holds it. The result is this instance when
		/// the point fits, or a newly built, larger grid when it does not. Callers must replace
		/// their reference with the returned root, because the old grid does not receive the point.
		/// </summary>
		internal RootBinLevel<T> SetPoint(double xCart, double yCart, T value, int maxRootBins)
        {

            double xCartRelToBounds = xCart - MinX;
            double yCartRelToBounds = yCart - MinY;

            int xBin, yBin;
            RootBinLevel<T> root = this;

            // The far edges carry a 0.0001 margin, so a point within that distance of MaxX or MaxY
            // is treated as outside. This makes it trigger a resize instead of producing a floor
            // index equal to ColCount or RowCount.
            if(xCartRelToBounds < 0 || xCartRelToBounds >= _sizeX - 0.0001 || yCartRelToBounds < 0 || yCartRelToBounds >= _sizeY - 0.0001)
            {
                // The grid from ResizeGrid already contains every value copied from this one; only
                // the new point still has to be added, without a second bounds check.
                root = ResizeGrid(xCart, yCart, maxRootBins);
                root.SetPointNoFail(xCart, yCart, value);
            }
            else
            {
				// Example: MinX 0, MinY 0 and side 25 put (60, 30) at column floor(2.4) = 2 and
				// row floor(1.2) = 1, so BinArr[1, 2].
				DetermineWhatBin(xCart, yCart, out xBin, out yBin);
                Geospatial.Vectors.Point point = new Geospatial.Vectors.Point(xCart, yCart);
				// The root is passed to the bin with the value, so the bin can call back into this
				// grid while inserting.
				root.BinArr[yBin, xBin].InsertValue(this, point, value);
            }
            return root;
        }

        /// <summary>
        /// Has no bounds check, so the point must already lie inside this grid. SetPoint calls it
        /// only on a grid that ResizeGrid has built to cover the point.
        /// </summary>
        private void SetPointNoFail(double xCart, double yCart, T value)
        {
            double xCartRelToBounds = xCart - MinX;
            double yCartRelToBounds = yCart - MinY;
            int xBin, yBin;
            DetermineWhatBin(xCart, yCart, out xBin, out yBin);
            Geospatial.Vectors.Point point = new Geospatial.Vectors.Point(xCart, yCart);
            BinArr[yBin, xBin].InsertValue(this, point, value);
		}

        /// <summary>
        /// Returns what the covering top-level bin reports for the exact coordinate, and throws for
        /// any point outside the grid.
        /// </summary>
        internal List<T> GetAllValuesFromPoint(double xCart, double yCart)
        {
            double xCartRelToBounds = xCart - MinX;
            double yCartRelToBounds = yCart - MinY;

            // Uses strict bounds with no 0.0001 margin, unlike SetPoint.
            if (xCartRelToBounds < 0 || xCartRelToBounds >= _sizeX || yCartRelToBounds < 0 || yCartRelToBounds >= _sizeY)
                throw new Exception("Cannot get a point outside the grid.");

            int xBin, yBin;
            DetermineWhatBin(xCart, yCart, out xBin, out yBin);

            return BinArr[yBin, xBin].GetItemsFromBin(xCart, yCart);
        }

        /// <summary>
        /// Applies the modification to the stored keys of all top-level bins at once through
        /// Parallel.ForEach. The delegate can therefore run on several threads concurrently and
        /// must tolerate that.
        /// </summary>
        internal void ModifyKeysParallel(Func<T, T> modification)
        {
            List<T> ret = new List<T>();
            System.Threading.Tasks.Parallel.ForEach(this.Bins, (bin) =>
            {
                bin.DoModificationOnItemsFromBin(modification);
            });
        }

        /// <summary>
        /// The single-threaded counterpart of ModifyKeysParallel; bins are visited in Bins order.
        /// </summary>
        internal void ModifyKeys(Func<T, T> modification)
        {
            List<T> ret = new List<T>();
            foreach (var bin in Bins)
            {
                bin.DoModificationOnItemsFromBin(modification);
            }
        }
        

		/// <summary>
		/// Delegates straight to the bin; the grid state is not used.
		/// </summary>
		internal List<T> GetAllValuesFromBin(Bin<T> bin)
		{
            return bin.GetValues();
		}





        /// <summary>
        /// Removes one matching value at an exact coordinate. Returns false without touching any
        /// bin when the point is outside the strict bounds; otherwise returns the bin's own result.
        /// </summary>
        internal bool RemovePoint(double xCart, double yCart, T value)
        {
			double xCartRelToBounds = xCart - MinX;
			double yCartRelToBounds = yCart - MinY;

			if (xCartRelToBounds < 0 || xCartRelToBounds >= _sizeX || yCartRelToBounds < 0 || yCartRelToBounds >= _sizeY)
			{
                return false;
			}

			int xBin, yBin;
			DetermineWhatBin(xCart, yCart, out xBin, out yBin);
            Geospatial.Vectors.Point point = new Geospatial.Vectors.Point(xCart, yCart);

            return BinArr[yBin, xBin].RemoveValueWithCoordinates(this, point, value);
		}


        /// <summary>
        /// Removes everything stored at an exact coordinate. Returns null for an outside point;
        /// otherwise returns the list the bin reports.
        /// </summary>
        internal List<T> RemovePoint(double xCart, double yCart)
        {
            double xCartRelToBounds = xCart - MinX;
            double yCartRelToBounds = yCart - MinY;

            if (xCartRelToBounds < 0 || xCartRelToBounds >= _sizeX || yCartRelToBounds < 0 || yCartRelToBounds >= _sizeY)
            {
                return null;
            }

            int xBin, yBin;
            DetermineWhatBin(xCart, yCart, out xBin, out yBin);
            Geospatial.Vectors.Point point = new Geospatial.Vectors.Point(xCart, yCart);
            return BinArr[yBin, xBin].RemoveValueWithCoordinates(this, point);
        }

        /// <summary>
        /// Like RemovePoint, but the bin matches coordinates within the given error. The bounds
        /// check uses the same 0.0001 far-edge margin as SetPoint, so a point that close to MaxX or
        /// MaxY returns null.
        /// </summary>
        internal List<T> RemovePointWithError(double xCart, double yCart, double error)
        {
            double xCartRelToBounds = xCart - MinX;
            double yCartRelToBounds = yCart - MinY;

            if (xCartRelToBounds < 0 || xCartRelToBounds >= _sizeX - 0.0001 || yCartRelToBounds < 0 || yCartRelToBounds >= _sizeY - 0.0001)
            {
                return null;
            }

            int xBin, yBin;
            DetermineWhatBin(xCart, yCart, out xBin, out yBin);
            Geospatial.Vectors.Point point = new Geospatial.Vectors.Point(xCart, yCart);
            return BinArr[yBin, xBin].RemoveValueWithCoordinatesWithError(this, point, error);
        }

        /// <summary>
        /// Single-value form of the error-tolerant removal; it returns false outside the bounds,
        /// with the same far-edge margin.
        /// </summary>
        internal bool RemovePointWithError(double xCart, double yCart, double error, T value)
        {
			double xCartRelToBounds = xCart - MinX;
			double yCartRelToBounds = yCart - MinY;

			if (xCartRelToBounds < 0 || xCartRelToBounds >= _sizeX - 0.0001 || yCartRelToBounds < 0 || yCartRelToBounds >= _sizeY - 0.0001)
			{
				return false;
			}

			int xBin, yBin;
			DetermineWhatBin(xCart, yCart, out xBin, out yBin);
            Geospatial.Vectors.Point point = new Geospatial.Vectors.Point(xCart, yCart);
            return BinArr[yBin, xBin].RemoveValueWithCoordinatesWithError(this, point, error, value);
		}


		/// <summary>
		/// Collects non-empty leaf bins. When the rectangle lies strictly inside the grid, only the
		/// bins that QueryRectangle reports are walked. Otherwise every top-level bin is walked.
		/// </summary>
		internal List<Bin<T>> GetAllLeafBins(double left, double bottom, double right, double top)
        {
            List<Bin<T>> ret = new List<Bin<T>>();
            // All four comparisons are strict, so a rectangle that touches or passes any grid edge
            // takes the full-scan branch. GetAllNeighborsOfBins passes the exact grid bounds and
            // therefore always gets every non-empty leaf.
            if (left > this.MinX && bottom > this.MinY && right < this.MaxX && top < this.MaxY)
            {
                List<Bin<T>> partialRegion;
                List<Bin<T>> fullRegion;
                this.QueryRectangle(left, bottom, right, top, out partialRegion, out fullRegion);
                // Each reported bin contributes all of its non-empty leaves, with no further test
                // against the rectangle.
                partialRegion.ForEach((bin) => GetAllLeafBinsRoutine(ret, bin));
                fullRegion.ForEach((bin) => GetAllLeafBinsRoutine(ret, bin));
            }
            else
            {
                // Full scan: every top-level bin is expanded in row-major order.
                for (int i = 0; i < this.BinArr.GetLength(0); i++)
                {
                    for (int j = 0; j < this.BinArr.GetLength(1); j++)
                    {
                        var bin = this.BinArr[i, j];
                        GetAllLeafBinsRoutine(ret, bin);
                    }
                }
            }
            return ret;
        }

        /// <summary>
        /// Maps each non-empty leaf to the set of bins touching its sides or corners. Neighbors are
        /// found by probing with QueryPoint just outside each edge, stepping along that edge until
        /// the probed bins cover its length. Corner probes then pick up diagonal neighbors.
        /// </summary>
        internal Dictionary<Bin<T>, List<Bin<T>>> GetAllNeighborsOfBins()
        {
            Dictionary<Bin<T>, List<Bin<T>>> returnList = new Dictionary<Bin<T>, List<Bin<T>>>();
            var bins = this.GetAllLeafBins(this.MinX, this.MinY, this.MaxX, this.MaxY);
            // The smallest side among all leaves sets the probe offset, so no probe can jump past
            // the smallest bin.
            double minSideLen = this.BinSideLen;
            foreach (var bin in bins)
            {
                if (bin.SideLen < minSideLen)
                    minSideLen = bin.SideLen;
            }

            // A tenth of the smallest side is small enough to land inside the adjacent bin, not
            // one further away.
            double offsetNeeded = minSideLen / 10;

            foreach (var bin in bins)
            {
                double leftBordersBinSize = 0;
                double rightBordersBinSize = 0;
                double bottomBordersBinSize = 0;
                double topBordersBinSize = 0;

                var hs = new HashSet<Bin<T>>();

                // Leaf siblings under the same parent are added directly. When the angle between
                // the two center vectors is exactly 90, 270, 0 or 180, the matching side counter
                // is set to 1, so the probe loop for that side is skipped.
                if (bin.Parent != null)
                {
                    // The cast to object forces a reference comparison, so only the bin itself is
                    // excluded from its siblings.
                    var binSiblings = bin.Parent.AllChildren().Where((dimBin) => (object)dimBin != (object)bin && dimBin.IsLeafNode);
                    Geospatial.Vectors.Vector basisVector = new Geospatial.Vectors.Vector((float)bin.Center.X, (float)bin.Center.Y);
                    foreach (var binSibling in binSiblings)
                    {
                        Geospatial.Vectors.Vector otherVector = new Geospatial.Vectors.Vector((float)binSibling.Center.X, (float)binSibling.Center.Y);
                        var angleBetweenVectors = Geospatial.Vectors.Vector.AngleBetween(basisVector, otherVector);
                        if (angleBetweenVectors == 90)
                            leftBordersBinSize = 1;
                        else if (angleBetweenVectors == 270)
                            rightBordersBinSize = 1;
                        else if (angleBetweenVectors == 0)
                            topBordersBinSize = 1;
                        else if (angleBetweenVectors == 180)
                            bottomBordersBinSize = 1;

                        hs.Add(binSibling);
                    }
                }

                // Corners of the bin, computed from its center and half its side.
                Geospatial.Vectors.Point topLeft = new Geospatial.Vectors.Point(bin.Center.X - bin.SideLen / 2, bin.Center.Y + bin.SideLen / 2);
                Geospatial.Vectors.Point topRight = new Geospatial.Vectors.Point(bin.Center.X + bin.SideLen / 2, bin.Center.Y + bin.SideLen / 2);
                Geospatial.Vectors.Point bottomLeft = new Geospatial.Vectors.Point(bin.Center.X - bin.SideLen / 2, bin.Center.Y - bin.SideLen / 2);
                Geospatial.Vectors.Point bottomRight = new Geospatial.Vectors.Point(bin.Center.X + bin.SideLen / 2, bin.Center.Y - bin.SideLen / 2);

                double additionalDisplacement = 0;

                // Each counter adds neighbor side divided by this bin's side until it reaches 1.
                // Example: a bin of side 4 next to bins of side 2 takes two probes of 0.5 each. A
                // neighbor of side 8 adds 2 in one probe. A null probe, such as one at the grid
                // edge, ends the walk early.
                while (leftBordersBinSize < 1)
                {
                    // Probes just above the top edge, starting at the top-left corner and stepping
                    // right by each found neighbor's side.
                    var leftNeighbor = this.QueryPoint(topLeft.X + additionalDisplacement + offsetNeeded, topLeft.Y + offsetNeeded);
                    if (leftNeighbor == null)
                        break;
                    leftBordersBinSize += leftNeighbor.SideLen / bin.SideLen;
                    additionalDisplacement += leftNeighbor.SideLen;
                    hs.Add(leftNeighbor);
                }

                additionalDisplacement = 0;
                while (rightBordersBinSize < 1)
                {
                    // Probes just below the bottom edge, starting at the bottom-left corner and
                    // stepping right.
                    var rightNeighbor = this.QueryPoint(bottomLeft.X + additionalDisplacement + offsetNeeded, bottomLeft.Y - offsetNeeded);
                    if (rightNeighbor == null)
                        break;
                    rightBordersBinSize += rightNeighbor.SideLen / bin.SideLen;
                    additionalDisplacement += rightNeighbor.SideLen;
                    hs.Add(rightNeighbor);
                }

                additionalDisplacement = 0;
                while (bottomBordersBinSize < 1)
                {
                    // Probes just left of the left edge, starting at the bottom-left corner and
                    // stepping up.
                    var bottomNeighbor = this.QueryPoint(bottomLeft.X - offsetNeeded, bottomLeft.Y + additionalDisplacement + offsetNeeded);
                    if (bottomNeighbor == null)
                        break;
                    bottomBordersBinSize += bottomNeighbor.SideLen / bin.SideLen;
                    additionalDisplacement += bottomNeighbor.SideLen;
                    hs.Add(bottomNeighbor);
                }

                additionalDisplacement = 0;
                while (topBordersBinSize < 1)
                {
                    // Probes just right of the right edge, starting at the bottom-right corner and
                    // stepping up.
                    var topNeighbor = this.QueryPoint(bottomRight.X + offsetNeeded, bottomRight.Y + additionalDisplacement + offsetNeeded);
                    if (topNeighbor == null)
                        break;
                    topBordersBinSize += topNeighbor.SideLen / bin.SideLen;
                    additionalDisplacement += topNeighbor.SideLen;
                    hs.Add(topNeighbor);
                }


                // Diagonal probes, each one offset step outside a corner in both directions. The
                // HashSet keeps a bin already found by a side walk from being listed twice.
                var upperLeftBin = this.QueryPoint(topLeft.X - offsetNeeded, topLeft.Y + offsetNeeded);
                if (upperLeftBin != null)
                    hs.Add(upperLeftBin);

                // topLeft.Y equals topRight.Y, so this probe sits just beyond the top-right
                // corner.
                var upperRightBin = this.QueryPoint(topRight.X + offsetNeeded, topLeft.Y + offsetNeeded);
                if (upperRightBin != null)
                    hs.Add(upperRightBin);

                var lowerLeftBin = this.QueryPoint(bottomLeft.X - offsetNeeded, bottomLeft.Y - offsetNeeded);
                if (lowerLeftBin != null)
                    hs.Add(lowerLeftBin);

                var lowerRightBin = this.QueryPoint(bottomRight.X + offsetNeeded, bottomRight.Y - offsetNeeded);
                if (lowerRightBin != null)
                    hs.Add(lowerRightBin);

                // Dictionary.Add throws if the same bin appears twice in the leaf list.
                returnList.Add(bin, hs.ToList());
            }
            return returnList;
        }

        /// <summary>
        /// Breadth-first walk from one bin, appending every leaf that holds at least one item. The
        /// ChildrenHaveItems flags decide which children are followed, so subtrees flagged as empty
        /// are never visited.
        /// </summary>
        private void GetAllLeafBinsRoutine(List<Bin<T>> ret, Bin<T> bin)
        {
            Queue<Bin<T>> queue = new Queue<Bin<T>>();
            queue.Enqueue(bin);

            while (queue.Count > 0)
            {
                var @this = queue.Dequeue();
                // Null entries taken from the queue are skipped without expanding them.
                if (@this != null)
                {
                    // Interior nodes are never added themselves, but their flagged children are
                    // still queued below.
                    if (@this.IsLeafNode && (@this.Items != null) && (@this.Items.Count > 0))
                    {
                        ret.Add(@this);

                    }
                    // Children are queued first to fourth quadrant, so results come out level by
                    // level in that order.
                    if (@this.ChildrenHaveItems[0])
                        queue.Enqueue(@this.FirstQuadrant);

                    if (@this.ChildrenHaveItems[1])
                        queue.Enqueue(@this.SecondQuadrant);


                    if (@this.ChildrenHaveItems[2])
                        queue.Enqueue(@this.ThirdQuadrant);

                    if (@this.ChildrenHaveItems[3])
                        queue.Enqueue(@this.FourthQuadrant);
                }
            }
        }




        #endregion

        #region Major Helper Functions


        /// <summary>
        /// Given a coordinate, determines which bin exclusively contains that coordinate.
        /// </summary>
        /// <param name="xCart"></param>
        /// <param name="yCart"></param>
        /// <param name="binX">Column that contains the coordinate.</param>
        /// <param name="binY">Row that contains the coordinate.</param>
		private void DetermineWhatBin(double xCart, double yCart, out int binX, out int binY)
        {
			// Flooring the offset divided by the side gives the column and row. Example: MinX 0,
			// side 25 and x 60 give floor(2.4) = 2. Results are not clamped, so x below MinX gives
			// a negative index; callers check bounds before calling.
			binX = (int)(Math.Floor(((xCart - this.MinX) / this.BinSideLen)));
			binY = (int)(Math.Floor(((yCart - this.MinY) / this.BinSideLen)));
		}


		#endregion

		#region Query Logic

		#region Single Queries

		/// <summary>
		/// Returns the bin that the covering top-level bin reports for the point through
		/// GetBinUsingPoint, or null when the point is outside the grid.
		/// </summary>
		internal Bin<T> QueryPoint(double xCart, double yCart)
        {
            double xCartRelToBounds = xCart - MinX;
            double yCartRelToBounds = yCart - MinY;
            int row = 0;
            int col = 0;

            // The far-edge margin here is one whole coordinate unit, not 0.0001, so points within
            // 1 of MaxX or MaxY return null.
            if (xCartRelToBounds < 0 || xCartRelToBounds >= _sizeX - 1 || yCartRelToBounds < 0 || yCartRelToBounds >= _sizeY - 1)
            {
                return null;
            }
            DetermineWhatBin(xCart, yCart, out col, out row);
            // DetermineWhatBin is called with (col, row) as out arguments, matching its (binX,
            // binY) order, and the array is indexed [row, col].
            return this.BinArr[row, col].GetBinUsingPoint(xCart, yCart);
        }

        /// <summary>
        /// An outside point makes QueryPoint return null, and calling into null throws
        /// NullReferenceException; callers need a point inside the grid. The same holds for the two
        /// methods below.
        /// </summary>
        internal List<T> QueryPointReturnKey(double xCart, double yCart)
        {
            return this.QueryPoint(xCart, yCart).GetValuesInPoint(xCart, yCart);
        }

        internal List<Geospatial.Vectors.Point> QueryPointReturnCoordinate(double xCart, double yCart)
        {
            return this.QueryPoint(xCart, yCart).GetCoordinateInPoint(xCart, yCart);
        }

        internal List<Tuple<T, Geospatial.Vectors.Point>> QueryPointReturnKeyAndCoordinate(double xCart, double yCart)
        {
            return this.QueryPoint(xCart, yCart).GetValueAndCoordinateInPoint(xCart, yCart);
        }

        #endregion


        #region Line Queries

        /// <summary>
        /// Get all bins which intersect with the desired line.
        /// </summary>
        internal List<Bin<T>> QueryLine(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            // A zero-length line is answered by the one bin at that point; the list holds whatever
            // QueryPoint returns there, null included.
            List<Bin<T>> ret = new List<Bin<T>>();
			if (xCart1 == xCart2 && yCart1 == yCart2)
			{
				ret.Add(this.QueryPoint(xCart1, yCart2));
				return ret;
			}


			// The line is sampled into points by GeometryTools, and each sample is mapped to its
			// bin.
			var pointsOnLine = GeometryTools.GetPointsOnLine(xCart1, yCart1, xCart2, yCart2);

			foreach (var point in pointsOnLine)
			{
				var test = this.QueryPoint(point.X, point.Y);
				// Samples outside the grid, or inside the far-edge margin of QueryPoint, give null
				// and are dropped.
				if (test != null)
				{
					ret.Add(test);
				}
			}
            // Consecutive samples often fall in the same bin, so repeated bins are removed before
            // the result is returned.
            return ret.Distinct().ToList();
        }

        /// <summary>
        /// Can return duplicate T. Lines cannot be perfectly represents on a grid without edge cases.
        /// </summary>
        internal List<T> QueryLineReturnKeys(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            // Gathers values from every bin the line crosses, filtered by each bin against the
            // segment; a zero-length segment falls back to the point query.
            List<T> ret = new List<T>();
            if (xCart1 == xCart2 && yCart1 == yCart2)
            {
                return this.QueryPointReturnKey(xCart1, yCart2);
            }

            List<Bin<T>> intersectedBins = this.QueryLine(xCart1, yCart1, xCart2, yCart2);

            foreach (var bin in intersectedBins)
            {
                // A null result from a bin is treated as no values.
                List<T> binValues = bin.GetValuesWithinLine(xCart1, yCart1, xCart2, yCart2);
                if (binValues != null)
                    ret.AddRange(binValues);
            }
            return ret;
        }

        /// <summary>
        /// Coordinate form of QueryLineReturnKeys, with the same zero-length fallback and null
        /// skipping.
        /// </summary>
        internal List<Geospatial.Vectors.Point> QueryLineReturnCoordinates(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            List<Geospatial.Vectors.Point> ret = new List<Geospatial.Vectors.Point>();
            if (xCart1 == xCart2 && yCart1 == yCart2)
            {
                return this.QueryPointReturnCoordinate(xCart1, yCart2);
            }

            List<Bin<T>> intersectedBins = this.QueryLine(xCart1, yCart1, xCart2, yCart2);

            foreach (var bin in intersectedBins)
            {
                List<Geospatial.Vectors.Point> binValues = bin.GetCoordinatesWithinLine(xCart1, yCart1, xCart2, yCart2);
                if (binValues != null)
                    ret.AddRange(binValues);
            }
            return ret;
        }

        /// <summary>
        /// Pairs each value with its coordinate, otherwise behaving like QueryLineReturnKeys.
        /// </summary>
        internal List<Tuple<T, Geospatial.Vectors.Point>> QueryLineReturnKeysAndCoordinates(double xCart1, double yCart1, double xCart2, double yCart2)
        {
            List<Tuple<T, Geospatial.Vectors.Point>> ret = new List<Tuple<T, Geospatial.Vectors.Point>>();
            if (xCart1 == xCart2 && yCart1 == yCart2)
            {
                return this.QueryPointReturnKeyAndCoordinate(xCart1, yCart2);
            }

            List<Bin<T>> intersectedBins = this.QueryLine(xCart1, yCart1, xCart2, yCart2);

            foreach (var bin in intersectedBins)
            {
                List<Tuple<T, Geospatial.Vectors.Point>> binValues = bin.GetValuesAndCoordinatesWithinLine(xCart1, yCart1, xCart2, yCart2);
                if (binValues != null)
                    ret.AddRange(binValues);
            }
            return ret;
        }
        #endregion  


        #region Rectangle Queries
        /// <summary>
        ///  Given rectangle bounds, finds all the bins which intersect with the given rectangle.
        /// </summary>
        /// <param name="left"></param>
        /// <param name="bottom"></param>
        /// <param name="right"></param>
        /// <param name="top"></param>
        /// <param name="partialCover"></param>
        /// <param name="fullyCovered"></param>
        internal void QueryRectangle(double left, double bottom, double right, double top, out List<Bin<T>> partialCover, out List<Bin<T>> fullyCovered)
        {
            // The rectangle must have left <= right and bottom <= top, and positive width and
            // height. A vertical or horizontal segment and a single point are both rejected.
            partialCover = new List<Bin<T>>(); fullyCovered = new List<Bin<T>>();
            if (left > right || bottom > top)
            {
                throw new Exception("Bad query bounds.");
            }
            if ((left == right && top != bottom) || (left != right && top == bottom))
            {
                throw new Exception("Bad query bounds.");
            }
            if (left == right && bottom == top)
            {
                throw new Exception("Bad query bounds.");
            }

            // Walks every top-level bin and hands to DeterminePartialOrFullChildren each one that
            // overlaps the rectangle, classifying first by x, then by y. Example with side 25 and
            // query x from 30 to 60: the bin spanning 0 to 25 is skipped, 25 to 50 straddles left,
            // 50 to 75 straddles right, and 75 to 100 is skipped.
            for (int i = 0; i < this.RowCount; i++)
            {
                for (int j = 0; j < this.ColCount; j++)
                {
                    // A bin whose left edge lies left of the query and whose right edge passes it
                    // straddles the left boundary. A bin that ends at or before left fails the
                    // inner test and is skipped.
                    if (this.BinArr[i, j].Center.X - BinSideLen / 2 < left)
                    {
                        if (this.BinArr[i, j].Center.X + BinSideLen / 2 > left)
                        {
                            // Within the straddling column, a bin counts if it crosses top,
                            // crosses bottom, or sits between them. A bin covering the whole query
                            // height passes the first test.
                            if (this.BinArr[i, j].Center.Y + BinSideLen / 2 > top && this.BinArr[i, j].Center.Y - BinSideLen / 2 < top)
                            {
                                this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                            }
                            else if (this.BinArr[i, j].Center.Y + BinSideLen / 2 > bottom && this.BinArr[i, j].Center.Y - BinSideLen / 2 < bottom)
                            {
                                this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                            }
                            else if (this.BinArr[i, j].Center.Y + BinSideLen / 2 <= top && this.BinArr[i, j].Center.Y - BinSideLen / 2 >= bottom)
                            {
                                this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                            }
                        }
                    }
                    else if (this.BinArr[i, j].Center.X + BinSideLen / 2 > right)
                    {
                        // A bin starting at or beyond the right boundary lies wholly to the right
                        // and is skipped.
                        if (this.BinArr[i, j].Center.X - BinSideLen / 2 >= right)
                        {
                            /// Skip iteration
                            continue;
                        }

                        // This bin straddles the right boundary, and the same three y tests as for
                        // the left edge apply.
                        if (this.BinArr[i, j].Center.Y + BinSideLen / 2 > top &&
                               this.BinArr[i, j].Center.Y - BinSideLen / 2 < top)
                        {
                            this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                        }
                        else if (this.BinArr[i, j].Center.Y + BinSideLen / 2 > bottom && this.BinArr[i, j].Center.Y - BinSideLen / 2 < bottom)
                        {
                            this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                        }
                        else if (this.BinArr[i, j].Center.Y + BinSideLen / 2 <= top && this.BinArr[i, j].Center.Y - BinSideLen / 2 >= bottom)
                        {
                            this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                        }
                    }
                    else if (this.BinArr[i, j].Center.Y + BinSideLen / 2 > top && this.BinArr[i, j].Center.Y - BinSideLen / 2 < top)
                    {
                        // Bins lying between left and right in x need only overlap the query's y
                        // range.
                        this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                    }
                    else if (this.BinArr[i, j].Center.Y + BinSideLen / 2 > bottom && this.BinArr[i, j].Center.Y - BinSideLen / 2 < bottom)
                    {
                        this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                    }
                    else if (this.BinArr[i, j].Center.Y + BinSideLen / 2 <= top && this.BinArr[i, j].Center.Y - BinSideLen / 2 >= bottom)
                    {
                        this.BinArr[i, j].DeterminePartialOrFullChildren(left, bottom, right, top, ref partialCover, ref fullyCovered);
                    }

                }
            }
        }

        /// <summary>
        /// Validates the bounds before doing any work. Fully covered bins then contribute all their
        /// values, and partially covered bins only those inside the rectangle. Null lists from bins
        /// are skipped.
        /// </summary>
        internal List<T> QueryRectangleReturnKeys(double left, double bottom, double right, double top)
        {
            List<T> ret = new List<T>();

            if (left > right || bottom > top)
            {
                throw new Exception("Bad query bounds.");
            }
            if ((left == right && top != bottom) || (left != right && top == bottom))
            {
                throw new Exception("Bad query bounds.");
            }
            if (left == right && bottom == top)
            {
                throw new Exception("Bad query bounds.");
            }

            List<Bin<T>> partialCover, fullyCovered;
            this.QueryRectangle(left, bottom, right, top, out partialCover, out fullyCovered);

            // Values from fully covered bins need no per-point test.
            foreach (var innerLeaves in fullyCovered)
            {
                List<T> possibleKeys = innerLeaves.GetValues();
                if (possibleKeys != null)
                    ret.AddRange(possibleKeys);
            }

            // Bins on the boundary filter their values against the rectangle.
            foreach (var edgeLeaves in partialCover)
            {
                List<T> possibleKeys = edgeLeaves.GetValuesWithinRectangle(left, bottom, right, top);
                if (possibleKeys != null)
                    ret.AddRange(possibleKeys);
            }
            return ret;
        }

        /// <summary>
        /// Coordinate form of QueryRectangleReturnKeys, with the same validation and full/partial
        /// split.
        /// </summary>
        internal List<Geospatial.Vectors.Point> QueryRectangleReturnCoordinates(double left, double bottom, double right, double top)
        {
            List<Geospatial.Vectors.Point> ret = new List<Geospatial.Vectors.Point>();

            if (left > right || bottom > top)
            {
                throw new Exception("Bad query bounds.");
            }
            if ((left == right && top != bottom) || (left != right && top == bottom))
            {
                throw new Exception("Bad query bounds.");
            }
            if (left == right && bottom == top)
            {
                throw new Exception("Bad query bounds.");
            }

            List<Bin<T>> partialCover, fullyCovered;
            this.QueryRectangle(left, bottom, right, top, out partialCover, out fullyCovered);

            foreach (var innerLeaves in fullyCovered)
            {
                List<Geospatial.Vectors.Point> possibleCoordinates = innerLeaves.GetCoordinatesFromBin();
                if (possibleCoordinates != null)
                    ret.AddRange(possibleCoordinates);
            }

            foreach (var edgeLeaves in partialCover)
            {
                List<Geospatial.Vectors.Point> possibleCoordinates = edgeLeaves.GetCoordinatesWithinRectangle(left, bottom, right, top);
                if (possibleCoordinates != null)
                    ret.AddRange(possibleCoordinates);
            }
            return ret;
        }

        /// <summary>
        /// Value and coordinate pairs, gathered the same way as QueryRectangleReturnKeys.
        /// </summary>
        internal List<Tuple<T, Geospatial.Vectors.Point>> QueryRectangleReturnKeysAndCoordinates(double left, double bottom, double right, double top)
        {
            List<Tuple<T, Geospatial.Vectors.Point>> ret = new List<Tuple<T, Geospatial.Vectors.Point>>();

            if (left > right || bottom > top)
            {
                throw new Exception("Bad query bounds.");
            }
            if ((left == right && top != bottom) || (left != right && top == bottom))
            {
                throw new Exception("Bad query bounds.");
            }
            if (left == right && bottom == top)
            {
                throw new Exception("Bad query bounds.");
            }

            List<Bin<T>> partialCover, fullyCovered;
            this.QueryRectangle(left, bottom, right, top, out partialCover, out fullyCovered);

            foreach (var innerLeaves in fullyCovered)
            {
                List<Tuple<T, Geospatial.Vectors.Point>> possibleValuesCoordinatePair = innerLeaves.GetValuesAndCoordinatesFromBin();
                if (possibleValuesCoordinatePair != null)
                    ret.AddRange(possibleValuesCoordinatePair);
            }

            foreach (var edgeLeaves in partialCover)
            {
                List<Tuple<T, Geospatial.Vectors.Point>> possibleValuesCoordinatePair = edgeLeaves.GetValuesAndCoordinatesWithinRectangle(left, bottom, right, top);
                if (possibleValuesCoordinatePair != null)
                    ret.AddRange(possibleValuesCoordinatePair);
            }

            return ret;
        }

        /// <summary>
        /// Exact count: full bins add their total count, and partial bins count only values inside
        /// the rectangle.
        /// </summary>
        internal int QueryRectangleCount(double left, double bottom, double right, double top)
        {
            if (left > right || bottom > top)
            {
                throw new Exception("Bad query bounds.");
            }
            if ((left == right && top != bottom) || (left != right && top == bottom))
            {
                throw new Exception("Bad query bounds.");
            }
            if (left == right && bottom == top)
            {
                throw new Exception("Bad query bounds.");
            }

            int count = 0;
            List<Bin<T>> partialCover, fullyCovered;
            this.QueryRectangle(left, bottom, right, top, out partialCover, out fullyCovered);

            foreach (var innerLeaves in fullyCovered)
            {
                count += innerLeaves.GetCountValuesFromBin();
            }

            foreach (var edgeLeaves in partialCover)
            {
                count += edgeLeaves.GetNumberOfValuesWithinRectangle(left, bottom, right, top);
            }
            return count;
        }

        /// <summary>
        /// Same as QueryRectangleCount, except partial bins supply GetRoughNumValuesFromBin, so the
        /// total can differ from the exact count.
        /// </summary>
        internal int QueryRectangleRoughCount(double left, double bottom, double right, double top)
        {
            if (left > right || bottom > top)
            {
                throw new Exception("Bad query bounds.");
            }
            if ((left == right && top != bottom) || (left != right && top == bottom))
            {
                throw new Exception("Bad query bounds.");
            }
            if (left == right && bottom == top)
            {
                throw new Exception("Bad query bounds.");
            }

            int count = 0;
            List<Bin<T>> partialCover, fullyCovered;
            this.QueryRectangle(left, bottom, right, top, out partialCover, out fullyCovered);

            foreach (var innerLeaves in fullyCovered)
            {
                count += innerLeaves.GetCountValuesFromBin();
            }

            foreach (var edgeLeaves in partialCover)
            {
                count += edgeLeaves.GetRoughNumValuesFromBin(left, bottom, right, top);
            }
            return count;
        }
        #endregion
        #region Circle Queries

        /// <summary>
        /// Sorts top-level bins into those fully inside the circle and those that only intersect
        /// it. Each bin's own SideLen is used, and unlike QueryRectangle, child bins are not
        /// examined here.
        /// </summary>
        internal void QueryCircle(double xCenter, double yCenter, double radius, out List<Bin<T>> partialCover, out List<Bin<T>> fullyCovered)
        {
            partialCover = new List<Bin<T>>(); fullyCovered = new List<Bin<T>>();

            if (radius < 0)
            {
                throw new Exception("Bad query bounds.");
            }
            // A zero radius is rejected just like a negative one.
            if (radius == 0)
            {
                throw new Exception("Bad query bounds.");
            }


            Geospatial.Vectors.Point circleCenter = new Geospatial.Vectors.Point(xCenter, yCenter);
            for (int i = 0; i < this.RowCount; i++)
            {
                for (int j = 0; j < this.ColCount; j++)
                {
                    // Bins that do not touch the circle go into neither list.
                    if (GeometryTools.CheckIfSquareAndCircleInteresct(circleCenter, radius, 
                        this.BinArr[i, j].Center, this.BinArr[i, j].SideLen))
                    {
                        if (GeometryTools.CheckIfSquareIsCompletelyInsideCircle(circleCenter, radius, 
                            this.BinArr[i, j].Center, this.BinArr[i, j].SideLen))
                        {
                            fullyCovered.Add(this.BinArr[i, j]);
                        }
                        else
                        {
                            partialCover.Add(this.BinArr[i, j]);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Collects every value from fully covered bins and the values within the radius from
        /// partial bins. It throws for a non-positive radius before any bin is read.
        /// </summary>
        internal List<T> QueryCircleReturnKeys(double xCenter, double yCenter, double radius)
        {
            List<T> ret = new List<T>();
            if (radius < 0)
            {
                throw new Exception("Bad query bounds.");
            }
            if (radius == 0)
            {
                throw new Exception("Bad query bounds.");
            }

            List<Bin<T>> partialCover, fullyCovered;
            this.QueryCircle(xCenter, yCenter, radius, out partialCover, out fullyCovered);

            foreach (var innerLeaves in fullyCovered)
            {
                List<T> possibleKeys = innerLeaves.GetValues();
                if (possibleKeys != null)
                    ret.AddRange(possibleKeys);
            }

            foreach (var edgeLeaves in partialCover)
            {
                List<T> possibleKeys = edgeLeaves.GetValuesWithinCircle(xCenter, yCenter, radius);
                if (possibleKeys != null)
                    ret.AddRange(possibleKeys);
            }

            return ret;
        }

        /// <summary>
        /// Coordinate form of QueryCircleReturnKeys, with the same validation.
        /// </summary>
        internal List<Geospatial.Vectors.Point> QueryCircleReturnCoordinates(double xCenter, double yCenter, double radius)
        {
            List<Geospatial.Vectors.Point> ret = new List<Geospatial.Vectors.Point>();
            if (radius < 0)
            {
                throw new Exception("Bad query bounds.");
            }
            if (radius == 0)
            {
                throw new Exception("Bad query bounds.");
            }

            List<Bin<T>> partialCover, fullyCovered;
            this.QueryCircle(xCenter, yCenter, radius, out partialCover, out fullyCovered);

            foreach (var innerLeaves in fullyCovered)
            {
                List<Geospatial.Vectors.Point> possibleCoordinates = innerLeaves.GetCoordinatesFromBin();
                if (possibleCoordinates != null)
                    ret.AddRange(possibleCoordinates);
            }

            foreach (var edgeLeaves in partialCover)
            {
                List<Geospatial.Vectors.Point> possibleCoordinates = edgeLeaves.GetCoordinatesWithinCircle(xCenter, yCenter, radius);
                if (possibleCoordinates != null)
                    ret.AddRange(possibleCoordinates);
            }

            return ret;
        }

        /// <summary>
        /// Value and coordinate pairs, gathered the same way as QueryCircleReturnKeys.
        /// </summary>
        internal List<Tuple<T, Geospatial.Vectors.Point>> QueryCircleReturnKeysAndCoordinates(double xCenter, double yCenter, double radius)
        {
            List<Tuple<T, Geospatial.Vectors.Point>> ret = new List<Tuple<T, Geospatial.Vectors.Point>>();
            if (radius < 0)
            {
                throw new Exception("Bad query bounds.");
            }
            if (radius == 0)
            {
                throw new Exception("Bad query bounds.");
            }

            List<Bin<T>> partialCover, fullyCovered;
            this.QueryCircle(xCenter, yCenter, radius, out partialCover, out fullyCovered);

            foreach (var innerLeaves in fullyCovered)
            {
                List<Tuple<T, Geospatial.Vectors.Point>> possibleValueCoordinatePair = innerLeaves.GetValuesAndCoordinatesFromBin();
                if (possibleValueCoordinatePair != null)
                    ret.AddRange(possibleValueCoordinatePair);
            }

            foreach (var edgeLeaves in partialCover)
            {
                List<Tuple<T, Geospatial.Vectors.Point>> possibleValueCoordinatePair = edgeLeaves.GetValuesAndCoordinatesWithinCircle(xCenter, yCenter, radius);
                if (possibleValueCoordinatePair != null)
                    ret.AddRange(possibleValueCoordinatePair);
            }

            return ret;
        }

        /// <summary>
        /// Finds the stored coordinate closest to the center among every coordinate in the bins the
        /// circle touches, and returns its distance, coordinate and the values stored there. A
        /// non-positive radius throws inside QueryCircle.
        /// </summary>
        internal void QueryCircleNearestPointToCenter(
            double xCenter, double yCenter, double radius, out double distanceBetweenPts, out List<T> keys, out Geospatial.Vectors.Point coords
            )
        {
            List<Bin<T>> partialCover, fullyCover;
            this.QueryCircle(xCenter, yCenter, radius, out partialCover, out fullyCover);
            Geospatial.Vectors.Point pt_to_use = new Geospatial.Vectors.Point(xCenter, yCenter);

            Geospatial.Vectors.Point closestPoint = default(Geospatial.Vectors.Point);
            Bin<T> closesBin = null;
            
            // Stays at double.MaxValue until some stored coordinate is seen, which is how the
            // no-result case is detected below.
            double minimum = double.MaxValue;


            // Fully covered bins are scanned first. With the strict less-than, the first point
            // found at a given distance is kept on ties.
            foreach (var bin in fullyCover)
            {
                List<Geospatial.Vectors.Point> allPossibleValues = bin.GetCoordinatesFromBin();
                if(allPossibleValues != null)
                {
					foreach (var pt in allPossibleValues)
					{
						double dist = GeometryTools.EuclideanDistance(pt_to_use, pt);
						if (dist < minimum)
						{
							minimum = dist;
							closestPoint = pt;
							closesBin = bin;
						}
					}
				}
			}

			// All coordinates of partially covered bins are compared too, without a radius filter.
			foreach (var bin in partialCover)
			{
				List<Geospatial.Vectors.Point> allPossibleValues = bin.GetCoordinatesFromBin();
                if(allPossibleValues != null)
                {
					foreach (var pt in allPossibleValues)
					{
						double dist = GeometryTools.EuclideanDistance(pt_to_use, pt);
						if (dist < minimum)
						{
							minimum = dist;
							closestPoint = pt;
							closesBin = bin;
						}
					}
				}
			}

            // The values are re-read from the winning bin at the winning coordinate, so every
            // value stored at that coordinate is returned.
            if(minimum != double.MaxValue)
            {
				keys = closesBin.GetValuesInPoint(closestPoint.X, closestPoint.Y);
				distanceBetweenPts = minimum;
				coords = closestPoint;
			}
            else{
				// When nothing is found, keys is empty, the distance is double.MaxValue and coords
				// is the default Point.
				keys = new List<T>();
				distanceBetweenPts = minimum;
				coords = closestPoint;
			}
        }

        #endregion


        /// <summary>
        /// Builds a grid that also covers (xCart, yCart) by adding whole bins of the current side
        /// on each side the point falls beyond. When the new total would exceed maxRootBins, the
        /// counts are halved until they fit and the bins grow to cover the same area. Every stored
        /// value is then reinserted into the new grid, which is returned.
        /// </summary>
        private RootBinLevel<T> ResizeGrid(double xCart, double yCart, int maxRootBins)
        {
            Dirty = true;
            double newMinX = MinX, newMinY = MinY, newMaxX = MaxX, newMaxY = MaxY;
            int newColCount = ColCount, newRowCount = RowCount;
            long newBinCount = 0;

            /// Try to Resize minX and col.
            if (xCart - MinX < 0.0)
            {
                // Example: MinX 0, side 25 and x -30 give -30 % 25 = -5, so no extra column.
                // numberOfCols is 30/25 = 1.2, which rounds up to 2, so newMinX is -50. For x -50
                // the remainder is zero, so 50/25 + 1 = 3 columns are added and newMinX is -75.
                int OneifFalse = 0;
                if(xCart % BinSideLen == 0)
                {
                    OneifFalse = 1;
                }

                /// Add to start
                double numberOfCols = (((MinX - xCart) / BinSideLen)) + OneifFalse;
                // Whole columns are prepended, and newMinX moves left by exactly that many sides,
                // so old bin edges stay aligned in the new grid.
                newColCount += (int)Math.Ceiling(numberOfCols);              
                numberOfCols = Math.Ceiling(numberOfCols);
                newMinX = MinX - ((newColCount - ColCount) * BinSideLen);
            }
            /// Try to Resize minY and row
            if (yCart - MinY < 0.0)
            {
                // Rows are prepended the same way: a whole number of sides, with the extra row
                // when yCart is a multiple of the side.
                int OneifFalse = 0;
                if (yCart % BinSideLen == 0)
                {
                    OneifFalse = 1;
                }
                /// Add to start
                double numberOfRows = (((MinY - yCart) / BinSideLen)) + OneifFalse;
                newRowCount += (int)Math.Ceiling(numberOfRows);
                numberOfRows = Math.Ceiling(numberOfRows);
                // newMinY moves down by whole sides, keeping old row edges aligned.
                newMinY = MinY - ((newRowCount - RowCount) * BinSideLen);
            }
			/// Try to Resize maxX and col.
			if (xCart - MinX >= _sizeX - .0001)
            {
                // Example: MaxX 100, side 25 and x 130 give 30/25 = 1.2, which rounds up to 2
                // columns, so newMaxX is 150.
                int OneifFalse = 0;
                if (xCart % BinSideLen == 0)
                {
                    OneifFalse = 1;
                }
                /// New is too small.
                double numberOfCols = xCart - MaxX;

                // A point sitting on MaxX would give zero; it becomes one coordinate unit instead.
                // Example: x 100 with side 25 gives 1/25 + 1 = 1.04, which rounds up to 2, so
                // newMaxX is 150.
                if(numberOfCols >= -.0001 && numberOfCols <= .0001)
                {
                    numberOfCols = 1;
                }

                // Rounding up ensures at least one new column whenever this branch is entered.
                numberOfCols = numberOfCols / BinSideLen + OneifFalse;
                newColCount += (int)Math.Ceiling(numberOfCols);
                numberOfCols = Math.Ceiling(numberOfCols);
                newMaxX = MaxX + ((newColCount - ColCount) * BinSideLen);
            }
            /// Try to Resize maxY and row
            if (yCart - MinY >= _sizeY - .0001)
            {
                // Rows are appended the same way as columns, with the same zero-distance case.
                int OneifFalse = 0;
                if (yCart % BinSideLen == 0)
                {
                    OneifFalse = 1;
                }
                /// New is too small.
                double numberOfRows = yCart - MaxY;

				if (numberOfRows >= -.0001 && numberOfRows <= .0001)
				{
					numberOfRows = 1;
				}

				numberOfRows = numberOfRows / BinSideLen + OneifFalse;
                newRowCount += (int)Math.Ceiling(numberOfRows);
                numberOfRows = Math.Ceiling(numberOfRows);
                newMaxY = MaxY + ((newRowCount - RowCount) * BinSideLen);
            }
            // The number of bins added; the new total is newRowCount * newColCount.
            newBinCount = (long)newRowCount * (long)newColCount - BinCount;
            RootBinLevel<T> returnRBL = null;
            // Too many bins: the grid is coarsened. Example: a 4 by 2 grid of side 25 grows to 6
            // by 2, 12 bins, with maxRootBins 8. Halving gives 3 columns by 1 row, and the new
            // constructor makes each bin 150/3 = 50 wide.
            if (BinCount + newBinCount > maxRootBins)
            {
                /// Find out what the largest possible is of current size that fits into maxRootBins
                long newBinCount_ = BinCount + newBinCount;
                // Simulates repeated halving to find the first total at or below maxRootBins; for
                // the example above, 12 becomes 3.
                int targetBinCount = (int)GetTargetBinCount(maxRootBins, BinCount + newBinCount, newRowCount, newColCount, newMaxX, newMaxY, newMinX, newMinY);

                /// Now that we know what's the largest possible, create that size grid.
                /// But first, we need to get the specifics. i.e. minX and maxX, number of rows and columns.
                /// Do the reverse of the GetTargetBinCount
                /// While the returned bins are not the targetbincount:
                newBinCount = 0;
                // Copies of the old dimensions, halved alongside the new ones in the loop below.
                double currentMaxX = MaxX;
                double currentMaxY = MaxY;
                int currentRowCount = RowCount;
                int currentColCount = ColCount;
                // Each pass halves the new counts and pushes newMaxX and newMaxY out when a count
                // was odd. The loop repeats until the total equals the target from
                // GetTargetBinCount, which follows the same arithmetic.
                while (newBinCount_ != targetBinCount)
                {
                    /// Get the next lvl of row and column counts.
                    newBinCount_ = GetRowAndColForNextLvlUp(maxRootBins, newBinCount_, ref newRowCount, ref newColCount, ref newMaxX, ref newMaxY, newMinX, newMinY);
                    // Overwrites this instance's BinCount on each pass; RowCount, ColCount and
                    // BinArr stay as they were, and the transfer below reads only those.
                    BinCount = (int)GetRowAndColForNextLvlUp(maxRootBins, BinCount, ref currentRowCount, ref currentColCount, ref currentMaxX, ref currentMaxY, newMinX, newMinY);
                }
                /// We now have the specefics.
                returnRBL = new RootBinLevel<T>(newMinX, newMinY, newMaxX, newMaxY, (int)newBinCount_, BinSize, newColCount, newRowCount, true);
                /// Now we need to transfer the data from the old grid to the new.
                for (int i = 0; i < RowCount; i++)
                {
                    // Copies every stored value into the new grid through SetPoint. The keys and
                    // coordinates of each top-level bin are paired by list index, so the two lists
                    // must be in the same order and of equal length.
                    for (int j = 0; j < ColCount; j++)
                    {
                        var keysInBin = BinArr[i, j].GetValues();
                        var coordsInBin = BinArr[i, j].GetCoordinatesFromBin();
                        if (keysInBin != null && coordsInBin != null)
                        {
                            for (int k = 0; k < keysInBin.Count; k++)
                            {
                                // Each value goes back in at its original coordinate with the same
                                // bin limit.
                                returnRBL.SetPoint(coordsInBin[k].X, coordsInBin[k].Y, keysInBin[k], maxRootBins);
                            }
                        }
                    }
                }
            }
            else
            {
                // Within the limit, the bins keep their side: with cols >= rows the new
                // constructor divides newColCount*BinSideLen by newColCount, provided the old
                // width was a whole number of bins.
                returnRBL = new RootBinLevel<T>(newMinX, newMinY, newMaxX, newMaxY, (int)(BinCount + newBinCount), BinSize, newColCount, newRowCount, true);
                /// Now we need to transfer the data from the old grid to the new.
                for (int i = 0; i < RowCount; i++)
                {
                    for (int j = 0; j < ColCount; j++)
                    {
                        var keysInBin = BinArr[i, j].GetValues();
                        var coordsInBin = BinArr[i, j].GetCoordinatesFromBin();
                        if (keysInBin != null && coordsInBin != null)
                        {
                            for (int k = 0; k < keysInBin.Count; k++)
                            {
                                returnRBL.SetPoint(coordsInBin[k].X, coordsInBin[k].Y, keysInBin[k], maxRootBins);
                            }
                        }
                    }
                }
            }
            return returnRBL;
        }

        /// <summary>
        /// One halving step. An odd row count is rounded up by adding a row, which extends newMaxY
        /// by one estimated side and adds newColCount bins; an odd column count is handled the same
        /// way. Then rows and columns are halved and the total divided by 4. Example: 5 rows by 7
        /// columns, 35 bins, become 6 by 8, 48 bins, and then 3 by 4, 12 bins.
        /// </summary>
        private long GetRowAndColForNextLvlUp(int maxRootBins, long newBinCount, ref int newRowCount, ref int newColCount, ref double newMaxX, ref double newMaxY, double newMinX, double newMinY)
        {
            double OneMinusBinSideLen;
            double ratio = ((newMaxX - newMinX + 1) / (newMaxY - newMinY + 1));
            if (newColCount > newRowCount)
            {
                // The plus and minus one cancel, so this is extent divided by count along the axis
                // with more bins.
                OneMinusBinSideLen = ((newMaxX - newMinX + 1) - 1) / newColCount;
            }
            else if(newColCount < newRowCount)
            {
                OneMinusBinSideLen = ((newMaxY - newMinY + 1) - 1) / newRowCount;
            }
            else
            {
                OneMinusBinSideLen = ((newMaxX - newMinX + 1) - 1) / newColCount;
            }


			// Rows are evened first, so an odd column step below adds the already-incremented row
			// count.
			if (newRowCount % 2 != 0)
			{
                newMaxY = newMaxY + OneMinusBinSideLen;
				newRowCount = newRowCount + 1;
                newBinCount = newBinCount + newColCount;
                /// calc newbincount.
			}
			if (newColCount % 2 != 0)
			{
                newMaxX = newMaxX + OneMinusBinSideLen;
				newColCount = newColCount + 1;
                newBinCount = newBinCount + newRowCount;
                /// calc newbincount.
            }
			// Integer halving is exact here because both counts have just been made even, and the
			// total stays rows*cols.
			newRowCount = newRowCount / 2;
			newColCount = newColCount / 2;
			newBinCount /= 4;
            return newBinCount;
		}

        /// <summary>
        /// Repeats the halving step until the total is at most maxRootBins and returns that total.
        /// Example: 5 rows by 7 columns with limit 10 gives 35, then 48, then 12 as 3 by 4; that is
        /// still above 10, so 4 by 4 gives 16, then 4 as 2 by 2, and 4 is returned.
        /// </summary>
        private long GetTargetBinCount(int maxRootBins, long newBinCount, int newRowCount, int newColCount, double newMaxX, double newMaxY, double newMinX, double newMinY)
        {
			double OneMinusBinSideLen;
			double ratio = ((newMaxX - newMinX + 1) / (newMaxY - newMinY + 1));
			if (newColCount > newRowCount)
			{
				OneMinusBinSideLen = ((newMaxX - newMinX + 1) - 1) / newColCount;
			}
			else if (newColCount < newRowCount)
			{
				OneMinusBinSideLen = ((newMaxY - newMinY + 1) - 1) / newRowCount;
			}
			else
			{
				OneMinusBinSideLen = ((newMaxX - newMinX + 1) - 1) / newColCount;
			}
			// A total already within the limit is returned unchanged.
			while (newBinCount > maxRootBins)
			{
				/// If odd the maxX and maxY of current is different than what it is in reality. Hence the Mod 2.
				/// Add a new rows
				if (newRowCount % 2 != 0)
				{
					// Here odd rows and columns extend the bounds by the current BinSideLen; the
					// extended bounds are not returned, only the total is.
					newMaxY = newMaxY + BinSideLen;
					newRowCount = newRowCount + 1;
					newBinCount = newBinCount + newColCount;
					/// calc newbincount.
				}
				if (newColCount % 2 != 0)
				{
					newMaxX = newMaxX + BinSideLen;
					newColCount = newColCount + 1;
					newBinCount = newBinCount + newRowCount;
					/// calc newbincount.
				}
                newRowCount = newRowCount / 2;
                newColCount = newColCount / 2;

				newBinCount = newBinCount  / 4;
			}
            // ResizeGrid loops until its own halving reaches this same total, so the two
            // calculations must keep matching rounding rules.
            return newBinCount;
        }


		#endregion
	}
}
