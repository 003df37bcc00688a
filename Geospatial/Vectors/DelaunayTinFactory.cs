using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using Point = Geospatial.Vectors.Point;
using Polyline = Geospatial.Vectors.Polyline;
using Triangle = Geospatial.Vectors.Triangle;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.Vectors
{
    /// <summary>
    /// Incremental Delaunay triangulation inside an eight-point super octagon. Each point is
    /// inserted into a hole made of the triangles whose circumcircles hold it. Constraint segments
    /// are then forced in by splitting the edges they cross, and triangles outside the perimeter
    /// are marked deleted.
    /// </summary>
    public partial class DelaunayTinFactory : TinFactory
    {
        /// <summary>
        /// Number of octagon points added first in every TIN; point indexes below it are super
        /// points.
        /// </summary>
        public const int SUPER_POINT_COUNT = 8;

        Polygon _perimeter;
        protected List<Polyline> _delaunayBreaklines = new();

        protected PointCollection _delaunayPoints = new();
        double _maxEdgeLen = double.NaN;

        /// <summary>
        /// Used by subclasses. This flag specifies whether deleted triangles
        /// should be maintained in the TIN or removed outright. By default,
        /// this flag is set to true. NOTE: For subclasses to work properly (i.e.
        /// to keep track of what triangles are deleted), this flag MUST BE SET TO
        /// TRUE when computing the TIN. Once the TIN is computed, then it can
        /// be set to false to drop the deleted triangles, and the user must
        /// be aware that all instance variables in this class will be off.
        /// Deleted triangles can always be removed at any time by calling:
        /// TIN.RemoveDeletedTriangles();
        /// </summary>
        public bool KeepDeletedTriangles { get; set; } = true;
        /// <summary>
        /// Applies when no perimeter is given: false leaves the super triangles unmarked.
        /// </summary>
        public bool MarkSuperTrianglesDeletedIfNoPerimeter { get; set; } = true;
        /// <summary>
        /// When no perimeter is given, perimeter flags are set from the finished triangulation.
        /// </summary>
        public bool EnforceFakePerimeterIfNoneProvided { get; set; } = true;

        // --------------------- INSERTION HOLE --------------------------
        /// <summary>
        /// p0 and p1 specify the edge in the INSIDE of the hole, meaning
        /// the triangle that would be attached if triangulated as is.
        /// </summary>
        protected struct InsertionHoleEdge
        {
            /// <summary>
            /// p0→p1 keeps the order of the deleted triangle it came from. OutsideTriangle is the
            /// kept neighbour across it, or -1 on the hull. InsideTriangle is -1 until the fill
            /// creates the new triangle on it.
            /// </summary>
            public int p0, p1;
            public int OutsideTriangle;
            public int InsideTriangle;

            public InsertionHoleEdge(int p0, int p1, int atOutside, int atInside)
            {
                this.p0 = p0;
                this.p1 = p1;
                OutsideTriangle = atOutside;
                InsideTriangle = atInside;
            }
        }

        /// <summary>
        /// Return format for MakeInsertionHoleFromDeletedTrianglesAndFill.
        /// </summary>
        protected struct InsertionHolePointTriangles
        {
            /// <summary>
            /// For one hole vertex, LeftTriangle is the new triangle whose hole edge ends at it and
            /// RightTriangle the one whose hole edge starts at it.
            /// </summary>
            public int LeftTriangle;
            public int RightTriangle;
        }

        /// <summary>
        /// Calculated after a point is inserted, indicating at what level
        /// the new massPoints were inserted into the TIN.
        /// </summary>
        public int MassPointInsertionStartingIndex;

        /// <summary>
        /// when a duplicate point is encountered, the execution of
        /// this expression is triggered, with parameter of the index
        /// of the massPoint.
        /// </summary>
        Action<int> _markDupes;

        /// <summary>
        /// COMPUTES THE DELAUNAY DEVELOPMENT CONTAINMENT TIN.
        /// 
        /// Constructs the Development Delaunay TIN. Takes in a perimeter
        /// of the site to be graded, as well as optional breaklines, 
        /// which provide edge constraints for topography features 
        /// that lie along lines and must be preserved in the TIN.
        /// Also takes in optional massPoints to provide necessary 
        /// points for detail that must be present during the 
        /// grading process.
        /// </summary>
        /// <param name="perimeter"></param>
        /// <param name="breaklines"></param>
        /// <param name="massPoints"></param>
        public static Tin ComputeDevelopmentTin(Polygon perimeter,
            IList<Polyline> breaklines = null, PointCollection massPoints = null,
            TriangulationParameters tparams = null, ProgressReporter reporter = null)
        {
            // Deleted triangles stay in the returned TIN, flagged.
            DelaunayTinFactory factory = new DelaunayTinFactory(tparams);
            return factory.ComputeTIN(perimeter, breaklines, massPoints, reporter);
        }

        /// <summary>
        /// COMPUTES THE DELAUNAY DEVELOPMENT CONTAINMENT TIN.
        /// 
        /// Constructs the Development Delaunay TIN. Takes in a perimeter
        /// of the site to be graded, as well as optional breaklines, 
        /// which provide edge constraints for topography features 
        /// that lie along lines and must be preserved in the TIN.
        /// Also takes in optional massPoints to provide necessary 
        /// points for detail that must be present during the 
        /// grading process.
        /// </summary>
        /// <param name="perimeter"></param>
        /// <param name="breaklines"></param>
        /// <param name="massPoints"></param>
        public static Tin ComputeCleanTin(Polygon perimeter,
            IList<Polyline> breaklines = null, PointCollection massPoints = null,
            TriangulationParameters tparams = null, ProgressReporter reporter = null)
        {
            // Deleted triangles are removed before the TIN is returned.
            DelaunayTinFactory factory = new DelaunayTinFactory(tparams) { KeepDeletedTriangles = false };
            return factory.ComputeTIN(perimeter, breaklines, massPoints, reporter);
        }

        /// <summary>
        /// COMPUTES THE DELAUNAY DEVELOPMENT CONTAINMENT TIN.
        /// 
        /// Constructs the Development Delaunay TIN. Takes in a perimeter
        /// of the site to be graded, as well as optional breaklines, 
        /// which provide edge constraints for topography features 
        /// that lie along lines and must be preserved in the TIN.
        /// Also takes in optional massPoints to provide necessary 
        /// points for detail that must be present during the 
        /// grading process.
        /// </summary>
        /// <param name="perimeter"></param>
        /// <param name="breaklines"></param>
        /// <param name="massPoints"></param>
        public static Tin ComputeCleanTin(Polygon perimeter,
            IList<Polyline> breaklines = null, IList<Point> massPoints = null,
            TriangulationParameters tparams = null, ProgressReporter reporter = null)
        {
            DelaunayTinFactory factory = new DelaunayTinFactory(tparams) { KeepDeletedTriangles = false };
            return factory.ComputeTIN(perimeter, breaklines, new PointCollection(massPoints), reporter);
        }

        /// <summary>
        /// NaN, the default, turns the cap off. It is read during ComputeTIN, so it must be set
        /// before.
        /// </summary>
        public double MaxEdgeLength { get => _maxEdgeLen; set => _maxEdgeLen = value; }
        /// <summary>
        /// Receives the index of a point that was not inserted because an existing point lies
        /// within tolerance; null means duplicates are only counted out.
        /// </summary>
        public Action<int> MarkDuplicatePoints { get => _markDupes; set => _markDupes = value; }

        public DelaunayTinFactory(TriangulationParameters tparams = null) : base(tparams) { }

        public Tin ComputeTIN(Polygon perimeter, IList<Polyline> breaklines, IList<Point> massPoints, ProgressReporter reporter = null)
        {
            return ComputeTIN(perimeter, breaklines, new PointCollection(massPoints), reporter);
        }

        /// <summary>
        /// Each call replaces _tin and the stored inputs, so one factory builds one TIN at a time.
        /// </summary>
        public Tin ComputeTIN(Polygon perimeter,
            IList<Polyline> breaklines = null,
            PointCollection massPoints = null,
            ProgressReporter reporter = null)
        {
            if (reporter == null) reporter = ProgressReporter.None();

            bool hasZ = (perimeter != null && perimeter.HasZ) ||
                        (breaklines != null && breaklines.Any(bl => bl.HasZ)) ||
                        (massPoints != null && massPoints.HasZ);

            bool hasM = (perimeter != null && perimeter.HasM) ||
                        (breaklines != null && breaklines.Any(bl => bl.HasM)) ||
                        (massPoints != null && massPoints.HasM);
            // The Point4D path in DelaunayInsertPoints is taken only when the TIN tracks both Z
            // and M. Forcing Z on keeps an input with M but no Z from falling through to the 2D
            // insert and losing M.
            if (hasM) hasZ = true;

            _tin = new Tin();
            if (hasZ) _tin.TrackZ();
            if (hasM) _tin.TrackM();

            _perimeter = perimeter;
            _delaunayBreaklines = breaklines?.ToList();
            _delaunayPoints = massPoints;

            if (_perimeter == null &&
                _delaunayBreaklines == null &&
                _delaunayPoints == null)
                throw new ArgumentException("DelaunayTINFactory: " +
                                            "At least 1 of the following inputs/constraints should be non-null: Perimeter, Breaklines, MassPoints.");

            double numMassPoints = _delaunayPoints == null ? 0 : _delaunayPoints.Count;
            double numInserts = GetRoughInsertionCount();
            /* PROGRESS */
            double ptsPercent = numInserts / (numInserts + numMassPoints);
            // With no subclass count and no mass points the division is 0/0; mass points then get
            // the whole range.
            if (double.IsNaN(ptsPercent)) ptsPercent = 0.0;
            double insertsPercent = 1.0 - ptsPercent;
            /* PROGRESS */

            Extent n = ComputeMaximalExtent();
            // Keeps a single point from giving an extent with no width and height. xAdd below
            // scales with the larger side, so with both zero all eight super points would
            // coincide.
            double tol = TriangulationParameters.Tolerance * 10;
            n = n.EnforceMinDimensions(tol, tol);
            n = n.EnforceMinDXDYRatio(0.125);

            if (TriangulationParameters.EnforcedMBR != null)
                n = n.Union(TriangulationParameters.EnforcedMBR.Value);

            // Every input point is moved by this offset on insertion, and the TIN is moved back at
            // the end. A NormalizedOffset given in the parameters is used as is instead of the
            // computed one.
            if (TriangulationParameters.NormalizedOffset == null)
                _normalizedOffset = ComputeOffset(n);
            else
                _normalizedOffset = TriangulationParameters.NormalizedOffset.Value;

            /* Since we are inserting all zs as 0, it is very unlikely that we will get 
             * triangles with reasonable slopes. As such, we will need to translate the 
             * super triangle by the offset BEFORE adding it to the TIN. */
            AddOctagonPointsAndTriangles(n);

            /* perimeter must be inserted before all other points */
            InsertPerimeterPoints();

            /* breaklines need to be inserted before mass points */
            InsertBreaklinePoints();

            /* mass points insertion after breaklines */
            MassPointInsertionStartingIndex = _tin.PointCount;
            ProgressReporter subReporter = reporter.WithProgressModifier(
                0,
                (float)insertsPercent
            );
            // Every point added from here on sits at or above MassPointInsertionStartingIndex.
            // Perimeter and breakline points, densified ones included, sit below it.
            InsertMassPoints(subReporter);

            subReporter = reporter.WithProgressModifier(
                (int)(100D * insertsPercent),
                (float)ptsPercent
            );
            InsertItems(subReporter);

            // Cancellation is checked only once both insert phases have returned. A cancelled run
            // returns null, not a partial TIN.
            if (reporter.CancelRequested) return null;

            /* mark all TIN data that was only necessary for their insertion. These
             * flags are generally only used in progressive TINs by the sub classes
             * such as Hightolerence TINs or point clouds, etc. */
            ExecuteAfterAllInsertions();

            /* enforce requested max edge length constraint on internal triangle edges */
            EnforceMaxLengthConstraintForInternalEdges();

            /* enforce breakline and perimeter edges */
            EnforceBreakLineEdges();
            // Perimeter edges must be flagged before MarkBadTrianglesAsDeleted, which stops its
            // fill at them. Edge enforcement runs after the max-length pass, so crossing points it
            // adds are not checked against MaxEdgeLength.
            EnforcePerimeterEdges();

            MarkBadTrianglesAsDeleted();

            // Without a perimeter, perimeter flags are set from the triangulation itself, leaving
            // out the SUPER_POINT_COUNT octagon points. This runs after marking, so it does not
            // steer MarkBadTrianglesAsDeleted.
            if (EnforceFakePerimeterIfNoneProvided &&
                perimeter == null)
                Tin.EstablishPerimeterFlags(_tin.TriangleDefinition, DelaunayTinFactory.SUPER_POINT_COUNT);


            /* Translate instead of doing this in AddOctagonPointsAndTriangles. The subclasses do a lot of advanced logic in their
             * ExecuteAfterAllInserts methods that does not play nicely with translating all points. */
            var offset = _normalizedOffset.Negate();
            // EnforceEdgeSegment also moves its segments by _normalizedOffset, so all edge
            // enforcement has to finish before this move back.
            _tin.Translate(offset);

            // when KeepDeletedTriangles was set to false, this is to 
            // remove the deleted triangles AFTER the tin was computed
            if (KeepDeletedTriangles == false)
            {
                // A clean TIN reports MassPointInsertionStartingIndex 0 rather than the index
                // recorded during insertion.
                _tin.RemoveDeletedTriangles();
                MassPointInsertionStartingIndex = 0;
            }

            return _tin;
        }

        #region Subclass methods
        /* subclasses can override for more accurate total inserts */
        protected virtual long GetRoughInsertionCount() { return 0; }
        protected virtual void InsertItems(ProgressReporter reporter) { }
        protected virtual void ExecuteAfterAllInsertions() { }
        #endregion

        #region super points and triangles
        private void AddOctagonPointsAndTriangles(Extent extent)
        {
            var hex = extent.Translate(_normalizedOffset);

            /* super points. Half-extendsion from all corners. Explicit definition 
             * for better understanding. */
            double xAdd = Math.Max(hex.Width, hex.Height) * 0.05;

            // Points 0 to 7 run clockwise from the top midside. Midsides are pushed out by 2·xAdd
            // and corners by xAdd on each axis. For example, a 100 by 40 extent gives xAdd 5, so
            // point 0 sits 10 above the top midside and point 1 sits 5 right of and 5 above the
            // upper-right corner.
            _tin.Add(hex.UpperMidside.Translate(0, xAdd * 2));  // 0
            _tin.Add(hex.UpperRight.Translate(xAdd, xAdd));     // 1
            _tin.Add(hex.RightMidside.Translate(xAdd * 2, 0));  // 2
            _tin.Add(hex.LowerRight.Translate(xAdd, -xAdd));     // 3
            _tin.Add(hex.LowerMidside.Translate(0, -xAdd * 2)); // 4
            _tin.Add(hex.LowerLeft.Translate(-xAdd, -xAdd));     // 5
            _tin.Add(hex.LeftMidside.Translate(-xAdd * 2, 0));  // 6
            _tin.Add(hex.UpperLeft.Translate(-xAdd, xAdd));     // 7

            // Arguments are three point indexes, then at0, at1 and at2: the triangles across
            // p0→p1, p1→p2 and p2→p0, numbered by the order of these calls (0 to 5). -1 is the
            // open outside. Four corner triangles are cut off the octagon, and the middle is split
            // by the diagonal 0–4 (top to bottom) when the extent is wider than tall, otherwise by
            // 6–2 (left to right). Each triangle lists its corners in the reverse of the point
            // order.
            if (extent.DeltaX > extent.DeltaY)
            {
                AddTriangle(0, 7, 6, -1, -1, 4);
                AddTriangle(6, 5, 4, -1, -1, 4);
                AddTriangle(4, 3, 2, -1, -1, 5);
                AddTriangle(2, 1, 0, -1, -1, 5);

                /* triangles connecting opposite-ends triangles */
                AddTriangle(0, 6, 4, 0, 1, 5);
                AddTriangle(0, 4, 2, 4, 2, 3);
            }
            else
            {
                AddTriangle(0, 7, 6, -1, -1, 4);
                AddTriangle(6, 5, 4, -1, -1, 5);
                AddTriangle(4, 3, 2, -1, -1, 5);
                AddTriangle(2, 1, 0, -1, -1, 4);

                /* triangles connecting opposite-ends triangles */
                AddTriangle(0, 6, 2, 0, 5, 3);
                AddTriangle(6, 4, 2, 1, 2, 4);
            }
        }

        private void AddSuperTriangle(Extent extent)
        {
            var box = extent.Translate(_normalizedOffset);

            double width = box.MaxX - box.MinX;
            double height = box.MaxY - box.MinY;

            /* super points */
            _tin.Add(box.LowerRight.Translate(1 * width, -1 * height)); // 0
            _tin.Add(box.UpperLeft.Translate(0.5 * width, 1.5 * height)); // 1
            _tin.Add(box.LowerLeft.Translate(-1 * width, -1 * height)); // 2

            AddTriangle(0, 1, 2, -1, -1, -1);
        }


        protected bool IsSuperPoint(int idx)
        {
            // Holds only because the eight octagon points are the first points added to the TIN.
            return idx < SUPER_POINT_COUNT;
        }

        protected bool IsSuperTriangle(int t)
        {
            return IsSuperPoint(_tin.TriangleDefinition[t].p0) ||
                   IsSuperPoint(_tin.TriangleDefinition[t].p1) ||
                   IsSuperPoint(_tin.TriangleDefinition[t].p2);
        }

        #endregion

        protected virtual Extent ComputeMaximalExtent()
        {
            Extent maximalExtent = Extent.NullExtent;

            if (_perimeter != null && _perimeter.IsValid())
                maximalExtent = Extent.Union(maximalExtent, _perimeter.ComputeExtent());

            if (_delaunayBreaklines != null)
                foreach (Polyline polyline in _delaunayBreaklines)
                    if (polyline != null && polyline.Count > 0)
                        maximalExtent = Extent.Union(maximalExtent, polyline.ComputeExtent());

            if (!_delaunayPoints.IsNullOrEmpty()) maximalExtent = Extent.Union(maximalExtent, _delaunayPoints.ComputeExtent());

            return maximalExtent;
        }

        static Vector ComputeOffset(Extent extent)
        {
            // Vector from the lower-left corner to the origin. A lower-left of (500000, 4200000)
            // gives (-500000, -4200000), so the extent then starts at (0, 0).
            return extent.LowerLeft.To(0, 0);
        }


        #region Delaunay insertion
        protected void DelaunayInsertPoints(PointCollection points, bool translatePoint, ProgressReporter reporter)
        {
            if (points == null) return;
            if (reporter == null) reporter = ProgressReporter.None();

            for (int i = 0; i < points.Count; i++)
            {
                // Z and M come only from the view that matches what the TIN tracks. i is the index
                // within the collection passed in, so MarkDuplicatePoints also fires for
                // perimeter, breakline and densified points, with indexes into those collections.
                if (_tin.HasZ && _tin.HasM)
                {
                    /* not inserted; mark to remove */
                    if (DelaunayInsertPoint(points.Point4D[i], translatePoint) == false)
                        _markDupes?.Invoke(i);
                }
                else if (_tin.HasZ)
                {
                    if (DelaunayInsertPoint(points.Point3D[i], translatePoint) == false)
                        _markDupes?.Invoke(i);
                }
                else
                {
                    if (DelaunayInsertPoint(points[i], translatePoint) == false)
                        _markDupes?.Invoke(i);
                }

                // Progress is reported every 1000 points as a percent of this collection; i = 0
                // reports 0.
                if (i % 1000 == 0) reporter.ReportProgress((int)(100.0d * ((double)i / (double)points.Count)));
            }
        }


        /// <returns>
        /// True if the point was inserted. False if there is an
        /// existing point in the TIN within tolerance of the new 
        /// point.
        /// </returns>
        protected bool DelaunayInsertPoint(Point pt, bool translatePoint)
        {
            // Input points arrive in source coordinates and are moved into offset space. Points
            // taken from the TIN itself, such as edge midpoints, are already in offset space and
            // pass false.
            if (translatePoint) pt = pt.Translate(_normalizedOffset);

            int nearestIdx;
            int nearTriIdx = _tin.FindTriangleCheckNearbyCorners(
                pt, TriangulationParameters.Tolerance, out nearestIdx);

            /* point already exists within tolerance. keep index of nearest original 
             * point in the array to set max z while iterating */
            if (nearestIdx >= 0)
            {
                // A 2D point within tolerance of an existing one is dropped, and nothing of it is
                // kept.
                return false;
            }

            DelaunayInsert(nearTriIdx, pt);
            return true;
        }
        /// <returns>
        /// True if the point was inserted. False if there is an
        /// existing point in the TIN within tolerance of the new 
        /// point.
        /// </returns>
        protected bool DelaunayInsertPoint(Point3D pt, bool translatePoint)
        {
            if (translatePoint) pt = pt.Translate(_normalizedOffset);

            int nearestIdx;
            int nearTriIdx = _tin.FindTriangleCheckNearbyCorners(
                pt.AsPoint2D(), TriangulationParameters.Tolerance, out nearestIdx);

            /* point already exists within tolerance. keep index of nearest original 
             * point in the array to set max z while iterating */
            if (nearestIdx >= 0)
            {
                // The existing point keeps its position; only its Z is updated from the new point,
                // which then counts as a duplicate.
                _tin.UpdatePointZ(nearestIdx, pt);
                return false;
            }

            DelaunayInsert(nearTriIdx, pt);
            return true;
        }
        /// <returns>
        /// True if the point was inserted. False if there is an
        /// existing point in the TIN within tolerance of the new 
        /// point.
        /// </returns>
        protected bool DelaunayInsertPoint(Point4D pt, bool translatePoint)
        {
            if (translatePoint) pt = pt.Translate(_normalizedOffset);

            int nearestIdx;
            int nearTriIdx = _tin.FindTriangleCheckNearbyCorners(
                pt.AsPoint2D(), this.TriangulationParameters.Tolerance, out nearestIdx);

            /* point already exists within tolerance. keep index of nearest original 
             * point in the array to set max z while iterating */
            if (nearestIdx >= 0)
            {
                _tin.UpdatePointZM(nearestIdx, pt);
                return false;
            }

            DelaunayInsert(nearTriIdx, pt);

            return true;
        }

        private void DelaunayInsert(int triIdx, Point pt)
        {
            _tin.Add(pt);
            DelaunayRetriangulateInternal(pt, triIdx);
        }

        private void DelaunayInsert(int triIdx, Point3D ptZ)
        {
            _tin.Add(ptZ);
            DelaunayRetriangulateInternal(ptZ.AsPoint2D(), triIdx);
        }

        private void DelaunayInsert(int triIdx, Point4D ptZM)
        {
            _tin.Add(ptZM);
            DelaunayRetriangulateInternal(ptZM.AsPoint2D(), triIdx);
        }

        private void DelaunayRetriangulateInternal(Point pt, int triIdx)
        {
            /* keep a triangle stack. Push the starting triangle first, then
             * pop the next triangle and check if:
             *      currentTriangle at 0 meets the circumcircle, if so push it, then 
             *          push to deleteStack and MarkDeleted
             *      currentTriangle at 1 meets the circumcircle, if so push it, then 
             *          push to deleteStack and MarkDeleted
             *      currentTriangle at 2 meets the circumcircle, if so push it, then 
             *          push to deleteStack and MarkDeleted
             * This will guaruntee that we do not inadvertently raise deleted triangles.
             * 
             * since we are traversing all neighbors, we also are guaranteed to get a
             * hole and we can insert into the hole. */
            Stack<int> deleteQueue = new Stack<int>();
            // The triangle found to contain the point always enters the hole without a
            // circumcircle test. Neighbours join only when their circumcircle holds the point, so
            // the hole grows across adjacent triangles and stays connected.
            deleteQueue.Push(triIdx);

            while (deleteQueue.Count != 0)
            {
                triIdx = deleteQueue.Pop();
                if (_tin.TriangleDefinition[triIdx].IsDeleted) continue;

                // Every triangle taken into the hole goes on _deletedTrianglesStack, which the
                // fill reads to find the hole boundary. Marking it deleted as it is popped makes
                // later circumcircle checks skip it.
                _deletedTrianglesStack.Push(triIdx);
                MarkDeleted(triIdx);

                /* triangle definition is a struct. We need to be careful 
                 * with this operator */
                TriangleDefinition currFromDef = _tin.TriangleDefinition[triIdx];

                if (IsTriangleInsideInsertionHole(currFromDef.at0, pt))
                    deleteQueue.Push(currFromDef.at0);

                if (IsTriangleInsideInsertionHole(currFromDef.at1, pt))
                    deleteQueue.Push(currFromDef.at1);

                if (IsTriangleInsideInsertionHole(currFromDef.at2, pt))
                    deleteQueue.Push(currFromDef.at2);
            }
            // Relies on _tin.Count - 1 being the index of the point DelaunayInsert has just added;
            // that point is the apex of every fill triangle.
            MakeInsertionHoleFromDeletedTrianglesAndFill(_tin.Count - 1);
        }




        /// <summary>
        /// Requires that we have all the triangles to be deleted stored in 
        /// the _deletedTrianglesStack.
        /// This function will make an insertion hole out of the deleted 
        /// triangles, then it will fill it starting at the given index.
        /// </summary>
        List<InsertionHoleEdge> MakeInsertionHoleFromDeletedTrianglesAndFill(int insertIndex)
        {
            List<InsertionHoleEdge> insertionHoleEdges = new List<InsertionHoleEdge>();

            foreach (int tIndex in _deletedTrianglesStack)
            {
                TriangleDefinition cTDef = _tin.TriangleDefinition[tIndex];

                // An edge of a deleted triangle is on the hole boundary when the triangle across
                // it is missing (-1, the hull) or was kept. Edges between two deleted triangles
                // are inside the hole and give nothing. Edges are taken as p0→p1, p1→p2 and p2→p0,
                // matching at0, at1 and at2.
                if (cTDef.at0 == -1 || _tin.TriangleDefinition[cTDef.at0].IsDeleted == false)
                    insertionHoleEdges.Add(new InsertionHoleEdge(cTDef.p0, cTDef.p1, cTDef.at0, -1));

                if (cTDef.at1 == -1 || _tin.TriangleDefinition[cTDef.at1].IsDeleted == false)
                    insertionHoleEdges.Add(new InsertionHoleEdge(cTDef.p1, cTDef.p2, cTDef.at1, -1));

                if (cTDef.at2 == -1 || _tin.TriangleDefinition[cTDef.at2].IsDeleted == false)
                    insertionHoleEdges.Add(new InsertionHoleEdge(cTDef.p2, cTDef.p0, cTDef.at2, -1));
            }

            /* Anywhere that a triangle connection changed to the newly 
             * inserted point for the pt0/1/2's at0/1/2, these two vars
             * will tell us. The key is the point each belongs to. */
            Dictionary<int, InsertionHolePointTriangles> pointTriangles = new Dictionary<int, InsertionHolePointTriangles>();

            for (int i = 0; i < insertionHoleEdges.Count; i++)
            {
                InsertionHoleEdge edge = insertionHoleEdges[i];

                // The hole edge becomes edge 0, facing the kept outside triangle, and the new
                // point is p2. at1 and at2 stay -1 until every new triangle exists.
                int triIndex = AddTriangle(edge.p0, edge.p1, insertIndex,
                    edge.OutsideTriangle, -1, -1);

                edge.InsideTriangle = triIndex;
                insertionHoleEdges[i] = edge;

                /* most point pairs will occur twice, but if 
                 * it occurs only once, then we need to add 
                 * only this occurance instead of updating the
                 * first occurance. */
                InsertionHolePointTriangles p0Tri;
                InsertionHolePointTriangles p1Tri;
                bool p0Exists = pointTriangles.TryGetValue(edge.p0, out p0Tri);
                bool p1Exists = pointTriangles.TryGetValue(edge.p1, out p1Tri);

                p0Tri.RightTriangle = triIndex;
                p1Tri.LeftTriangle = triIndex;

                if (p0Exists)
                    pointTriangles[edge.p0] = p0Tri;
                else
                    pointTriangles.Add(edge.p0, p0Tri);

                if (p1Exists)
                    pointTriangles[edge.p1] = p1Tri;
                else
                    pointTriangles.Add(edge.p1, p1Tri);

                if (edge.OutsideTriangle >= 0)
                {
                    TriangleDefinition prevTriangle = _tin.TriangleDefinition[edge.OutsideTriangle];
                    bool breakline = false, perimeter = false;

                    // The outside triangle runs the shared edge the other way (p1 to p0), so its
                    // edge starting at edge.p1 is the one being replaced. That edge's adjacency is
                    // pointed at the new triangle, and its breakline or perimeter flag is read so
                    // it can be copied onto edge 0 of the new triangle.
                    if (prevTriangle.p0 == edge.p1)
                    {
                        prevTriangle.at0 = triIndex;
                        breakline = prevTriangle.IsEdge0Breakline;
                        perimeter = prevTriangle.IsEdge0Perimeter;
                    }
                    else if (prevTriangle.p1 == edge.p1)
                    {
                        prevTriangle.at1 = triIndex;
                        breakline = prevTriangle.IsEdge1Breakline;
                        perimeter = prevTriangle.IsEdge1Perimeter;
                    }
                    else if (prevTriangle.p2 == edge.p1)
                    {
                        prevTriangle.at2 = triIndex;
                        breakline = prevTriangle.IsEdge2Breakline;
                        perimeter = prevTriangle.IsEdge2Perimeter;
                    }

                    /* set prev triangle previous connection to
                     * "at2" since we know it is the 3rd point and the 
                     * other 2 points are already attached */
                    _tin.TriangleDefinition[edge.OutsideTriangle] = prevTriangle;

                    if (breakline || perimeter)
                    {
                        TriangleDefinition inTri = _tin.TriangleDefinition[triIndex];

                        // Only one flag is copied, so an edge that carries both comes across as
                        // perimeter.
                        if (perimeter)
                            inTri.SetEdgeIsPerimeter(0, true);
                        else inTri.SetEdgeIsBreakline(0, true);

                        _tin.TriangleDefinition[triIndex] = inTri;
                    }
                }
            }

            foreach (var edge in insertionHoleEdges)
            {
                TriangleDefinition inTri = _tin.TriangleDefinition[edge.InsideTriangle];
                // Each new triangle is (p0, p1, new point), so at1 lies across the edge p1→new
                // point and its neighbour is the new triangle whose hole edge starts at p1, while
                // at2 lies across new point→p0 and its neighbour is the one whose hole edge ends
                // at p0. The hole boundary is a closed loop, so by now every vertex is the start
                // of one hole edge and the end of another, and both entries exist.
                inTri.at1 = pointTriangles[edge.p1].RightTriangle;
                inTri.at2 = pointTriangles[edge.p0].LeftTriangle;
                _tin.TriangleDefinition[edge.InsideTriangle] = inTri;
            }

            return insertionHoleEdges;
        }

        private bool IsTriangleInsideInsertionHole(int at, Point point)
        {
            // -1 means no neighbour on that side. A deleted triangle is already part of the hole.
            if (at == -1) return false;

            var def = _tin.TriangleDefinition[at];
            if (def.IsDeleted) return false;

            var t = Triangle.ComputeCircumCircle(_tin.Points[def.p0], _tin.Points[def.p1], _tin.Points[def.p2]);

            if (t.Contains(point) == false)
                return false;

            var p0 = _tin.Points[def.p0];
            var p1 = _tin.Points[def.p1];
            var p2 = _tin.Points[def.p2];

            // These tests leave out a triangle whose circumcircle holds the point when IsXColinear
            // holds for one of its edges (or, below, IsYColinear) and the point lies beyond both
            // ends of that edge. If that edge ended up on the hole boundary, the new triangle on
            // it would have three colinear corners.
            if (IsXColinear(p0, p1, point) &&
                ((point.Y > p0.Y && point.Y > p1.Y) ||
                (point.Y < p0.Y && point.Y < p1.Y)))
                return false;

            if (IsXColinear(p0, p2, point) &&
                ((point.Y > p0.Y && point.Y > p2.Y) ||
                (point.Y < p0.Y && point.Y < p2.Y)))
                return false;

            if (IsXColinear(p1, p2, point) &&
                ((point.Y > p1.Y && point.Y > p2.Y) ||
                (point.Y < p1.Y && point.Y < p2.Y)))
                return false;



            if (IsYColinear(p0, p1, point) &&
                ((point.X > p0.X && point.X > p1.X) ||
                (point.X < p0.X && point.X < p1.X)))
                return false;

            if (IsYColinear(p0, p2, point) &&
                ((point.X > p0.X && point.X > p2.X) ||
                (point.X < p0.X && point.X < p2.X)))
                return false;

            if (IsYColinear(p1, p2, point) &&
                ((point.X > p1.X && point.X > p2.X) ||
                (point.X < p1.X && point.X < p2.X)))
                return false;

            return true;
        }
        #endregion

        #region forced breakline insertion

        protected void EnforceEdgeSegments(IReadOnlyList<Segment4D> segments, bool isPerimeter)
        {
            if (segments == null) return;

            for (int i = 0; i < segments.Count; i++)
                EnforceEdgeSegment(segments[i], isPerimeter);
        }

        protected void EnforceEdgeSegment(Segment4D segment, bool isPerimeter)
        {
            segment = segment.Translate(_normalizedOffset);

            int pB;
            _tin.FindTriangleAndNearestPointIndex(segment.B.AsPoint2D(), out pB);

            // B is replaced by the nearest TIN point, so the walk ends on an existing vertex index
            // even when the endpoint was merged into a nearby point on insertion.
            segment.B = _tin.Point4D[pB];

            while (true)
            {
                int pA, tA;
                tA = _tin.FindTriangleAndNearestPointIndex(segment.A.AsPoint2D(), out pA);
                // A is snapped the same way on every pass. After a split, the nearest point is the
                // crossing point just added.
                segment.A = _tin.Point4D[pA];

                Segment seg = segment.AsSegment2D();

                SpinFindTriangleToBisect(seg, pA, ref tA, out var triA, out var e012);

                Segment triE = _tin.Edge(tA, e012);

                /* potentially pre-emptive check for adjacent points. While 
                 * this is not absolutely nesc, it will save us some work */
                if (triA.p0 == pB || triA.p1 == pB || triA.p2 == pB)
                {
                    // Once pB is a corner of the triangle found around pA, pA–pB is already a TIN
                    // edge. Flagging it finishes the segment, and this is the only way out of the
                    // loop.
                    SetEdgeType(tA, pA, pB, isPerimeter);
                    return;
                }

                seg.Intersects(triE, out _, out _, out var triFraction, out _, 0d);

                /* fractionSeg2 is actually a double from 0.0-1.0 that indicates 
                 * the intersection point along the segment being inserted */
                var call = segment.PointAtFraction(triFraction);
                var pt = call.AsPoint2D();

                int nearP0 = _tin.TriangleDefinition[tA].EdgePointA(e012);
                int nearP1 = _tin.TriangleDefinition[tA].EdgePointB(e012);

                // A crossing within tolerance of an end of the crossed edge reuses that vertex
                // instead of inserting a point. The piece pA→vertex is flagged, the vertex takes
                // the Z/M taken at that fraction of the segment, and the walk goes on from it.
                if (pt.CloseToXY(triE.A, TriangulationParameters.Tolerance))
                {
                    SetEdgeType(tA, pA, nearP0, isPerimeter);

                    pA = nearP0;
                    _tin.UpdatePointZM(pA, call);
                    segment.A = _tin.Point4D[pA];
                }
                else if (pt.CloseToXY(triE.B, TriangulationParameters.Tolerance))
                {
                    SetEdgeType(tA, pA, nearP1, isPerimeter);
                    pA = nearP1;
                    _tin.UpdatePointZM(pA, call);
                    segment.A = _tin.Point4D[pA];
                }
                else
                {
                    // The PointCount before the Add, which is the index the crossing point gets.
                    int insertRollbackIndex = _tin.PointCount;
                    _tin.Add(call);

                    /* all these deleted triangles are adjacent. Don't bother 
                     * with any kind of stack, we know the first 2, so we can
                     * bang them out fast with no DS since we are populating
                     * a Delaunay "insertionHole" */
                    var at0 = _tin.TriangleDefinition[tA].AdjacentTriangleIdx(e012);

                    bool isBreak;
                    bool isPerim;
                    if (e012 == 0)
                    {
                        isBreak = triA.IsEdge0Breakline;
                        isPerim = triA.IsEdge0Perimeter;
                    }
                    else if (e012 == 1)
                    {
                        isBreak = triA.IsEdge1Breakline;
                        isPerim = triA.IsEdge1Perimeter;
                    }
                    else
                    {
                        isBreak = triA.IsEdge2Breakline;
                        isPerim = triA.IsEdge2Perimeter;
                    }

                    // Only the two triangles on either side of the crossed edge are removed, so
                    // the fill splits them into four around the new point. The crossed edge's
                    // breakline or perimeter flag is then set on both halves, new point to nearP0
                    // and new point to nearP1.
                    _deletedTrianglesStack.Push(tA);
                    _deletedTrianglesStack.Push(at0);

                    MarkDeleted(tA);
                    MarkDeleted(at0);

                    List<InsertionHoleEdge> hole =
                        MakeInsertionHoleFromDeletedTrianglesAndFill(insertRollbackIndex);

                    if (isBreak || isPerim)
                        /* new triangle adjacent to the end of the 
                         * inserted breakline should have the 
                         * breakline flag set. */
                        for (int i = 0; i < hole.Count; i++)
                        {
                            SetEdgeType(
                                hole[i].InsideTriangle,
                                insertRollbackIndex,
                                nearP0,
                                isPerim);

                            SetEdgeType(
                                hole[i].InsideTriangle,
                                insertRollbackIndex,
                                nearP1,
                                isPerim);
                        }

                    /* One half of the inserted breakline is already complete. 
                     * This edge is part of the 2 inner triangles of the first 
                     * insertion hole. We trust that calling SetEdgeType will 
                     * not double-up on assigning the edge. */
                    SetEdgeType(_tin.TriangleCount - 1, pA, insertRollbackIndex, isPerimeter);

                    /* move segment to break up line */
                    segment.A = call;
                }
            }
        }


        protected void SpinFindTriangleToBisect(Segment segment,
            int pA, ref int tA,
            out TriangleDefinition triA, out int e012)
        {
            /* this comparison will find the first edge "A" of a segment, 
 * that crosses the overall segment to be inserted */
            while (true)
            {
                triA = _tin.TriangleDefinition[tA];

                /* first determine which edge to look at for 
                 * an intersection. */
                Segment triE;
                int atNext, atPrev;
                // e012 picks the edge opposite pA (pA as p0 gives edge 1, p1→p2). atNext and
                // atPrev are the neighbours across the two edges that meet at pA, so moving to
                // either keeps pA as a corner. The cross-product signs against segment.B decide
                // which way to turn around pA, until the segment passes between the two ends of
                // the opposite edge.
                if (pA == triA.p0)
                {
                    e012 = 1;
                    atNext = triA.at0;
                    atPrev = triA.at2;
                }
                else if (pA == triA.p1)
                {
                    e012 = 2;
                    atNext = triA.at1;
                    atPrev = triA.at0;
                }
                else
                {
                    e012 = 0;
                    atNext = triA.at2;
                    atPrev = triA.at1;
                }

                triE = _tin.Edge(tA, e012);

                if (Vector.CrossProduct(_tin.Points[pA], triE.A, segment.B) < 0)
                    /* triA 'p' entirely left of segment, so we need to move right */
                    tA = atNext;
                else if (Vector.CrossProduct(_tin.Points[pA], triE.B, segment.B) > 0)
                    /* triA 'p' entirely right of segment, so we need to move left */
                    tA = atPrev;
                else
                    /* inserted triangle breakline is left/right 
                     * of 'pA' so we can bisect it */
                    break;
            }
        }

        /// <summary>
        /// Marks deleted the triangles around each corner of tStart, in turn.
        /// </summary>
        protected void RotateAroundPoint_DeleteTriangles(int tStart)
        {
            var def = _tin.TriangleDefinition[tStart];

            RotateAroundPoint_DeleteTriangles(tStart, def.p0);
            RotateAroundPoint_DeleteTriangles(tStart, def.p1);
            RotateAroundPoint_DeleteTriangles(tStart, def.p2);
        }

        void RotateAroundPoint_DeleteTriangles(int tStart, int pt)
        {
            var def = _tin.TriangleDefinition[tStart];

            MarkDeleted(tStart);
            int neighbor;
            while (true)
            {
                // Walks one way around pt and then the other, stopping at the hull (-1), on
                // getting back to tStart, or where the rotation reports inside.
                neighbor = def.GetClockwiseTriangleRotatingWithin(pt, out var inside);
                if (inside || neighbor == -1 || neighbor == tStart) break;

                def = _tin.TriangleDefinition[neighbor];
                MarkDeleted(neighbor);
            }

            while (true)
            {
                neighbor = def.GetCounterClockwiseTriangleRotatingWithin(pt, out var inside);
                if (inside || neighbor == -1 || neighbor == tStart) break;

                def = _tin.TriangleDefinition[neighbor];
                MarkDeleted(neighbor);
            }
        }
        #endregion

        #region Insert points

        void InsertMassPoints(ProgressReporter reporter)
        {
            if (_delaunayPoints != null)
                DelaunayInsertPoints(_delaunayPoints, true, reporter);
        }

        void InsertPerimeterPoints()
        {
            if (_perimeter == null) return;
            DelaunayInsertPoints(_perimeter, true, null);

            // With a cap set, each segment is densified at that length and the extra points are
            // inserted, so boundary edges follow the cap too. Points within tolerance of ones
            // already in are merged as duplicates.
            if (!double.IsNaN(_maxEdgeLen))
                for (int j = 0; j < _perimeter.SegmentCount; j++)
                {
                    Segment s = _perimeter.Segments[j];  // segments just "for loop" through points
                    Polyline dense = s.Densify(_maxEdgeLen);

                    if (dense.Count > 0) DelaunayInsertPoints(dense, true, null);
                }
        }


        void InsertBreaklinePoints()
        {
            if (_delaunayBreaklines == null) return;

            foreach (Polyline polyline in _delaunayBreaklines)
            {
                DelaunayInsertPoints(polyline, true, null);

                // Same densification as for the perimeter, applied per breakline.
                if (!double.IsNaN(_maxEdgeLen))
                    for (int i = 0; i < polyline.SegmentCount; i++)
                    {
                        Segment s = polyline.Segments[i];
                        Polyline dense = s.Densify(_maxEdgeLen);

                        if (dense.Count > 0) DelaunayInsertPoints(dense, true, null);
                    }
            }
        }

        #endregion

        #region internal triangle edge max length constraint

        void EnforceMaxLengthConstraintForInternalEdges()
        {
            if (double.IsNaN(_maxEdgeLen)) return;

            int edgesNotEnforced;
            // Passes repeat until one inserts nothing. The triangle count is reread on every step,
            // so triangles created by an insert are checked in the same pass. A midpoint within
            // tolerance of an existing point inserts nothing and skips the remaining edges of that
            // triangle.
            do
            {
                edgesNotEnforced = 0;
                for (int i = 0; i < _tin.TriangleDefinition.Count; i++)
                    for (int j = 0; j <= 2; j++)
                    {
                        /* skip super-points */
                        if (IsSuperPoint(_tin.TriangleDefinition[i].EdgePointA(j)) ||
                            IsSuperPoint(_tin.TriangleDefinition[i].EdgePointB(j)))
                            continue;

                        // Every branch measures length in XY only; Z and M just carry into the
                        // midpoint.
                        if (HasZ && HasM)
                        {
                            Segment4D e = _tin.Edge4D(i, j);

                            if (e.Length2D > _maxEdgeLen)
                            {
                                Point4D midpoint = e.MidPoint;

                                /* if true, then we inserted a new point */
                                if (DelaunayInsertPoint(midpoint, false) == false)
                                    break;
                                else
                                    edgesNotEnforced += 1;
                            }
                        }
                        else if (HasZ)
                        {
                            Segment3D e = _tin.Edge3D(i, j);

                            if (e.Length2D > _maxEdgeLen)
                            {
                                Point3D midpoint = e.MidPoint;

                                /* if true, then we inserted a new point */
                                if (DelaunayInsertPoint(midpoint, false) == false)
                                    break;
                                else
                                    edgesNotEnforced += 1;
                            }
                        }
                        else
                        {
                            Segment e = _tin.Edge(i, j);

                            if (e.Length > _maxEdgeLen)
                            {
                                Point midpoint = e.Midpoint();

                                /* if true, then we inserted a new point */
                                if (DelaunayInsertPoint(midpoint, false) == false)
                                    break;
                                else
                                    edgesNotEnforced += 1;
                            }
                        }
                    }
            } while (edgesNotEnforced != 0);
        }

        #endregion

        #region breakline and perimeter edges

        void EnforceBreakLineEdges()
        {
            if (_delaunayBreaklines == null) return;
            foreach (Polyline polyline in _delaunayBreaklines) EnforceEdgeSegments(polyline.Segment4D, false);
        }

        void EnforcePerimeterEdges()
        {
            if (_perimeter == null) return;
            EnforceEdgeSegments(_perimeter.Segment4D, true);
        }

        #endregion

        #region mark bad triangles

        void MarkBadTrianglesAsDeleted()
        {
            /* presently, MarkBadTrianglesAsDeleted_SinglePart
             * is what we wanted. MarkBadTrianglesAsDeleted_MultiPart
             * would define a perimeter as any interior holes, and 
             * we do not want this behavior. 
             * 
             * I "cheated" slightly by putting "MarkSuperTrianglesDeletedIfNoPerimeter" 
             * as a property on the DelaunayTinFactory. I put this logic into 
             * both singlepart and multipart mark bad triangles, and we can toggle 
             * that property to get the behavior we need for each. While two
             * functions that are so similar could be rolled into one
             * function and save us some space, it would compremise the 
             * readability of the final product so we need to leave 
             * both functions untouched permanetly. Some derived classes
             * do override one or the other of them. */
            MarkBadTrianglesAsDeleted_SinglePart();
        }

        /* perimeter holds a single part */
        protected virtual void MarkBadTrianglesAsDeleted_SinglePart()
        {
            Stack<int> trianglesToVisitStack = new Stack<int>();

            /* Every triangle connected to a super point must either have a triangle connection to it or
             * be flagged deleted to progress other parts of the TIN collection properly. Flagging it as
             * deleted, in this case, is called "marking the super triangle deleted." Clear logic towards
             * this point: */
            if (this.MarkSuperTrianglesDeletedIfNoPerimeter || _perimeter != null)
            {
                for (int i = 0; i < _tin.TriangleCount; i++)
                {
                    if (IsSuperTriangle(i))
                    {
                        MarkDeleted(i);
                        trianglesToVisitStack.Push(i);
                    }
                }
            }

            // With no perimeter, or one of three points or fewer, at most the super triangles are
            // marked.
            if (_perimeter == null || _perimeter.Count <= 3) return;

            // Flood fill from the super triangles that never crosses a perimeter edge, so
            // everything outside the perimeter is deleted and the inside is kept. It depends on
            // EnforcePerimeterEdges having flagged a closed ring; where the ring has a gap, the
            // fill reaches the inside too.
            while (trianglesToVisitStack.Count != 0)
            {
                int triIdx = trianglesToVisitStack.Pop();

                /* Because the code that drives this is very conservative, the current
                 * triangle we are looking at never needs to be checked to be valid for 
                 * deletion- it already is. */
                MarkDeleted(triIdx);

                /* TriangleDefinition is a struct, so we need to be very careful
                 * not to modify this triangle def if we need to use it again later
                 * or the for loop will keep tag-alongs. */
                var currFromDef = _tin.TriangleDefinition[triIdx];

                /* check edges: any triangle connected to this triangle across a non-perimeter edge must now be deleted. if 
                 * triangle does not exist, skip */
                if (currFromDef.at0 != -1 &&
                    !_tin.TriangleDefinition[currFromDef.at0].IsDeleted &&
                    currFromDef.IsEdge0Perimeter == false)
                    trianglesToVisitStack.Push(currFromDef.at0);

                if (currFromDef.at1 != -1 &&
                    !_tin.TriangleDefinition[currFromDef.at1].IsDeleted &&
                    currFromDef.IsEdge1Perimeter == false)
                    trianglesToVisitStack.Push(currFromDef.at1);

                if (currFromDef.at2 != -1 &&
                    !_tin.TriangleDefinition[currFromDef.at2].IsDeleted &&
                    currFromDef.IsEdge2Perimeter == false)
                    trianglesToVisitStack.Push(currFromDef.at2);
            }
        }

        /* perimeter represents multiple parts */
        protected virtual void MarkBadTrianglesAsDeleted_MultiPart()
        {
            Stack<int> trianglesToVisitStack = new Stack<int>();
            // One bit per triangle, sized once, since no triangles are added during this fill.
            BitArray triTester = new BitArray(_tin.TriangleDefinition.Count);

            for (int i = 0; i < _tin.TriangleDefinition.Count; i++)
            {
                var tri = _tin.TriangleDefinition[i];

                if (IsSuperPoint(tri.p0) || IsSuperPoint(tri.p1) || IsSuperPoint(tri.p2))
                {
                    triTester.Set(i, true);
                    trianglesToVisitStack.Push(i);
                    MarkDeleted(i);
                }
            }

            /* perimeter has holes in it, we need to loop on all 
             * existing inner perimeters too */
            if (_perimeter != null && _perimeter.Count > 3)
            {
                // Each crossing of a perimeter edge flips between kept and deleted. From a kept
                // triangle, the neighbour across a perimeter edge is deleted; from a deleted one,
                // it stays kept. Across an ordinary edge, the neighbour takes the state of the
                // current triangle. Starting from the deleted super triangles, crossing the outer
                // ring gives kept triangles and crossing an inner ring gives deleted ones again,
                // so holes come out deleted. triTester lets each triangle take its state from its
                // first visit only.
                Action<int, int, bool> atAction = (triIdx, atIdx, crossesPerim) =>
                {
                    if (atIdx == -1)
                        return;

                    if (triTester[atIdx])
                        return;

                    trianglesToVisitStack.Push(atIdx);
                    triTester.Set(atIdx, true);

                    TriangleDefinition triDef = _tin.TriangleDefinition[triIdx];
                    if (crossesPerim) // outside of extent
                    {
                        /* 1: If the current triangle is an outside eval triangle, and 
                         * the adjacent triangle is not, it is a perimeter line.
                         * 2: Also if the current triangle is not an outside triangle
                         * and the adjacent triangle is, we still have a perimeter 
                         * crossing */
                        if (triDef.IsDeleted == false)
                        {
                            MarkDeleted(atIdx);
                        }
                    }
                    else // adjacent 1 of 3 inside 3pt hull
                    {
                        /* 3: Adjacent to an inner edge presetn inside the 
                         * outer perimeter, we also need to mark this as 
                         * a perimeter edge and the adjacent also deleted */
                        if (triDef.IsDeleted)
                        {
                            MarkDeleted(atIdx);
                        }
                    }
                };

                while (trianglesToVisitStack.Count != 0)
                {
                    int currIndex = trianglesToVisitStack.Pop();

                    /* TriangleDefinition is a struct, so we need to be very careful
                     * not to modify this triangle def if we need to use it again later
                     * or the for loop will keep tag-alongs. */
                    TriangleDefinition currTriDef = _tin.TriangleDefinition[currIndex];

                    atAction(currIndex, currTriDef.at0, currTriDef.IsEdge0Perimeter);
                    atAction(currIndex, currTriDef.at1, currTriDef.IsEdge1Perimeter);
                    atAction(currIndex, currTriDef.at2, currTriDef.IsEdge2Perimeter);
                }
            }
        }
        #endregion
    }
}
