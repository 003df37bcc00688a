using Geospatial.DataStructures;
using Geospatial.PairedData;
using Geospatial.Rasters;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Utility;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.Vectors {

	[DebuggerDisplay("{TriangleCount} Triangles, {Count} Points")]
	public class Tin : PointCollection {

		/// <summary>
		/// The number of Points added to a Delaunay TIN definition to ensure
		/// all other points are interior and can form complete triangles.
		/// </summary>
		public static int SuperPointCount = 8;

		public IReadOnlyList<Triangle> Triangle { get; private set; }
		public IReadOnlyList<Triangle> Triangles { get { return Triangle; } }
		public IReadOnlyList<Triangle3D> Triangle3D { get; private set; }
		public IReadOnlyList<Triangle4D> Triangle4D { get; private set; }

		private readonly List<TriangleDefinition> _triangleDefinition;
		public List<TriangleDefinition> TriangleDefinition { get { return _triangleDefinition; } }

		public bool IsCleaned { get; private set; }

		private Extent _extentCached = Extent.NullExtent;
		public override Extent Extent {
			get {
				// NullExtent marks the cache as empty. PointDataModified resets it, so the next
				// read computes it again.
				if (this._extentCached.IsNull()) { this._extentCached = ComputeExtent(); }
				return this._extentCached;
			}
		}

		public int EdgeCount { get { throw new NotImplementedException(); } }

		public int TriangleCount { get { return TriangleDefinition.Count; } }
		/// <summary>
		/// While not cleaned, the first SuperPointCount points are the super points and are not
		/// counted. Example: 108 points with 8 super points gives 100.
		/// </summary>
		public int InputPointCount { get { return (IsCleaned) ? Count : Count - SuperPointCount; } }

		private double _area = double.NaN;
		public double Area {
			get {
				// NaN marks the cached area as not yet computed. Only non-deleted triangles count
				// toward it.
				if (Double.IsNaN(this._area)) {
					this._area = 0.0;
					for (int i = 0; i < TriangleDefinition.Count; i++) {
						if (!TriangleDefinition[i].IsDeleted) {
							this._area += Triangle[i].Area;
						}
					}
				}
				return this._area;
			}
		}

		#region Constructors

		public Tin(IEnumerable<Point> points, IEnumerable<TriangleDefinition> tris, bool isCleaned) : base(points) {
			this._triangleDefinition = tris.ToList();
			IsCleaned = isCleaned;
			Initialize();
		}

		public Tin(PointCollection points, IEnumerable<TriangleDefinition> tris, bool isCleaned) : base(points) {
			this._triangleDefinition = tris.ToList();
			IsCleaned = isCleaned;
			Initialize();
		}

		public Tin() : base(false, false) {
			this._triangleDefinition = new List<TriangleDefinition>();
			Initialize();
		}

		public Tin(IList<Point> points, int[,] connectivity) : base(points) {
			if (connectivity == null) { throw new ArgumentNullException(nameof(connectivity)); }
			if (connectivity.GetLength(1) != 3) { throw new ArgumentException("Connectivity array needs exactly 3 columns."); }

			// Adjacency starts as -1 on every edge and is filled in place below.
			_triangleDefinition = new List<TriangleDefinition>(connectivity.GetLength(0));
			for (int i = 0; i < connectivity.GetLength(0); i++) {
				int p0 = connectivity[i, 0];
				int p1 = connectivity[i, 1];
				int p2 = connectivity[i, 2];
				_triangleDefinition.Add(new TriangleDefinition(p0, p1, p2, -1, -1, -1));
			}
			// The Tin this call returns is not kept. What matters is that it writes adjacency and
			// perimeter flags straight into _triangleDefinition, and that has to happen before
			// Initialize.
			RebuildAdjacencyInformation(points, _triangleDefinition);
			IsCleaned = true;
			Initialize();
		}

		public static Tin Empty() { return new Tin(); }

		private void Initialize() {
			// These views are indexed like TriangleDefinition, including deleted entries, so index
			// t means the same triangle in every collection.
			Triangle = new VirtualTriangleCollection(this);
			Triangle3D = new VirtualTriangle3DCollection(this);
			Triangle4D = new VirtualTriangle4DCollection(this);
			this._extentCached = ComputeExtent();
		}

		protected override void PointDataModified() {
			base.PointDataModified();
			this._area = double.NaN;
			this._extentCached = Extent.NullExtent;
		}

		/// <summary>
		/// Reading Extent and Area fills their lazy caches now. Threads that read them later then
		/// find them already set and don't write to them at the same moment.
		/// </summary>
		public void EnsureThreadsafeLocals() {
			var x = Extent;
			var a = Area;
		}

		#endregion

		#region Instance Methods

		/// <summary>
		/// Removes all deleted triangles. Just leaves a hole.
		/// </summary>
		public void RemoveDeletedTriangles() {
			// Compacts the triangle list in place. v counts the live triangles seen so far and is
			// never greater than i, so writing a triangle into slot v never overwrites one that
			// hasn't been visited yet. Example: with triangles 0..3 and 1 deleted, 2 and 3 move to
			// slots 1 and 2 and the list is cut to 3 entries.
			int v = 0; //"vacant" slot for triangles still in use.
			for (int i = 0; i < _triangleDefinition.Count; i++) {
				var tri = _triangleDefinition[i];
				if (tri.IsDeleted) {
					//Replace any adjacency pointers to this triangle with pointers to -1
					if (tri.at0 != -1) {
						// A deleted triangle's neighbours lose their link to it (set to -1), so
						// those edges become open boundary edges in the compacted list.
						int oi = tri.at0;
						var otri = _triangleDefinition[oi];
						otri.ChangeAdjacentTriangle(i, -1);
						_triangleDefinition[oi] = otri;
					}
					if (tri.at1 != -1) {
						int oi = tri.at1;
						var otri = _triangleDefinition[oi];
						otri.ChangeAdjacentTriangle(i, -1);
						_triangleDefinition[oi] = otri;
					}
					if (tri.at2 != -1) {
						int oi = tri.at2;
						var otri = _triangleDefinition[oi];
						otri.ChangeAdjacentTriangle(i, -1);
						_triangleDefinition[oi] = otri;
					}
				} else { //GOOD TRIANGLE

					//Update any adjacency pointers to/from this triangle with the new adjacency pointer
					if (tri.at0 != -1) {
						// Each neighbour still refers to this triangle by its old index i, so that
						// reference is changed to the new slot v before the triangle moves.
						int oi = tri.at0;
						var otri = _triangleDefinition[oi];
						otri.ChangeAdjacentTriangle(i, v);
						_triangleDefinition[oi] = otri;
					}
					if (tri.at1 != -1) {
						int oi = tri.at1;
						var otri = _triangleDefinition[oi];
						otri.ChangeAdjacentTriangle(i, v);
						_triangleDefinition[oi] = otri;
					}
					if (tri.at2 != -1) {
						int oi = tri.at2;
						var otri = _triangleDefinition[oi];
						otri.ChangeAdjacentTriangle(i, v);
						_triangleDefinition[oi] = otri;
					}

					//Move triangle into new spot.
					_triangleDefinition[v] = tri;

					// v only advances for live triangles, so after the loop slots v and beyond
					// hold stale or duplicate entries.
					v++;
				}

			}

			//Remove vacant spots from the list
			int remCount = _triangleDefinition.Count - v;
			// Cutting the tail has to wait until every adjacency reference has been moved;
			// removing earlier would shift indexes that are still being rewritten.
			if (remCount > 0) { _triangleDefinition.RemoveRange(v, remCount); }
			_triangleSpatialIndex = null;

			//Cleanup any orphan points.
			SqueezePoints();

			// Point indexes have changed, so the cached area and extent are dropped.
			PointDataModified();
			IsCleaned = true;
		}
		/// <summary>
		/// Removes points that no live triangle uses and renumbers triangle corners to match. A
		/// remapped index is never larger than the original, so copying forward in one pass keeps
		/// each point before its old slot can be reused. Example: used = [true, false, true] gives
		/// remap [0, -1, 1] and 2 points kept.
		/// </summary>
		private void SqueezePoints() {
			var used = GetUsedPointArray();
			int pcnt;
			var remappedPoints = GetRemappedPoints(used, out pcnt);

			for (int p = 0; p < _points.Count; p++) {
				int v = remappedPoints[p]; //Point "vacant" spot.
				if (v == -1) { continue; }
				_points[v] = _points[p];
				if (HasZ) { Z[v] = Z[p]; }
				if (HasM) { M[v] = M[p]; }
			}

			// Everything from pcnt onward is a stale copy left behind by the forward moves.
			_points.RemoveRange(pcnt, _points.Count - pcnt);
			if (HasZ) { _z.RemoveRange(pcnt, _z.Count - pcnt); }
			if (HasM) { _m.RemoveRange(pcnt, _m.Count - pcnt); }

			// Adjacency and flags are kept and only the corner indexes change. This relies on
			// deleted triangles having already been removed, because their corners may map to -1.
			for (int i = 0; i < _triangleDefinition.Count; i++) {
				var tri = _triangleDefinition[i];
				var newTri = new TriangleDefinition(remappedPoints[tri.p0],
													 remappedPoints[tri.p1],
													 remappedPoints[tri.p2],
													 tri.at0, tri.at1, tri.at2, tri.Flags);
				_triangleDefinition[i] = newTri;
			}
		}
		private bool[] GetUsedPointArray() {
			bool[] isUsed = new bool[_points.Count];
			for (int i = 0; i < _triangleDefinition.Count; i++) {
				var tri = _triangleDefinition[i];
				if (tri.IsDeleted) { continue; }
				isUsed[tri.p0] = true;
				isUsed[tri.p1] = true;
				isUsed[tri.p2] = true;
			}
			return isUsed;
		}
		/// <summary>
		/// Used points get consecutive new indexes in their original order. Unused points get -1.
		/// pointCount is the number of points kept.
		/// </summary>
		private int[] GetRemappedPoints(bool[] pointsUsed, out int pointCount) {
			int[] remappedIdx = new int[_points.Count];
			pointCount = 0;
			for (int p = 0; p < _points.Count; p++) {
				if (!pointsUsed[p]) {
					remappedIdx[p] = -1;
					continue;
				}
				remappedIdx[p] = pointCount;
				pointCount++;
			}
			return remappedIdx;
		}

		public bool Validate(ProgressReporter prog = null) {
			if (prog == null) { prog = ProgressReporter.None(); }
			bool success = true;
			// Errors are reported and checking continues, so one call lists every problem. success
			// stays false once any check fails.
			Action<int, int, bool> CheckOppTriIdx = (curTriIdx, oppTriIdx, isPerimEdge) => {
				var ct = TriangleDefinition[curTriIdx];
				if (IsCleaned && ct.IsDeleted) {
					prog.ReportMessage("Triangle " + curTriIdx + " is deleted, but the TIN claims it's been cleaned.", MessageType.Error);
					success = false;
				}
				if (!this.IsCleaned && ct.IsSuperTriangle(Tin.SuperPointCount) && !ct.IsDeleted) {
					prog.ReportMessage("Triangle " + curTriIdx + " is a Super Triangle, but was not deleted.", MessageType.Error);
					success = false;
				}
				if (oppTriIdx == -1) {
					//Check if we are marked as a perim at this edge or completely deleted
					if (!isPerimEdge && !ct.IsDeleted) {
						prog.ReportMessage("Triangle " + curTriIdx + " has an edge that points to -1 (no adjacent triangle), but isn't flagged as a perimeter edge.", MessageType.Error);
						success = false;
					}
					return;
				}
				var ot = TriangleDefinition[oppTriIdx];
				// An edge should be marked as perimeter exactly when one of its two triangles is
				// deleted and the other is not.
				bool tridel = ct.IsDeleted ^ ot.IsDeleted;
				// Adjacency has to be two-way: the neighbour must point back to this triangle.
				if (ot.at0 == curTriIdx || ot.at1 == curTriIdx || ot.at2 == curTriIdx) {
					if (isPerimEdge && !tridel) {
						prog.ReportMessage(curTriIdx + " and " + oppTriIdx + " share a perimeter edge, but they both have IsDeleted = " + ct.IsDeleted, MessageType.Error);
						success = false;
						return;
					}
					if (!isPerimEdge && tridel) {
						prog.ReportMessage(curTriIdx + " and " + oppTriIdx + " don't share a perimeter edge, but one is deleted and one is not.", MessageType.Error);
						success = false;
						return;
					}
				} else {
					success = false;
					prog.ReportMessage("Error with bidirectional pointers: " + curTriIdx + " <-> " + oppTriIdx, MessageType.Error);
				}
			};
			for (int curTri = 0; curTri < TriangleCount; curTri++) {
				TriangleDefinition ct = TriangleDefinition[curTri];
				CheckOppTriIdx(curTri, ct.at0, ct.IsEdge0Perimeter);
				CheckOppTriIdx(curTri, ct.at1, ct.IsEdge1Perimeter);
				CheckOppTriIdx(curTri, ct.at2, ct.IsEdge2Perimeter);
				var t = Triangle[curTri];
				if (t.IsColinear()) {
					prog.ReportMessage("Triangle points are colinear: " + curTri, MessageType.Error);
					success = false;
				}
				// Every triangle must be counter-clockwise, meaning a strictly positive cross
				// product. FindTriangleContainingPoint relies on this sign to decide containment.
				if (Vector.CrossProduct(t.PointA.X, t.PointA.Y, t.PointB.X, t.PointB.Y, t.PointC.X, t.PointC.Y) <= 0) {
					prog.ReportMessage("Triangle orientation is reversed: " + curTri, MessageType.Error);
					success = false;
				}
			}
			return success;
		}
		protected static bool Validate(PointCollection points, List<TriangleDefinition> triangles) {
			// Stops at the first failure. The colinear test here only catches corners that all
			// share one X or all share one Y. A triangle with no neighbours at all is rejected.
			for (int t = 0; t < triangles.Count; t++) {
				var tri = triangles[t];
				//Check that all three points have different x coords
				if (points[tri.p0].X == points[tri.p1].X && points[tri.p0].X == points[tri.p2].X) {
					return false;
				}
				//Check that all three points have different y coords
				if (points[tri.p0].Y == points[tri.p1].Y && points[tri.p0].Y == points[tri.p2].Y) {
					return false;
				}
				//Need at least one adjacent triangle.
				if (tri.at0 == -1 && tri.at1 == -1 && tri.at2 == -1) {
					return false;
				}
				//Check if AT0 actually points back to this triangle
				//Check if AT0 is equal to AT1 or AT2
				if (tri.at0 != -1) {
					var oTri = triangles[tri.at0];
					if (oTri.at0 != t && oTri.at1 != t && oTri.at2 != t) {
						return false;
					}
					if (tri.at0 == tri.at1 || tri.at0 == tri.at2) {
						return false;
					}
				}
				//Check if AT1 actually points back to this triangle
				//Check if AT1 is equal to AT0 or AT2
				if (tri.at1 != -1) {
					var oTri = triangles[tri.at1];
					if (oTri.at0 != t && oTri.at1 != t && oTri.at2 != t) {
						return false;
					}
					if (tri.at1 == tri.at0 || tri.at1 == tri.at2) {
						return false;
					}
				}
				//Check if AT2 actually points back to this triangle
				//Check if AT2 is equal to AT1 or AT0
				if (tri.at2 != -1) {
					var oTri = triangles[tri.at2];
					if (oTri.at0 != t && oTri.at1 != t && oTri.at2 != t) {
						return false;
					}
					if (tri.at2 == tri.at0 || tri.at2 == tri.at1) {
						return false;
					}
				}
			}
			return true;
		}

		/// <summary>
		/// After deserializing a Mesh, the adjacency information will not be there.
		/// This will rebuild it based on Triangle connectivity.
		/// </summary>
		public static Tin RebuildAdjacencyInformation(IList<Point> Points, IList<TriangleDefinition> triangleDefinitions) {
			// Returns null and changes nothing when there are no points or no triangles.
			if (Points.Count == 0 || triangleDefinitions.Count == 0) { return null; }
			// For each point, adjPtIdx lists the points it shares an edge with. adjTriInx lists,
			// at the same position, the triangle that first recorded that edge. Together they let
			// the second triangle on an edge find the first.
			List<int>[] adjPtIdx = new List<int>[Points.Count];
			List<int>[] adjTriInx = new List<int>[Points.Count];
			for (int i = 0; i < Points.Count; i++) {
				adjPtIdx[i] = new List<int>();
				adjTriInx[i] = new List<int>();
			}
			bool foundDelTris = false; //If we find any deleted triangles, then we mark the TIN as not cleaned.

			//Reset all tri-to-tri adjacency information
			for (int i = 0; i < triangleDefinitions.Count; i++) {
				// All adjacency is cleared first so stale links from the source cannot survive.
				// Deleted triangles are still linked to their neighbours.
				var tri = triangleDefinitions[i];
				if (tri.IsDeleted) { foundDelTris = true; }
				tri.at0 = tri.at1 = tri.at2 = -1;
				triangleDefinitions[i] = tri;
			}

			// The first triangle to reach an edge records it. The second finds the record and the
			// two are linked to each other. Each list search costs time in proportion to how many
			// points are connected to that point.
			for (int curTri = 0; curTri < triangleDefinitions.Count; curTri++) {
				//Process each of this triangle's 3 edges
				for (int ep = 0; ep < 3; ep++) {
					var tri = triangleDefinitions[curTri];
					//Extract the points for this TRIANGLE EDGE.
					tri.EdgePoints(ep, out int pt1_ccw, out int pt2_cw);

					//Search the adjacency arrays for p2.
					int idx = adjPtIdx[pt1_ccw].IndexOf(pt2_cw);

					//p2 was not an entry in p1's adjacency list.
					//Add edge p1 ccw p2 to the lists.
					if (idx == -1) {
						adjPtIdx[pt1_ccw].Add(pt2_cw);
						adjPtIdx[pt2_cw].Add(pt1_ccw);
						adjTriInx[pt1_ccw].Add(curTri);
						adjTriInx[pt2_cw].Add(curTri);
						continue;
					}

					//Established adjacency
					//Recover the triangle idx that share this edge
					int adjTriIdx = adjTriInx[pt1_ccw][idx];

					//Obtain the found triangle
					tri.SetAdjacentTriangle(pt1_ccw, pt2_cw, adjTriIdx);
					// Both triangles are changed, so each one is stored back into the list before
					// the next edge is handled.
					TriangleDefinition adjTri = triangleDefinitions[adjTriIdx];

					//Update the found triangle to have the current triangle as an adjacent tri
					adjTri.SetAdjacentTriangle(pt1_ccw, pt2_cw, curTri);

					//Save the current triangle back
					triangleDefinitions[curTri] = tri;

					//Save the found triangle back
					triangleDefinitions[adjTriIdx] = adjTri;
				}
			}

			// Perimeter flags depend on the adjacency just built, so they are set last.
			EstablishPerimeterFlags(triangleDefinitions, Tin.SuperPointCount);
			return new Tin(Points, triangleDefinitions, !foundDelTris);
		}
		public bool IsSuperTriangle(int triIdx, int superPtCount) {
			var tri = TriangleDefinition[triIdx];
			return tri.IsSuperTriangle(superPtCount);
		}
		public static void EstablishPerimeterFlags(IList<TriangleDefinition> triangleDefinitions, int superPtCount) {
			// Flags are only ever set here, never cleared. An edge is marked as perimeter when it
			// has no neighbour or when exactly one side is deleted. The flag goes on both
			// triangles so the edge reads the same from either side.
			for (int tIdx = 0; tIdx < triangleDefinitions.Count; tIdx++) {
				var tri = triangleDefinitions[tIdx];
				for (int e = 0; e <= 2; e++) {
					int oIdx = tri.AdjacentTriangleIdx(e); //Other triangle index
					if (tri.IsDeleted == true) {
						//If this Triangle is deleted and adjacent to a non-deleted triangle, update the non-deleted triangle's
						//  flags to have an edge at the adjacent position.
						if (oIdx != -1) {
							var otri = triangleDefinitions[oIdx];
							if (!otri.IsDeleted) {
								tri.SetEdgeIsPerimeter(e, true);
								otri.SetEdgeIsPerimeter(otri.GetEdge012(tIdx), true);

								triangleDefinitions[tIdx] = tri;
								triangleDefinitions[oIdx] = otri;
							}
						}
					} else {
						if (oIdx == -1) { //No other triangle, so we on an edge.
							tri.SetEdgeIsPerimeter(e, true);
							triangleDefinitions[tIdx] = tri;
							continue;
						}
						var otri = triangleDefinitions[oIdx];
						if (otri.IsDeleted) {//Other triangle is deleted, so we are on an edge.
							tri.SetEdgeIsPerimeter(e, true);
							otri.SetEdgeIsPerimeter(otri.GetEdge012(tIdx), true);

							triangleDefinitions[tIdx] = tri;
							triangleDefinitions[oIdx] = otri;
						}
					}
				}
			}
		}

		/// <summary>
		/// When an outside application is using the Points property of TIN, it knows the points as being INDEXED FROM ZERO,
		/// meaning that if this triangulation has superpoints, the external application is using points of IDX == POINT + SUPERCOUNT.
		/// This method converts the indexes from the external application into usable, internal indexes.
		/// </summary>
		/// <param name="indexes">A list of point indexes referenced from the triangulation.</param>
		public void ConvertPointIndexes(int[] indexes) {
			// Changes the caller's array in place. Nothing happens once the TIN is cleaned.
			// Example: with 8 super points, index 10 becomes 2.
			if (this.IsCleaned) { return; }
			for (int i = 0; i < indexes.Length; i++) {
				indexes[i] -= SuperPointCount;
			}
		}

		/// <summary>
		/// Starting at an exterior point, determine the first triangle index that the line from pt1 to pt2 passes through. This is used to
		/// accelerate the process of streaming over many (or all) the triangles intersected by the line.
		/// </summary>
		/// <param name="anyConnectedTriIdx">Any triangle that is connected to the startPointIdx that the segment will pass through</param>
		/// <param name="exitTriIdx">The clockwise triangle index to indicate to the search if the exitEdge points to a perimeter edge or an actual point</param>
		public void FindExit(int startPointIdx, int anyConnectedTriIdx, Point target, double tolerance, out EdgeDefinition exitEdge, out int exitTriIdx) {
			// Fans out around the start point. The result either names a triangle corner the
			// segment runs through (exitTriIdx = -1) or a triangle whose opposite edge it crosses
			// (exitEdge is the null edge).
			var travTriIdx = TrianglesAroundPointCCW(startPointIdx, anyConnectedTriIdx);
			var start = Points[startPointIdx];
			var ray = start.To(target);
			var line = new Segment(start, target);

			//Look for a matched point first.
			foreach (int ti in travTriIdx) {
				// Hitting a vertex within tolerance takes priority over crossing an edge, so a
				// segment that grazes a corner is reported as hitting that point.
				var t = TriangleDefinition[ti];
				int cwPtIdx = t.GetClockwisePointWithinTriangle(startPointIdx);
				bool isMatch;
				if (line.IsColinear(Points[cwPtIdx], tolerance, out isMatch)) {
					if (isMatch) { //We struck at a point, so it's time to leave.
						exitTriIdx = -1;
						var e012 = t.GetEdge012(startPointIdx, cwPtIdx);
						exitEdge = this.GetEdgeDefinition(ti, e012);
						return;
					}
				}
			}

			//Now see if we can find an opposing ray, passing through some segment interior to the triangulation.
			// "Within triangle" names run round the triangle, so around the start point they are
			// reversed: the point next within the triangle counter-clockwise lies clockwise of the other.
			foreach (int ti in travTriIdx) {
				var t = TriangleDefinition[ti];
				int cwPtIdx = t.GetCounterClockwisePointWithinTriangle(startPointIdx);
				Point cwPt = Points[cwPtIdx];
				var cwSeg = new Segment(start, cwPt);
				var cwRay = cwSeg.AsVector();
				// The ray has to lie strictly between the triangle's clockwise and
				// counter-clockwise sides. A ray lying along a side is caught by the vertex pass
				// above instead.
				if (ray.CrossProduct(cwRay) >= 0) { continue; }

				int ccwPtIdx = t.GetClockwisePointWithinTriangle(startPointIdx);
				Point ccwPt = Points[ccwPtIdx];
				var ccwSeg = new Segment(start, ccwPt);
				var ccwRay = ccwSeg.AsVector();
				if (ray.CrossProduct(ccwRay) <= 0) { continue; }

				exitTriIdx = ti;
				exitEdge = EdgeDefinition.NullEdgeDefinition(); //non-null, but has -1 values within.
				return;
			}

			//Should never get here. If we get here, the triangulation or the logic is flawed.
			throw new Exception("Likely invalid triangulation");
		}
		public void UpdatePointZ(int p, Point3D point) { UpdatePointZ(p, point.Z); }
		public void UpdatePointZ(int p, double z) {
			if (HasZ) { Z[p] = z; }
		}
		public void UpdatePointZM(int p, Point4D point) { UpdatePointZM(p, point.Z, point.M); }
		public void UpdatePointZM(int p, double z, double m) {
			if (HasZ) { Z[p] = z; }
			if (HasM) { M[p] = m; }
		}
		public void SetEdgeFlags(int triIdx, int pA, int pB, bool? isPerimeter = null, bool? isBreakline = null) {
			SetEdgeFlags(GetEdgeDefinition(triIdx, pA, pB), isPerimeter, isBreakline);
		}
		public void SetEdgeFlags(EdgeDefinition ed, bool? isPerimeter, bool? isBreakline) {
			// The flag is set on both sides of the edge. A -1 side (open boundary) is skipped. A
			// null flag leaves that flag as it is.
			SetEdgeFlags(ed.ATriangleIndex, ed.AEdge012, isPerimeter, isBreakline);
			SetEdgeFlags(ed.BTriangleIndex, ed.BEdge012, isPerimeter, isBreakline);
		}
		private void SetEdgeFlags(int triIdx, int e012, bool? isPerimeter, bool? isBreakline) {
			if (triIdx == -1) { return; }
			var t = this._triangleDefinition[triIdx];
			if (isPerimeter.HasValue) { t.SetEdgeIsPerimeter(e012, isPerimeter.Value); }
			if (isBreakline.HasValue) { t.SetEdgeIsBreakline(e012, isBreakline.Value); }
			this._triangleDefinition[triIdx] = t;
		}


		public Tin RetriangulateDelaunay() {
			Polygon hull = GetPolygonHull();
			DelaunayTinFactory dtin = new DelaunayTinFactory(null);
			return dtin.ComputeTIN(hull, (IList<Polyline>)null, new PointCollection(Points.Skip(IsCleaned ? 0 : SuperPointCount)), null);
		}
		public bool IsSuperTriangle(int tIdx) {
			if (IsCleaned) { return false; }
			var tri = TriangleDefinition[tIdx];
			// Super points take the lowest indexes, so any corner below SuperPointCount marks a
			// super triangle. Once cleaned this is always false.
			if (tri.p0 < SuperPointCount || tri.p1 < SuperPointCount || tri.p2 < SuperPointCount) { return true; }
			return false;
		}
		public Segment Edge(EdgeDefinition ed) {
			return new Segment(_points[ed.APointIndex], _points[ed.BPointIndex]);
		}
		public Segment GetEdgeSegment(int t, int e012) { return Edge(t, e012); }
		public Segment GetEdgeSegment(EdgeDefinition ed) { return new Segment(_points[ed.APointIndex], _points[ed.BPointIndex]); }
		public Segment Edge(int t, int e012) {
			this.TriangleDefinition[t].EdgePoints(e012, out int p1, out int p2);
			return new Segment(_points[p1], _points[p2]);
		}
		public Segment3D Edge3D(int t, int e012) {
			if (!HasZ) { throw new NotSupportedException(); }
			int p1 = this.TriangleDefinition[t].EdgePointA(e012);
			int p2 = this.TriangleDefinition[t].EdgePointB(e012);
			return new Segment3D(new Point3D(this.Points[p1], _z[p1]), new Point3D(this.Points[p2], _z[p2]));
		}
		public Segment4D Edge4D(int t, int e012) {
			if (!HasZ) { throw new NotSupportedException(); }
			if (!HasM) { throw new NotSupportedException(); }
			int p1 = this.TriangleDefinition[t].EdgePointA(e012);
			int p2 = this.TriangleDefinition[t].EdgePointB(e012);
			return new Segment4D(this.Point4D[p1], this.Point4D[p2]);
		}

		public Segment Edge(int eIdx) { throw new NotImplementedException("Edges are not independently indexed yet."); }

		/// <summary>
		/// Returns the nearest Edge in this triangulation to the given point.
		/// </summary>
		/// <param name="pt">The point to measure from.</param>
		/// <param name="edgeDef">The ID of the closest edge.</param>
		/// <param name="fractionAlong">The fraction along the nearest edge</param>
		public void NearestPerimeterEdge(Point pt, out EdgeDefinition edgeDef, out double fractionAlong) {
			NearestEdge(pt, GetAllPerimeterEdges(), out edgeDef, out fractionAlong);
		}
		public void NearestExternalEdge(Point pt, out EdgeDefinition edgeDef, out double fractionAlong) {
			NearestEdge(pt, GetAllExternalEdges(), out edgeDef, out fractionAlong);
		}
		private void NearestEdge(Point pt, List<EdgeDefinition> edges, out EdgeDefinition edgeDef, out double fractionAlong) {
			// When there are no edges, the result is the null edge with a NaN fraction and no
			// exception.
			double minDistance = double.MaxValue;
			if (edges.IsNullOrEmpty()) {
				//No edges found
				edgeDef = EdgeDefinition.NullEdgeDefinition();
				fractionAlong = double.NaN;
				return;
			}
			fractionAlong = 0;
			edgeDef = new EdgeDefinition();

			for (int i = 0; i < edges.Count; i++) {
				var ed = edges[i];
				var seg = Edge(ed.ATriangleIndex, ed.AEdge012);
				double dist = seg.DistanceToPoint(pt);
				if (dist < minDistance) {
					minDistance = dist;
					// The projection can fall past either end of the nearest edge, so the fraction
					// is clamped to 0..1. Example: -0.2 becomes 0.
					fractionAlong = seg.FractionAlong(pt);
					edgeDef = ed;
					//Closest intersection may be slightly off the range
					fractionAlong = System.Math.Min(System.Math.Max(fractionAlong, 0), 1);
				}
			}

			// Only reached when no distance was below MaxValue, for example when every distance is
			// NaN.
			if (minDistance == double.MaxValue) { throw new Exception("No valid edges found - possible invalid TIN"); }
		}

		//Used to cache the previously found triangle in order to accelerate the point search.
		private int _previousSearchTriangle = -1;
		/// <summary>
		/// Finds the Triangle Index that contains the requestedPoint.
		/// Can return -1 if the requestedPoint is not contained in any triangles.
		/// Good for testing outside the boundaries of the triangle definition.
		/// </summary>
		/// <param name="point"></param>
		public int FindTriangleContainingPoint(Point point) {
			//See: http://jgt.akpeters.com/papers/ShewchukTriangle/triangle.html
			int currentTriIdx = _previousSearchTriangle;
			// Starts the walk from the last triangle found, which is fast for nearby points in a
			// row. That cache is a shared field, so concurrent callers should use
			// FindTriangleContainingPointThreadsafe instead.
			if (currentTriIdx < 0 || currentTriIdx > _triangleDefinition.Count - 1) { currentTriIdx = 0; }

			// Initialize the counter, and recorder.
			int count = 0;
			int lastTri = -1;

			TriangleDefinition curTri;
			double minV = 0, o1, o2;
			int e012_minV = 0;
			// Walk: if all three edge tests are at least zero, the point is inside or on the
			// triangle. Otherwise the walk crosses the edge with the smallest test. It stops at a
			// -1 neighbour (outside the hull) or after TriangleCount steps, and returns -1 in both
			// cases.
			for (; (currentTriIdx != -1) && (count != _triangleDefinition.Count); currentTriIdx = curTri.AdjacentTriangleIdx(e012_minV), count++) {
				curTri = _triangleDefinition[currentTriIdx];
				o1 = Vector.CrossProduct(_points[curTri.p0], _points[curTri.p1], point);
				o2 = Vector.CrossProduct(_points[curTri.p1], _points[curTri.p2], point);
				double o3 = Vector.CrossProduct(_points[curTri.p2], _points[curTri.p0], point);
				Utility.MathHelpers.Min3Index(o1, o2, o3, ref e012_minV, ref minV);
				if (minV >= 0) {
					_previousSearchTriangle = currentTriIdx;
					return currentTriIdx;
				}

				int nextId = curTri.AdjacentTriangleIdx(e012_minV);
				// If the next triangle is the one just left, the point sits between the two. The
				// lower index is returned so the answer doesn't depend on which way the walk
				// arrived.
				if (lastTri == nextId)
					return System.Math.Min(nextId, currentTriIdx);
				lastTri = currentTriIdx;
			}
			return -1;
		}
		/// <summary>
		/// t is both the starting hint and the result. It ends as -1 when the point is not found.
		/// No instance state is written, so each thread keeps its own t.
		/// </summary>
		public void FindTriangleContainingPointThreadsafe(Point point, ref int t) {
			//See: http://jgt.akpeters.com/papers/ShewchukTriangle/triangle.html
			if (t < 0 || t > _triangleDefinition.Count - 1) { t = 0; }

			// Initialize the counter, and recorder.
			int count = 0;
			int lastTri = -1;

			TriangleDefinition curTri;
			double minV = 0, o1, o2;
			int e012_minV = 0;
			for (; (t != -1) && (count != _triangleDefinition.Count); count++) {
				curTri = _triangleDefinition[t];
				o1 = Vector.CrossProduct(_points[curTri.p0], _points[curTri.p1], point);
				o2 = Vector.CrossProduct(_points[curTri.p1], _points[curTri.p2], point);
				double o3 = Vector.CrossProduct(_points[curTri.p2], _points[curTri.p0], point);
				Utility.MathHelpers.Min3Index(o1, o2, o3, ref e012_minV, ref minV);
				if (minV >= 0) {
					return;
				}

				int nextId = curTri.AdjacentTriangleIdx(e012_minV);
				if (nextId != -1 && lastTri == nextId) {
					return;
				}
				lastTri = t;
				t = nextId;
			}
			// Reached when the walk leaves the mesh or uses up its step limit.
			t = -1;
		}

		/// <summary>As FindTriangleContainingPointThreadsafe: t is the starting hint and the result (-1 when not found).</summary>
		public void FindTriangleContainingPoint(Point point, ref int t) { FindTriangleContainingPointThreadsafe(point, ref t); }

		/// <summary>
		/// As FindTriangleCheckNearbyCorners, walking from the hint t, which ends as the triangle
		/// found (-1 outside the TIN).
		/// </summary>
		public void FindTriangleCheckNearbyCorners(Point point, double nearTolerance, ref int t, out int p) {
			FindTriangleContainingPointThreadsafe(point, ref t);
			p = -1;
			if (t == -1) { return; }
			var tri = this.TriangleDefinition[t];
			if (point.CloseToXY(Points[tri.p0], nearTolerance) ||
				point.CloseToXY(Points[tri.p1], nearTolerance) ||
				point.CloseToXY(Points[tri.p2], nearTolerance)) {
				p = ClosestPoint(point, tri.p0, tri.p1, tri.p2);
			}
		}

		/// <summary>
		/// Finds the live triangle whose corners' (Z, M) values, read as X and Y, hold the point,
		/// trying the hint t first; t ends as -1 when none does.
		/// </summary>
		public void FindTriangleContainingZMPoint(Point zm, ref int t) {
			bool Holds(int i) {
				var d = _triangleDefinition[i];
				if (d.IsDeleted) { return false; }
				Point a = new Point(Z[d.p0], M[d.p0]), b = new Point(Z[d.p1], M[d.p1]), c = new Point(Z[d.p2], M[d.p2]);
				double o1 = Vector.CrossProduct(a, b, zm), o2 = Vector.CrossProduct(b, c, zm), o3 = Vector.CrossProduct(c, a, zm);
				double tol = 1e-12 * Math.Max(1, Math.Abs(Vector.CrossProduct(a, b, c)));
				return (o1 >= -tol && o2 >= -tol && o3 >= -tol) || (o1 <= tol && o2 <= tol && o3 <= tol);
			}
			if (t >= 0 && t < _triangleDefinition.Count && Holds(t)) { return; }
			for (int i = 0; i < _triangleDefinition.Count; i++) {
				if (Holds(i)) { t = i; return; }
			}
			t = -1;
		}

		public int FindTriangleCheckNearbyCorners(Point point, double nearTolerance, out int p) {
			//Find the containing triangle
			int tIdx = FindTriangleContainingPoint(point);
			p = -1;//Signal no found corners.

			if (tIdx == -1) { return -1; } //in this case outside the mesh triangle area

			//Check if it is near a triangle corner.
			var t = this.TriangleDefinition[tIdx];
			// p is set only when some corner is within tolerance. It is then the nearest of the
			// three corners, which may not be the one that passed the tolerance test.
			if (point.CloseToXY(Points[t.p0], nearTolerance) ||
				point.CloseToXY(Points[t.p1], nearTolerance) ||
				point.CloseToXY(Points[t.p2], nearTolerance)) {
				p = ClosestPoint(point, t.p0, t.p1, t.p2);
			} else {
				p = -1;
			}
			return tIdx;
		}
		public int FindTriangleCheckNearbyCornersAndEdges(Point point, double nearTolerance, out int p, out EdgeDefinition ed) {
			//Find the containing triangle
			int tIdx = FindTriangleContainingPoint(point);
			ed = EdgeDefinition.NullEdgeDefinition();
			p = -1;//Signal no found corners.

			if (tIdx == -1) { return -1; } //in this case outside the mesh triangle area

			//Check if it is near a triangle corner.
			var t = this.TriangleDefinition[tIdx];
			if (point.CloseToXY(Points[t.p0], nearTolerance) ||
				point.CloseToXY(Points[t.p1], nearTolerance) ||
				point.CloseToXY(Points[t.p2], nearTolerance)) {
				p = ClosestPoint(point, t.p0, t.p1, t.p2);
			} else {
				p = -1;
				//Otherwise check if we are near to an edge.
				var e0 = new Segment(Points[t.p0], Points[t.p1]);
				// Edges are only checked when no corner matched, in order 0, 1, 2, and the first
				// edge within tolerance wins.
				if (e0.DistanceToPoint(point) < nearTolerance) {
					ed = this.GetEdgeDefinition(tIdx, 0);
				} else {
					var e1 = new Segment(Points[t.p1], Points[t.p2]);
					if (e1.DistanceToPoint(point) < nearTolerance) {
						ed = this.GetEdgeDefinition(tIdx, 1);
					} else {
						var e2 = new Segment(Points[t.p2], Points[t.p0]);
						if (e2.DistanceToPoint(point) < nearTolerance) {
							ed = this.GetEdgeDefinition(tIdx, 2);
						}
					}
				}
			}
			return tIdx;
		}
		public int FindTriangleAndNearestPointIndex(Point point, out int p) {
			int tIdx = FindTriangleContainingPoint(point);
			if (tIdx == -1) { p = -1; return -1; }
			var t = this.TriangleDefinition[tIdx];
			p = ClosestPoint(point, t.p0, t.p1, t.p2);
			return tIdx;
		}
		public void FindTriangleAndNearestPointIndexThreadsafe(Point point, ref int t, out int p) {
			FindTriangleContainingPointThreadsafe(point, ref t);
			if (t == -1) { p = -1; return; }
			var tr = this.TriangleDefinition[t];
			p = ClosestPoint(point, tr.p0, tr.p1, tr.p2);
		}
		private int ClosestPoint(Point point, int p0, int p1, int p2) {
			double d0 = point.DistanceTo(Points[p0]);
			double d1 = point.DistanceTo(Points[p1]);
			double d2 = point.DistanceTo(Points[p2]);
			// When distances are equal, the later corner wins. Example: d0 == d1 < d2 returns p1.
			if (d0 < d1) { if (d0 < d2) { return p0; } else { return p2; } }
			if (d1 < d2) { return p1; }
			return p2;
		}

		public List<Tuple<int, int, int>> TriEdgeTriCCW(int ptIdx, int triIdx) {
			var triArr = TrianglesAroundPointCCW(ptIdx, triIdx);
			List<Tuple<int, int, int>> o = new List<Tuple<int, int, int>>();
			int TriA, PtOpp, TriB;
			TriangleDefinition triDef;
			for (int i = 0; i < triArr.Count; i++) {
				triDef = _triangleDefinition[triArr[i]];
				// Each tuple is (clockwise neighbour, point opposite across the shared edge, this
				// triangle), in the same counter-clockwise order as the fan.
				TriA = triDef.GetClockwiseTriangleAroundPoint(ptIdx, out bool cwTriValid);
				PtOpp = triDef.GetCounterClockwisePointWithinTriangle(ptIdx);
				TriB = triArr[i];
				o.Add(new Tuple<int, int, int>(TriA, PtOpp, TriB));
			}
			//Complete the clockwise set with an extra edge if the requested ptIdx is on a perimeter
			triDef = _triangleDefinition[triArr.Last()];
			PtOpp = triDef.GetClockwisePointWithinTriangle(ptIdx);
			// In a closed fan the last clockwise point equals the first tuple's point. A mismatch
			// means ptIdx is on the boundary and the final edge is still missing.
			if (PtOpp != o[0].Item2) {
				TriA = triArr.Last();
				TriB = triDef.GetCounterClockwiseTriangleAroundPoint(ptIdx, out bool ccwTriValid);
				o.Add(new Tuple<int, int, int>(TriA, PtOpp, TriB));
			}
			return o;
		}
		/// <summary>
		/// EdgesAroundPointCCW written into edges, which is cleared first and returned.
		/// </summary>
		public List<EdgeDefinition> EdgesAroundPointCCW(int ptIdx, int triIdx, List<EdgeDefinition> edges, List<int> triangles) {
			edges.Clear();
			edges.AddRange(EdgesAroundPointCCW(ptIdx, triIdx));
			return edges;
		}
		public List<EdgeDefinition> EdgesAroundPointCCW(int ptIdx, int triIdx) {
			var triArr = TrianglesAroundPointCCW(ptIdx, triIdx);
			List<EdgeDefinition> retn = new List<EdgeDefinition>();
			Action<int, int, int> buildEdgeMaybe = (cwTriIdx, oppPtIdx, ccwTriIdx) => {
				//Build flag set
				int cwEdge012 = -1, ccwEdge012 = -1;
				if (cwTriIdx != -1) {
					var cwTri = TriangleDefinition[cwTriIdx];
					cwEdge012 = cwTri.GetEdge012(ptIdx, oppPtIdx);
				}
				if (ccwTriIdx != -1) {
					var ccwTri = TriangleDefinition[ccwTriIdx];
					ccwEdge012 = ccwTri.GetEdge012(ptIdx, oppPtIdx);
				}

				//Keep it
				retn.Add(new EdgeDefinition(cwTriIdx, cwEdge012, ccwTriIdx, ccwEdge012, oppPtIdx, ptIdx));
			};
			//In this method, triangles are defined by points CCW to the requested point, and by points CW to the requested point.
			TriangleDefinition triDef;
			int ptOppIdx;
			int i;
			int cwAdjTri, triHere;
			bool triValid;
			for (i = 0; i < triArr.Count; i++) {
				triDef = _triangleDefinition[triArr[i]];
				ptOppIdx = triDef.GetCounterClockwisePointWithinTriangle(ptIdx);
				cwAdjTri = triDef.GetClockwiseTriangleAroundPoint(ptIdx, out triValid);
				triHere = triArr[i];
				buildEdgeMaybe(cwAdjTri, ptOppIdx, triHere);
			}

			//Complete the clockwise set with an extra edge if the requested ptIdx is on a perimeter
			triDef = _triangleDefinition[triArr.Last()];
			int cwPtIdx = triDef.GetClockwisePointWithinTriangle(ptIdx);
			// Same test as in TriEdgeTriCCW. An open fan adds its outermost edge, with -1 on the
			// side that has no triangle.
			if (cwPtIdx != retn[0].APointIndex) {
				int lastTri = triArr.Last();
				int ccwAdjTri = triDef.GetCounterClockwiseTriangleAroundPoint(ptIdx, out triValid);
				buildEdgeMaybe(lastTri, cwPtIdx, ccwAdjTri);
			}

			return retn;
		}

		/// <summary>
		/// The edge joining points pA and pB. t is a starting hint (any triangle index, or -1); on
		/// return it is a triangle that has the edge. When no triangle joins the two points this
		/// throws, or with throwOnNotFound false returns the null edge definition.
		/// </summary>
		public EdgeDefinition FindEdge(int pA, int pB, bool throwOnNotFound = true) {
			int t = -1;
			return FindEdge(pA, pB, ref t, throwOnNotFound);
		}

		public EdgeDefinition FindEdge(int pA, int pB, ref int t, bool throwOnNotFound = true) {
			if (t < 0 || t >= TriangleDefinition.Count || TriangleDefinition[t].Point012ByGlobalIdx(pA) < 0) {
				if (t < 0 || t >= TriangleDefinition.Count) { t = 0; }
				FindTriangleAndNearestPointIndexThreadsafe(Points[pA], ref t, out _);
				if (t < 0 || TriangleDefinition[t].Point012ByGlobalIdx(pA) < 0) {
					t = -1;
					for (int i = 0; i < TriangleDefinition.Count && t < 0; i++)
						if (!TriangleDefinition[i].IsDeleted && TriangleDefinition[i].Point012ByGlobalIdx(pA) >= 0) t = i;
				}
			}
			if (t >= 0) {
				foreach (int ti in TrianglesAroundPointCCW(pA, t)) {
					if (TriangleDefinition[ti].Point012ByGlobalIdx(pB) >= 0) {
						t = ti;
						return GetEdgeDefinition(ti, pA, pB);
					}
				}
			}
			if (throwOnNotFound) { throw new ArgumentException($"No edge joins points {pA} and {pB}."); }
			return EdgeDefinition.NullEdgeDefinition();
		}

		/// <summary>
		/// The triangle containing point, searched from the hint t, and its corner p nearest the
		/// point; t and the return value are -1 outside the TIN.
		/// </summary>
		public int FindTriangleAndNearestPointIndex(Point point, ref int t, out int p) {
			FindTriangleAndNearestPointIndexThreadsafe(point, ref t, out p);
			return t;
		}

		/// <summary>
		/// Return a list ordered Counter-Clockwise around the given point.
		/// </summary>
		/// <summary>
		/// The live (not deleted) triangles around the point in counter-clockwise order, as
		/// TrianglesAroundPointCCW but stopping at deleted triangles as at the TIN's edge.
		/// isBoundary is true when the fan is open, the point lying on the boundary.
		/// </summary>
		public List<int> BoundaryTrianglesAroundPointCCW(int point, out bool isBoundary, int startingTriangle) {
			int Next(int t, bool ccw) {
				var tri = _triangleDefinition[t];
				int n = ccw ? tri.GetCounterClockwiseTriangleAroundPoint(point, out _) : tri.GetClockwiseTriangleAroundPoint(point, out _);
				return n != -1 && _triangleDefinition[n].IsDeleted ? -1 : n;
			}
			List<int> o = new List<int>();
			int t = startingTriangle;
			do {
				o.Add(t);
				t = Next(t, true);
			} while (t != startingTriangle && t != -1);
			isBoundary = t == -1;
			if (!isBoundary) { return o; }
			t = Next(startingTriangle, false);
			while (t != -1) {
				o.Insert(0, t);
				t = Next(t, false);
			}
			return o;
		}

		/// <summary>The spatial index of the triangles, built on first use.</summary>
		public SpatialIndex<int> TriangleSpatialIndex => GetTriangleSpatialIndex();

		public List<int> TrianglesAroundPointCCW(int point, int startingTriangle, List<int> o = null) {
			// Walks counter-clockwise first. Returning to the start means the point is interior
			// and the list is a full ring. A given list is cleared and reused.
			(o ??= new List<int>()).Clear();
			int nextTriIdx = startingTriangle;
			TriangleDefinition tri;
			do {
				o.Add(nextTriIdx);
				tri = _triangleDefinition[nextTriIdx];
				nextTriIdx = tri.GetCounterClockwiseTriangleAroundPoint(point, out bool triValid);
			} while (nextTriIdx != startingTriangle && nextTriIdx != -1);
			if (nextTriIdx == startingTriangle) { return o; }
			nextTriIdx = startingTriangle;
			// The walk hit a boundary, so it starts over from the starting triangle going
			// clockwise, adding each triangle at the front. The start is removed here because that
			// walk adds it again. Example: start B, counter-clockwise gives B, C, then clockwise
			// adds A, giving [A, B, C].
			o.RemoveAt(0);
			do {
				o.Insert(0, nextTriIdx);
				tri = _triangleDefinition[nextTriIdx];
				nextTriIdx = tri.GetClockwiseTriangleAroundPoint(point, out bool triValid);
			} while (nextTriIdx != -1);
			return o;
		}

		/// <summary>
		/// This method looks CCW around a point to get the triangles.
		/// So the points are stored as CCW.
		/// </summary>
		public List<(int point, bool isBoundary)> PointsAroundPointCCW(int ptIdx, int startingTriangle) {
			var triIdxs = TrianglesAroundPointCCW(ptIdx, startingTriangle);
			List<(int, bool)> arr = new List<(int, bool)>(triIdxs.Count + 1);
			int last = triIdxs.Count - 1;
			bool closed = _triangleDefinition[triIdxs[last]].GetCounterClockwiseTriangleAroundPoint(ptIdx, out _) == triIdxs[0];
			// The edge to a neighbour is a boundary when a triangle on either side of it is deleted
			// or missing. Triangle i shares its clockwise point's edge with triangle i + 1.
			bool Gone(int i) => i < 0 || i > last ? !closed || Gone(i < 0 ? last : 0) : _triangleDefinition[triIdxs[i]].IsDeleted;
			//Establish the first corner, which doesn't have an orientation: the far side of the first
			//triangle. For an interior point the last entry repeats it.
			arr.Add((_triangleDefinition[triIdxs[0]].GetCounterClockwisePointWithinTriangle(ptIdx), Gone(0) || Gone(-1)));
			for (int i = 0; i < triIdxs.Count; i++) {
				// The result has one more point than there are triangles.
				arr.Add((_triangleDefinition[triIdxs[i]].GetClockwisePointWithinTriangle(ptIdx), Gone(i) || Gone(i + 1)));
			}
			return arr;
		}
		public bool TriangleIsPerimeter(int t) {
			var tri = this.TriangleDefinition[t];
			return (!tri.IsDeleted && tri.IsAnyEdgePerimeter);
		}
		public EdgeDefinition GetEdgeDefinition(int triIdx, int e012) {
			TriangleDefinition t = this.TriangleDefinition[triIdx];
			int adjTriIdx = t.AdjacentTriangleIdx(e012);
			int adjEdge012 = -1;
			if (adjTriIdx != -1) {
				var adjTri = this.TriangleDefinition[adjTriIdx];
				adjEdge012 = adjTri.GetEdge012(triIdx);
			}

			int pA = t.EdgePointA(e012);
			int pB = t.EdgePointB(e012);
			return new EdgeDefinition(
				triIdx, e012,
				adjTriIdx, adjEdge012,
				pA, pB);
		}
		public EdgeDefinition GetEdgeDefinition(int triIdx, int pA, int pB) {
			TriangleDefinition tri = this.TriangleDefinition[triIdx];
			int e012 = tri.GetEdge012(pA, pB);
			return GetEdgeDefinition(triIdx, e012);
		}
		public EdgeDefinition TryGetEdgeDefinition(int triIdx, int pA, int pB) {
			var t = this.TriangleDefinition[triIdx];
			var e012 = t.TryGetEdge012(pA, pB);
			if (e012 == -1) { return EdgeDefinition.NullEdgeDefinition(); }
			return GetEdgeDefinition(triIdx, e012);
		}
		public EdgeDefinition TryGetEdgeDefinition(int pA, int pB, params int[] triangleCandidates) {
			foreach (int tri in triangleCandidates) {
				if (tri < 0 || tri >= TriangleCount) { continue; }
				var ed = TryGetEdgeDefinition(tri, pA, pB);
				if (!ed.IsNull()) { return ed; }
			}
			return EdgeDefinition.NullEdgeDefinition();
		}
		/// <summary>
		/// Depending on who uses this method, you may be looking for where flagged not to cross (i.e. breakline + perimeter edges)
		/// or where is actually on a boundary. The end goals are equal, but the concept is distinctly different. Basically, use this
		/// when you are looking for where something can't cross or where something is bounded between.
		/// </summary>
		public bool EdgeIsPerimeter(EdgeDefinition edge) {
			bool isPerimeter, isBreakline;
			// When side A is -1, side B has the same flags because they are set on both sides.
			if (edge.ATriangleIndex != -1) {
				this.TriangleDefinition[edge.ATriangleIndex].EdgeType(edge.AEdge012, out isPerimeter, out isBreakline);
			} else {
				//In the special case that the TriIdx can be equal to -1, we can ALWAYS use the CCW orientation of the edge.
				this.TriangleDefinition[edge.BTriangleIndex].EdgeType(edge.BEdge012, out isPerimeter, out isBreakline);
			}
			return isPerimeter;
		}
		public bool EdgeIsBreakline(EdgeDefinition edge) {
			bool isPerimeter, isBreakline;
			if (edge.ATriangleIndex != -1) {
				this.TriangleDefinition[edge.ATriangleIndex].EdgeType(edge.AEdge012, out isPerimeter, out isBreakline);
			} else {
				//In the special case that the TriIdx can be equal to -1, we can ALWAYS use the CCW orientation of the edge.
				this.TriangleDefinition[edge.BTriangleIndex].EdgeType(edge.BEdge012, out isPerimeter, out isBreakline);
			}
			return isBreakline;
		}

		private EdgeDefinition NextPerimeterEdge(EdgeDefinition perimEdge) {
			// Looks around the edge's B point, starting from its own triangle, for the next edge
			// marked as perimeter. Flipping it keeps the walk going in the same direction.
			var ff0 = EdgesAroundPointCCW(perimEdge.BPointIndex, perimEdge.ATriangleIndex);
			for (int i = 0; i < ff0.Count; i++) {
				var ff1 = ff0[i];
				if (ff1 == perimEdge) { continue; }
				if (EdgeIsPerimeter(ff1)) { return ff1.Flip(); }
			}
			throw new ArgumentException("Error finding perimeter edges - is the TIN definition correct?");
		}
		private EdgeDefinition NextExternalEdge(EdgeDefinition externalEdge) {
			var ff0 = EdgesAroundPointCCW(externalEdge.BPointIndex, externalEdge.ATriangleIndex);
			for (int i = 0; i < ff0.Count; i++) {
				var ff1 = ff0[i];
				if (ff1 == externalEdge) { continue; }
				if (ff1.IsExternal) { return ff1; }
			}
			throw new ArgumentException("External edge not found - TIN error.");
		}


		public void ComputePointElevationsIfNoData(IList<Point> points, double[] z) {
			if (points == null) { return; }
			if (this.TriangleCount == 0) { return; }

			this.EnsureTriangleSpatialIndex();

			PointCollection subPts = new PointCollection(false, false);
			List<int> subPtsIdx = new List<int>();
			for (int i = 0; i < points.Count; i++) {
				// -9999 marks a missing elevation. Only those entries in z are filled in. z must
				// be indexed the same way as points.
				if (z[i] == -9999d) {
					subPts.Add(points[i]);
					subPtsIdx.Add(i);
				}
			}
			if (subPts.Count == 0) { return; }

			// The missing points are grouped into spatial bins so each bin looks up candidate
			// triangles only once.
			SpatialIndex<int> subPtSpaitalIdx = new SpatialIndex<int>(subPts.ComputeExtent(), SpatialIndex.ReasonableBinCount(subPts.Count));
			subPtSpaitalIdx.AddRange(subPts);

			for (int i = 0; i < subPtSpaitalIdx.Bins.Length; i++) {
				var vec = subPtSpaitalIdx.Bins[i];
				if (vec.Count == 0) { continue; }
				PointCollection tmp = new PointCollection(vec.Select(idx => { return subPts[idx]; }));
				var tIdxs = _triangleSpatialIndex.GetElementsAtPoints(tmp, true);
				bool[] sPtDone = new bool[vec.Count];
				foreach (int tIdx in tIdxs) {
					for (int v = 0; v < vec.Count; v++) {
						if (sPtDone[v] == true) { continue; }
						var idx = vec[v];
						var ext = this.Triangle[tIdx].Extent;
						var pt = subPts[idx];
						// The extent test is a cheap filter. ComputeZ makes the real inside test,
						// and the first triangle that succeeds sets the value and marks the point
						// done.
						if (ext.Contains(pt)) {
							var tri = this.Triangle3D[tIdx];
							if (tri.ComputeZ(pt, out double sampledZ)) {
								z[subPtsIdx[idx]] = sampledZ;
								sPtDone[v] = true;
							}
						}
					}
				}
			}
		}
		/// <summary>
		/// Used to compute a profile between a set of polylines and this TIN.
		/// After this method is complete, each polyline in the polylines input array will have a StationElevationProfile populated with the barycentric interpolated data values.
		/// </summary>
		/// <param name="polylines">Array of polylines to compute the profile of.</param>
		/// <param name="profiles">An initialized array of DataProfile that MATCHES the structure of the polylines input array. This is the output profile to be computed.</param>
		/// <param name="tolerance">If set >0, the output profile will have collinear/colinear points filtered away if they are within the requested tolerance.</param>
		public void ComputeProfiles(IList<Polyline> polylines, StationElevationProfile[] profiles, double tolerance = 0) {
			if (polylines == null) { return; }
			if (this.TriangleCount == 0) { return; }

			EnsureTriangleSpatialIndex();
			// Polylines are split into blocks of 256 for parallel work. Each polyline writes only
			// profiles[i] and its own local profile p, so the blocks share nothing they change.
			Utility.Parallel.SmartFor(polylines.Count, (start, fin) => {
				for (int i = start; i <= fin; i++) {
					var ln = polylines[i];
					if (!Polyline.IsValidPolyline(ln)) { continue; }
					if (!ln.MBROverlaps(Extent)) { continue; }
					StationElevationProfile p = new StationElevationProfile();

					double lnStartStation = 0;
					for (int j = 0; j < ln.SegmentCount; j++) {
						var seg = ln.Segments[j];
						if (seg.MBROverlaps(Extent)) {
							// A triangle that overlaps several raster bins is visited once per
							// bin, so the same station can be added more than once before sorting
							// and filtering.
							seg.Rasterize(this._triangleSpatialIndex.Raster, (n) => {
								var tidxs = _triangleSpatialIndex.Bins[n];
								if (tidxs == null) { return; }
								foreach (var tidx in tidxs) {
									var tri = Triangle3D[tidx];
									if (tri.ComputeZ(seg.A, out double za)) { p.Add(lnStartStation, za); }
									if (tri.ComputeZ(seg.B, out double zb)) { p.Add(lnStartStation + seg.Length, zb); }
									// Besides the segment's end points, every crossing of a
									// triangle edge adds a sample. Its elevation is taken from the
									// edge at the crossing fraction, and its station is the
									// distance from the polyline start.
									for (int e = 0; e <= 2; e++) {
										var es = Edge3D(tidx, e);
										if (seg.Intersects(es.AsSegment2D(),
											out double xi, out double yi, out double domainF, out double rangeF, tolerance: 1e-6)) {
											double xistat = lnStartStation + seg.A.DistanceTo(xi, yi);
											double zi = es.PointAtFraction(rangeF).Z;
											p.Add(xistat, zi);
										}
									}
								}
							});
						}
						lnStartStation += seg.Length;
					}
					// When profiles[i] already exists, the new samples are added to it and it is
					// sorted again, so one call can add to an earlier profile.
					if (p.Count > 0) {
						p.SortByStation();
						var fp = p.CloneFiltered(tolerance);
						if (fp.Count > 0) {
							if (profiles[i] == null) { profiles[i] = fp; } else { profiles[i].AddRange(fp); profiles[i].SortByStation(); }
						}
					}
				}
			}, 256);
		}
		public void ComputeProfileSubsections(IList<Polyline> polylines, StationElevationProfile[] profiles, List<Tuple<double, double>> subsections, double tolerance = 0) {
			if (polylines == null) { return; }
			if (this.TriangleCount == 0) { return; }

			EnsureTriangleSpatialIndex();
			Utility.Parallel.SmartFor(polylines.Count, (start, fin) => {
				for (int i = start; i <= fin; i++) {
					var ln = polylines[i];
					if (!Polyline.IsValidPolyline(ln)) { continue; }
					if (!ln.MBROverlaps(Extent)) { continue; }
					StationElevationProfile p = new StationElevationProfile();

					double lnStartStation = 0;
					for (int j = 0; j < ln.SegmentCount; j++) {
						var seg = ln.Segments[j];
						if (seg.MBROverlaps(Extent)) {
							seg.Rasterize(this._triangleSpatialIndex.Raster, (n) => {
								var tidxs = _triangleSpatialIndex.Bins[n];
								if (tidxs == null) { return; }
								foreach (var tidx in tidxs) {
									var tri = Triangle3D[tidx];
									if (tri.ComputeZ(seg.A, out double za)) { p.Add(lnStartStation, za); }
									if (tri.ComputeZ(seg.B, out double zb)) { p.Add(lnStartStation + seg.Length, zb); }
									for (int e = 0; e <= 2; e++) {
										var es = Edge3D(tidx, e);
										if (seg.Intersects(es.AsSegment2D(),
											out double xi, out double yi, out double domainF, out double rangeF, tolerance: 1e-6)) {
											double xistat = lnStartStation + seg.A.DistanceTo(xi, yi);
											double zi = es.PointAtFraction(rangeF).Z;
											p.Add(xistat, zi);
										}
									}
								}
							});
						}
						lnStartStation += seg.Length;
					}
					if (p.Count > 0) {
						p.SortByStation();
						var fp = p.CloneFiltered(tolerance);
						if (fp.Count > 0) {
							if (profiles[i] == null) { profiles[i] = fp; } else { profiles[i].AddRange(fp); profiles[i].SortByStation(); }
						}
					}
				}
			}, 256);
		}
		public Point4D SamplePoint(Point pt) {
			int t = FindTriangleContainingPoint(pt);
			// Points outside the mesh get NaN for both Z and M.
			if (t == -1) { return new Point4D(pt, double.NaN, double.NaN); }
			var tri = Triangle4D[t];
			tri.ComputeZM(pt, out double z, out double m);
			return new Point4D(pt, z, m);
		}

		public void Rasterize(RasterDefinition raster, Action<int, int, BarycentricWeights> onPixelHit) {
			if (!Extent.Overlaps(raster.Extent)) { return; }
			for (int t = 0; t < this.TriangleCount; t++) {
				var tri = this.Triangle[t];
				tri.Rasterize(raster, (px, wts) => onPixelHit(px, t, wts));
			}
		}
		public void Rasterize(RasterDefinition raster, float[] zValues, float[] outBuffer) {
			if (zValues == null) { throw new ArgumentNullException(nameof(zValues)); }
			if (outBuffer == null) { throw new ArgumentNullException(nameof(outBuffer)); }
			// zValues is indexed by point index, including super points, so its length must equal
			// PointCount.
			if (zValues.Length != PointCount) { throw new Utility.BufferSizeException(nameof(zValues), PointCount); }
			if (outBuffer.Length != raster.CellCount) { throw new Utility.BufferSizeException(nameof(outBuffer), raster.CellCount); }
			if (!Extent.Overlaps(raster.Extent)) { return; }
			var idx = GetTriangleSpatialIndex();
			var l = idx.GetElements(raster.Extent, true);
			for (int i = 0; i < l.Count; i++) {
				var idp = l[i];
				var tri = Triangle[idp];
				var triDef = TriangleDefinition[idp];
				tri.Rasterize(raster, (px, wts) => {
					// Pixels that no triangle covers are left as they were. Where triangles share
					// a pixel, the one drawn last sets its value.
					outBuffer[px] = wts.Interpolate(zValues[triDef.p0], zValues[triDef.p1], zValues[triDef.p2]);
				});
			}
		}
		public void RasterizePartialPixel(RasterDefinition raster, Action<Pixel> pixelAction) {
			if (!Extent.Overlaps(raster.Extent)) { return; }
			for (int t = 0; t < this.TriangleCount; t++) {
				var tri = this.Triangle[t];
				tri.RasterizePartialPixel(raster, pixelAction);
			}
		}

		/// <summary>
		/// This method is not good.
		/// </summary>
		public double TriangleContourArea(int t, double maxZ, double minZ, out int ptsCount, Point[] pts) {
			ptsCount = 0;
			if (!HasZ) { throw new NotSupportedException("This TIN doesn't have Z values to contour."); }
			for (int i = 0; i <= 2; i++) {
				int iIdx = this.TriangleDefinition[t].EdgePointA(i);
				int jIdx = this.TriangleDefinition[t].EdgePointB(i);
				double fi = 0, fj = 0;
				if (Utility.MathHelpers.ParametricFractions(Z[iIdx], Z[jIdx], maxZ, minZ, out fi, out fj)) {
					Segment seg = new Segment();
					seg.A.X = Points[iIdx].X;
					seg.A.Y = Points[iIdx].Y;
					seg.B.X = Points[jIdx].X;
					seg.B.Y = Points[jIdx].Y;
					// pts must have room for 6 points: up to two per edge over three edges.
					pts[ptsCount] = seg.PointAtFraction(fi);
					ptsCount++;
					pts[ptsCount] = seg.PointAtFraction(fj);
					ptsCount++;
				}
			}
			double area = 0;
			// Every term uses the same offset, and that offset cancels over a closed loop. It
			// keeps the numbers smaller without changing the area.
			double maxY = this.Extent.MinY * 2;
			for (int i = 0; i <= ptsCount - 1; i++) {
				int j;
				if (i == 0) {
					j = ptsCount - 1;
				} else {
					j = i - 1;
				}
				double deltaX = (pts[i].X - pts[j].X);
				if (deltaX != 0) {
					area = area + (pts[i].Y + pts[j].Y - maxY) * deltaX;
				}
			}
			return System.Math.Abs(area * 0.5);
		}

		public PointCollection TriangleContourZ(int t, double minZ, double maxZ) {
			if (!HasZ) { throw new NotSupportedException(); }
			return TriangleContour(t, minZ, maxZ, idx => _z[idx]);
		}
		public PointCollection TriangleContourM(int t, double minM, double maxM) {
			if (!HasM) { throw new NotSupportedException(); }
			return TriangleContour(t, minM, maxM, idx => _m[idx]);
		}
		/// <summary>
		/// Adds up to two points for each edge whose values cross the band, so the result holds at
		/// most 6 points.
		/// </summary>
		private PointCollection TriangleContour(int t, double minV, double maxV, Func<int, double> mod) {
			PointCollection pc = new PointCollection(HasZ, HasM);
			for (int i = 0; i <= 2; i++) {
				int iIdx = this.TriangleDefinition[t].EdgePointA(i);
				int jIdx = this.TriangleDefinition[t].EdgePointB(i);
				double fi = 0, fj = 0;
				if (Utility.MathHelpers.ParametricFractions(mod(iIdx), mod(jIdx), maxV, minV, out fi, out fj)) {
					Segment seg = new Segment();
					seg.A.X = _points[iIdx].X;
					seg.A.Y = _points[iIdx].Y;
					seg.B.X = _points[jIdx].X;
					seg.B.Y = _points[jIdx].Y;
					pc.AddNew(seg.PointAtFraction(fi));
					pc.AddNew(seg.PointAtFraction(fj));
				}
			}
			return pc;
		}

		public List<Segment> GetAllSegments() {
			return GetAllEdgeDefinitions().Select(ed => new Segment(Points[ed.APointIndex], Points[ed.BPointIndex])).ToList();
		}
		public List<EdgeDefinition> GetAllEdgeDefinitions() {
			List<EdgeDefinition> allEdges = new List<EdgeDefinition>();
			for (int i = 0; i < this.TriangleDefinition.Count; i++) {
				var tri = this.TriangleDefinition[i];
				for (int e = 0; e <= 2; e++) {
					int adjIdx = tri.AdjacentTriangleIdx(e);
					tri.EdgePoints(e, out int p0, out int p1);
					//Only add the first occurrance where it has to be bigger.
					//Avoids adding the same edge twice.
					if (i < adjIdx) {
						// An interior edge is emitted only from the triangle with the lower index.
						// Example: triangles 3 and 7 share an edge, so only triangle 3 adds it.
						// Edges with no neighbour are always added.
						var adjTri = this.TriangleDefinition[adjIdx];
						allEdges.Add(new EdgeDefinition(i, e, adjIdx, adjTri.GetEdge012(i), p0, p1));
					} else if (adjIdx == -1) {
						allEdges.Add(new EdgeDefinition(i, e, -1, -1, p0, p1));
					}
				}
			}
			return allEdges;
		}

		public Polygon GetPolygonHull() {
			var perimEdges = GetAllPerimeterEdges();
			if (perimEdges.IsNullOrEmpty()) { return Polygon.NullPolygon(); }
			//Add the first edge
			Polygon o = new Polygon();
			o.Add(Points[perimEdges[0].APointIndex]);
			// Perimeter edges link end to end, so each one's A point is the previous one's B. The
			// first edge gives both of its points, and the rest give only A.
			o.Add(Points[perimEdges[0].BPointIndex]);
			//Add the rest of the A edge points
			for (int i = 1; i < perimEdges.Count; i++) {
				o.Add(Points[perimEdges[i].APointIndex]);
			}
			// The order is reversed when needed so the hull always has a non-negative Area.
			if (o.Area < 0) { o.Reverse(); }
			return o;
		}
		public Polygon GetPolygonHull_prev() {
			//Find some starting triangle definition
			int startTriIdx = -1;
			int startEdge = -1;
			// There is no break here, so the last perimeter triangle found becomes the starting
			// triangle.
			for (int i = 0; i < _triangleDefinition.Count; i++) {
				if (TriangleIsPerimeter(i)) {
					startTriIdx = i;
					var tri = this.TriangleDefinition[i];
					if (tri.IsEdge0Perimeter) { startEdge = 0; }
					else if (tri.IsEdge1Perimeter) { startEdge = 1; }
					else if (tri.IsEdge2Perimeter) { startEdge = 2; }
					else { throw new Exception("Bad TIN formation - byte flags didnt indicate perimeter edge correctly."); }
				}
			}
			if (startTriIdx == -1) { throw new Exception("Bad TIN definition - perimeter/external information incorrect or incomplete."); }

			//Define the polygon
			var pG = new Polygon();

			//Push the first point
			var startTri = this.TriangleDefinition[startTriIdx];
			int startPointIdx = startTri.EdgePointB(startEdge);
			pG.Add(Points[startPointIdx]);

			//Do a triangle walk
			var o = GetEdgeDefinition(startTriIdx, startEdge);
			var curEdge = o;
			while (true) {
				var nxt = NextPerimeterEdge(curEdge);
				if (nxt == o) { break; }
				pG.Add(Points[nxt.APointIndex]);
				curEdge = nxt;
			}
			if (pG.Area < 0) { pG.Reverse(); }
			return pG;
		}

		public List<EdgeDefinition> GetAllPerimeterEdges() {
			//Find some starting triangle definition
			int startTriIdx = -1;
			int startEdge = -1;
			// There is no break here, so the last perimeter triangle becomes the start, and its
			// lowest-numbered perimeter edge is the first edge.
			for (int i = 0; i < _triangleDefinition.Count; i++) {
				if (TriangleIsPerimeter(i)) {
					startTriIdx = i;
					var tri = this.TriangleDefinition[i];
					if (tri.IsEdge0Perimeter) { startEdge = 0; }
					else if (tri.IsEdge1Perimeter) { startEdge = 1; }
					else if (tri.IsEdge2Perimeter) { startEdge = 2; }
					else { throw new Exception("Bad TIN formation - byte flags didnt indicate perimeter edge correctly."); }
				}
			}
			// A TIN with no perimeter triangles returns an empty list and logs one warning, with
			// no exception.
			if (startTriIdx == -1) {
				LogOnce("Warning, no starting perimeter triangle found in this TIN. It could be a bad TIN definition with incomplete perimeter information, or all triangles could have been deleted.");
				return new List<EdgeDefinition>();
			}

			List<EdgeDefinition> o = new List<EdgeDefinition>();
			//Push the first edge
			EdgeDefinition first = this.GetEdgeDefinition(startTriIdx, startEdge);
			o.Add(first);

			//Do a triangle walk
			EdgeDefinition  walkEdge = first;
			int searchCount = 0;
			while (true) {
				// A single perimeter loop can't have more edges than the TIN has points, so going
				// past PointCount means the walk is not closing.
				if(searchCount > this.PointCount) { throw new Exception("Bad Tin formation likely."); }
				var next = NextPerimeterEdge(walkEdge);
				if (next == first) { break; }
				o.Add(next);
				walkEdge = next;
				searchCount++;
			}
			return o;
		}
		public List<EdgeDefinition> GetAllExternalEdges() {
			//Find some starting triangle definition
			int startTriIdx = -1;
			int startEdge = -1;
			for (int i = 0; i < _triangleDefinition.Count; i++) {
				var tri = this.TriangleDefinition[i];
				// External edges are the ones with no neighbour, whatever their flags say.
				if (tri.at0 == -1) { startTriIdx = i; startEdge = 0; break; }
				if (tri.at1 == -1) { startTriIdx = i; startEdge = 1; break; }
				if (tri.at2 == -1) { startTriIdx = i; startEdge = 2; break; }
			}
			if (startTriIdx == -1) { throw new Exception("Bad TIN definition - perimeter/external information incorrect or incomplete."); }

			List<EdgeDefinition> o = new List<EdgeDefinition>();

			//Push the first edge
			EdgeDefinition first = this.GetEdgeDefinition(startTriIdx, startEdge);
			o.Add(first);

			//Do a triangle walk
			EdgeDefinition walkEdge = first;
			while (true) {
				var next = NextExternalEdge(walkEdge);
				if (next == first) { break; }
				o.Add(next);
				// The edge is flipped because NextExternalEdge looks around the B point, starting
				// from the edge's A triangle.
				walkEdge = next.Flip();
			}
			return o;
		}

		/// <summary>
		/// Essentially, follows each edge inward until it hits a barrier defined by the canCrossEdge function.
		/// This method is indifferent to returned values, but it will most likely be some measure of mesaured travel, either Euclidean distance or cost.
		/// </summary>
		/// <param name="canCrossEdge">A function that defines what edges can be crossed.</param>
		/// <param name="startingTri">The index of the triangle where the flood starts.</param>
		public void Floodfill(int startingTri, Func<EdgeDefinition, bool> canCrossEdge, Action<int> triangleHit) {
			//Track visited triangles
			BitArray visit = new BitArray(this.TriangleCount);
			//Track updated triangles
			Queue<int> edges = new Queue<int>();

			// The starting triangle is reported without any crossing test. Every other triangle is
			// reported only after an edge leading to it is allowed.
			edges.Enqueue(startingTri);
			triangleHit(startingTri);

			Action<int, int, int> conditionalEnq = (idx, at, e012) => {
				if (at == -1) { return; }
				// A neighbour is marked as visited only once an edge leading to it may be crossed,
				// so it can still be reached through another edge.
				if (visit[at]) { return; }
				var ed = this.GetEdgeDefinition(idx, e012);
				if (canCrossEdge(ed)) {
					//valid edge to cross
					visit[at] = true;
					triangleHit(at);
					edges.Enqueue(at);
				}
			};

			while (edges.Count > 0) {
				//Get start triangle
				int tri = edges.Dequeue();
				//Get adjacents
				var tr = this.TriangleDefinition[tri];

				conditionalEnq(tri, tr.at0, 0);
				conditionalEnq(tri, tr.at1, 1);
				conditionalEnq(tri, tr.at2, 2);
			}
		}

		public int[] PaintUniqueAreas(Func<EdgeDefinition, bool> canCrossEdge, out int uniqueAreaCount) {
			int[] retn = null;
			// -1 means a triangle has no area yet. Each fill gives one area number, starting at 0,
			// to everything it reaches. Areas are numbered in the order of their lowest unassigned
			// triangle.
			Utility.Buffers.ArraySetAll(ref retn, -1, this.TriangleCount);
			int ct = 0;

			while (true) {
				//Find an unasigned tri (-1)
				int tIdx = -1;
				for (int i = 0; i < retn.Length; i++) {
					if (retn[i] == -1) { tIdx = i; break; }
				}
				if (tIdx == -1) { break; } //no more -1 idx.

				Floodfill(tIdx, canCrossEdge,
					(idx) => { retn[idx] = ct; });
				ct++;
			}
			uniqueAreaCount = ct;
			return retn;
		}
		public int[] PaintUniqueAreasByPerimeter(out int uniqueAreaCount) {
			return PaintUniqueAreas(ed => !EdgeIsPerimeter(ed), out uniqueAreaCount);
		}
		public int[] PaintUniqueAreasByPerimeterOrBreakline(out int uniqueAreaCount) {
			return PaintUniqueAreas(ed => !EdgeIsPerimeter(ed) && !EdgeIsBreakline(ed), out uniqueAreaCount);
		}

		/// <summary>
		/// Returns the indexes of triangles whose area is not a number.
		/// </summary>
		public List<int> FindBadTriangleAreas() {
			List<int> o = new List<int>();
			for (int i = 0; i < this.TriangleCount; i++) {
				if (Double.IsNaN(this.Triangle[i].Area)) {
					o.Add(i);
				}
			}
			return o;
		}
		public bool Intersects(Point pt, double nearDistance) {
			for (int i = 0; i < this.TriangleDefinition.Count; i++) {
				// Checks every triangle one by one, including deleted ones.
				if (Triangle[i].Contains(pt)) { return true; }
			}
			return false;
		}
		public bool Intersects(Extent extent) { throw new NotImplementedException(); }
		private bool ClipTriangle(int t, IExtent extent, ref int nc, ref double[] cx, ref double[] cy) {
			Extent e = extent.Extent;
			nc = 0;
			for (int i = 0; i <= 2; i++) {
				double cix, ciy, cjx, cjy;
				if (i == 0) {
					cix = Points[this.TriangleDefinition[t].p0].X;
					ciy = Points[this.TriangleDefinition[t].p0].Y;
					cjx = Points[this.TriangleDefinition[t].p1].X;
					cjy = Points[this.TriangleDefinition[t].p1].Y;
				} else if (i == 1) {
					cix = Points[this.TriangleDefinition[t].p1].X;
					ciy = Points[this.TriangleDefinition[t].p1].Y;
					cjx = Points[this.TriangleDefinition[t].p2].X;
					cjy = Points[this.TriangleDefinition[t].p2].Y;
				} else {
					cix = Points[this.TriangleDefinition[t].p2].X;
					ciy = Points[this.TriangleDefinition[t].p2].Y;
					cjx = Points[this.TriangleDefinition[t].p0].X;
					cjy = Points[this.TriangleDefinition[t].p0].Y;
				}
				double dcX = cjx - cix;
				double dcY = cjy - ciy;
				double xi, xj;
				if ((dcX > 0.0 | dcX == 0.0 & cix > e.MaxX)) {
					xi = e.MinX;
					xj = e.MaxX;
				} else {
					xi = e.MaxX;
					xj = e.MinX;
				}
				double yi, yj;
				if ((dcY > 0.0 | dcY == 0.0 & ciy > e.MaxY)) {
					yi = e.MinY;
					yj = e.MaxY;
				} else {
					yi = e.MaxY;
					yj = e.MinY;
				}
				double ti1;
				if (dcX != 0.0) {
					ti1 = (xi - cix) / dcX;
				} else {
					ti1 = double.MinValue;
				}
				double ti2;
				if (dcY != 0.0) {
					ti2 = (yi - ciy) / dcY;
				} else {
					ti2 = double.MinValue;
				}
				double tin1;
				double tout1;
				if ((ti1 < ti2)) {
					tin1 = ti1;
					tout1 = ti2;
				} else {
					tin1 = ti2;
					tout1 = ti1;
				}
				if (1.0 >= tin1) {
					if (0.0 < tin1) {
						ClipPolygonAdd(xi, yi, ref nc, ref cx, ref cy);
					}
					if (1.0 >= tout1) {
						double to1;
						if (dcX != 0.0) {
							to1 = (xj - cix) / dcX;
						} else if ((e.MinX <= cix & cix <= e.MaxX)) {
							to1 = double.MaxValue;
						} else {
							to1 = double.MinValue;
						}
						double to2;
						if (dcY != 0.0) {
							to2 = (yj - ciy) / dcY;
						} else if ((e.MinY <= ciy & ciy <= e.MaxY)) {
							to2 = double.MaxValue;
						} else {
							to2 = double.MinValue;
						}
						double tout;
						if (to1 < to2) {
							tout = to1;
						} else {
							tout = to2;
						}
						if ((0.0 < tout1 || 0.0 < tout)) {
							if (tout1 <= tout) {
								if (0.0 < tout1) {
									if (ti1 > ti2) {
										ClipPolygonAdd(xi, ciy + ti1 * dcY, ref nc, ref cx, ref cy);
									} else {
										ClipPolygonAdd(cix + ti2 * dcX, yi, ref nc, ref cx, ref cy);
									}
								}
								if (1.0 > tout) {
									if (to1 < to2) {
										ClipPolygonAdd(xj, ciy + to1 * dcY, ref nc, ref cx, ref cy);
									} else {
										ClipPolygonAdd(cix + to2 * dcX, yj, ref nc, ref cx, ref cy);
									}
								} else {
									ClipPolygonAdd(cjx, cjy, ref nc, ref cx, ref cy);
								}
							} else {
								if (ti1 > ti2) {
									ClipPolygonAdd(xi, yj, ref nc, ref cx, ref cy);
								} else {
									ClipPolygonAdd(xj, yi, ref nc, ref cx, ref cy);
								}
							}
						}
					}
				}
			}
			return nc > 0;
		}
		private void ClipPolygonAdd(double x, double y, ref int nc, ref double[] cx, ref double[] cy) {
			cx[nc] = x;
			cy[nc] = y;
			nc += 1;
		}

		public bool ContainsAll(IList<Point> points) {
			for (int i = 0; i < points.Count; i++) { if (!ContainsPoint(points[i])) { return false; } }
			return true;
		}
		public bool ContainsAll(IArray<Point> points) {
			for (int i = 0; i < points.Count; i++) { if (!ContainsPoint(points[i])) { return false; } }
			return true;
		}
		/// <summary>
		/// How much of the extent the live triangles cover: none of it, part of it, or all of it
		/// (every corner inside and no edge of the live area crossing it).
		/// </summary>
		public SpatialCoverage ExtentCoverage(Extent extent) {
			if (TriangleCount == 0 || !Extent.Overlaps(extent)) { return SpatialCoverage.None; }
			bool any = false, boundaryCrosses = false;
			foreach (int t in GetTriangleSpatialIndex().GetElements(extent)) {
				var td = _triangleDefinition[t];
				if (td.IsDeleted) { continue; }
				var tri = Triangle[t];
				if (tri.Contains(extent.Center)) { any = true; }
				for (int e = 0; e < 3; e++) {
					var seg = Edge(t, e);
					if (!seg.Intersects(extent)) { continue; }
					any = true;
					int at = td.AdjacentTriangleIdx(e);
					if (at == -1 || _triangleDefinition[at].IsDeleted) { boundaryCrosses = true; }
				}
			}
			if (!any) { return SpatialCoverage.None; }
			bool cornersIn = ContainsPoint(extent.LowerLeft) && ContainsPoint(extent.LowerRight) &&
				ContainsPoint(extent.UpperLeft) && ContainsPoint(extent.UpperRight);
			return cornersIn && !boundaryCrosses ? SpatialCoverage.CompleteCoverage : SpatialCoverage.PartialCoverage;
		}
		public bool ContainsPoint(Point point) {
			//Test for triangle containment first.
			if (!this.Extent.Contains(point)) { return false; }
			// The extent check is cheap and skips the walk for points far away.
			int tIdx = FindTriangleContainingPoint(point);
			if (tIdx == -1) { return false; }
			// A point inside a deleted triangle counts as outside.
			return !_triangleDefinition[tIdx].IsDeleted;
		}
		public bool ContainsPointThreadsafe(Point point, ref int triIdx) {
			//Test for triangle containment first.
			if (!this.Extent.Contains(point)) { return false; }
			FindTriangleContainingPointThreadsafe(point, ref triIdx);
			if (triIdx == -1) { return false; }
			return !_triangleDefinition[triIdx].IsDeleted;
		}
		public bool ContainsPointBufferedFavorOutOfBounds(Point point, double distanceTolerance) {
			//First check if the extent contains any triangles around this point.
			if (!this.Extent.Contains(point)) { return false; }
			int tIdx = FindTriangleContainingPoint(point);
			if (tIdx == -1) { return false; }
			// A point inside a live triangle still counts as outside when it lies within tolerance
			// of an edge of a deleted triangle around any of its corners.
			var tri = _triangleDefinition[tIdx];
			if (tri.IsDeleted) { return false; }
			//Check for nearby deleted triangle segments.
			for (int i = 0; i <= 2; i++) {
				int p = tri.AdjacentPointIdx(i);
				foreach (int oIdx in TrianglesAroundPointCCW(p, tIdx)) {
					if (_triangleDefinition[oIdx].IsDeleted) {
						//Check all the intersections against the deleted triangle
						for (int e = 0; e <= 2; e++) {
							if (Edge(oIdx, e).DistanceToPoint(point) < distanceTolerance) { return false; }
						}
					}
				}
			}
			return true;
		}
		public bool ContainsPointBufferedFavorInBounds(Point point, double distanceTolerance) {
			//First check if the extent contains any triangles around this point.
			var ext = Extent;
			// The extent is grown by the tolerance. A point inside a deleted triangle still counts
			// as inside when it lies within tolerance of an edge of a live triangle around any of
			// its corners.
			ext = ext.Extend(distanceTolerance);
			if (!ext.Contains(point)) { return false; }
			int tIdx = FindTriangleContainingPoint(point);
			if (tIdx == -1) { return false; }
			var tri = _triangleDefinition[tIdx];
			if (!tri.IsDeleted) { return true; }
			//Check for nearby non-deleted triangle segments.
			for (int i = 0; i <= 2; i++) {
				int p = tri.AdjacentPointIdx(i);
				foreach (int oIdx in TrianglesAroundPointCCW(p, tIdx)) {
					if (!_triangleDefinition[oIdx].IsDeleted) {
						//Check all the intersections against the non-deleted triangle
						for (int e = 0; e <= 2; e++) {
							if (Edge(oIdx, e).DistanceToPoint(point) < distanceTolerance) { return true; }
						}
					}
				}
			}
			return false;
		}

		public bool Contains(Polyline line) { throw new NotImplementedException(); }

		/// <summary>
		/// Returns true if the point is within the boundaries of the triangulation or if it is within a deleted triangle.
		/// </summary>
		/// <param name="tolerance">A gap within the boundaries of the TIN will be filled if it is less than or equal to the given tolerance.</param>
		public bool Contains(Point pt, double tolerance = 0) {
			// A zero tolerance gives the plain containment test.
			if (tolerance == 0) { return ContainsPoint(pt); }

			throw new NotImplementedException();
		}

		public List<Tuple<double, double>> GetContainedSubsegments(Polyline line) { throw new NotImplementedException(); }

		public EdgeDefinition NearestIntersection(Ray ray) {
			this.EnsureTriangleSpatialIndex();

			throw new NotImplementedException();
		}

		private SpatialIndex<int> _triangleSpatialIndex = null;
		public void EnsureTriangleSpatialIndex() {
			if (_triangleSpatialIndex == null) {
				// Built once with 4096 bins from the current triangle extents. PointDataModified
				// does not reset it.
				_triangleSpatialIndex = new SpatialIndex<int>(this.Extent, 4096);
				for (int i = 0; i < this.TriangleDefinition.Count; i++) { _triangleSpatialIndex.Add(TriangleExtent(i), i); }
			}
		}
		public Extent TriangleExtent(int t) { return Triangle[t].Extent; }
		public SpatialIndex<int> GetTriangleSpatialIndex() { EnsureTriangleSpatialIndex(); return _triangleSpatialIndex; }

		public void ComputeSurfaceStatisticsZ() { throw new NotImplementedException(); }
		public void ComputeSurfaceStatisticsM() { throw new NotImplementedException(); }

		/// <summary>
		/// The triangle definitions are copied into a new list, so changes to the clone's triangles
		/// don't reach this TIN.
		/// </summary>
		public Tin Clone() { return new Tin(this, this.TriangleDefinition, IsCleaned); }

		public void Stream(BinaryWriter bw) { throw new NotImplementedException(); }
		public static Tin Stream(BinaryReader br) { throw new NotImplementedException(); }

		public int[,] GetConnectivityArray() {
			int[,] conn = new int[TriangleCount, 3];
			for (int i = 0; i < TriangleCount; i++) {
				TriangleDefinition t = this.TriangleDefinition[i];
				conn[i, 0] = t.p0;
				conn[i, 1] = t.p1;
				conn[i, 2] = t.p2;
			}
			return conn;
		}

		public Mesh ExportAsMesh() {
			var hull = GetPolygonHull();
			if (hull == null) { throw new Exception("Could not create Polygon Hull"); }
			throw new NotImplementedException();
		}

		private void LogOnce(string s) {
			// Locked because profile and elevation methods can run on several threads. Each
			// message is recorded only once.
			lock (_msgs) {
				if (_msgs.Contains(s)) { return; }
				_msgs.Add(s);
			}
		}
		private readonly HashSet<string> _msgs = new HashSet<string>();

		#endregion
	}
}
