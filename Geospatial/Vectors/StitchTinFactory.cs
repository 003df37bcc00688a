/*
 * Builds a Delaunay TIN from stitch segments and then removes triangles that do not belong to the
 * stitched surface. Insertion runs in two passes: first every segment endpoint is inserted, then
 * each segment is enforced as an edge. Deletion runs after the base class marks its own bad
 * triangles, in either the single-part or the multi-part variant. It first cuts triangles with an
 * overly wide side, then walks each stitch and deletes the triangles along one side of it.
 */
using System;
using System.Collections.Generic;

using Utility.Geometry;
using Utility.Progress;

namespace Geospatial.Vectors {
    public class StitchTinFactory : DelaunayTinFactory {
        private IList<Segment> _stitches;
        private IList<double> _maxSideLengths;

        public StitchTinFactory(IList<Segment> stitches, IList<double> maxSideLengths, TriangulationParameters tParams)
            : base(tParams) {
            // Null lists or lists of different lengths throw an ArgumentException with no message;
            // empty lists are accepted.
            if (stitches == null || maxSideLengths == null || stitches.Count != maxSideLengths.Count) {
                throw new ArgumentException();
            }

            _stitches = stitches;
            _maxSideLengths = maxSideLengths;
        }

        protected override Extent ComputeMaximalExtent() {
            // Each stitch's extent is merged in, so every stitch endpoint lies inside the extent
            // the triangulation is built over.
            Extent result = base.ComputeMaximalExtent();
            foreach (Segment line in _stitches) {
                result = Extent.Union(new Extent[] { result, line.GetExtent() });
            }
            return result;
        }

        protected override long GetRoughInsertionCount() {
            // Each stitch contributes its two endpoints, so 10 stitches give an estimate of 20
            // insertions.
            return _stitches.Count * 2;
        }

        protected override void InsertItems(ProgressReporter reporter) {
            InsertStitchSegments(reporter);
        }

        private void InsertStitchSegments(ProgressReporter reporter) {
            // Each point must be inserted before it is referenced as an edge-point in
            // EnforceEdgeSegment. Thus we step by progress-measurements of 0.5f
            ProgressReporter subReporter = reporter.WithProgressModifier(0, 0.5f);

            // The endpoint pass uses offset 0 and factor 0.5, and the edge pass uses offset 50, so
            // the two passes share one progress range. Progress and cancellation are checked only
            // when i is a multiple of 100: with 250 stitches, i = 100 reports 40.
            subReporter.ReportProgress(0);
            for (int i = 0; i < _stitches.Count; i++) {
                Segment seg = _stitches[i];
                DelaunayInsertPoint(seg.A, translatePoint: true);
                DelaunayInsertPoint(seg.B, translatePoint: true);
                if (i % 100 == 0) {
                    subReporter.ReportProgress((int)(100.0 * i / _stitches.Count));
                    if (reporter.CancelRequested) {
                        return;
                    }
                }
            }

            // This pass runs only after all endpoints exist, because EnforceEdgeSegment refers to
            // them as edge points.
            subReporter = reporter.WithProgressModifier(50, 0.5f);
            subReporter.ReportProgress(0);
            for (int i = 0; i < _stitches.Count; i++) {
                Segment seg = _stitches[i];
                EnforceEdgeSegment(new Segment4D(seg), false);
                if (i % 100 == 0) {
                    subReporter.ReportProgress((int)(100.0 * i / _stitches.Count));
                    if (reporter.CancelRequested) {
                        return;
                    }
                }
            }
            // Reached only when neither pass was cancelled.
            reporter.ReportProgress(100);
        }

        protected override void MarkBadTrianglesAsDeleted_SinglePart() {
            base.MarkBadTrianglesAsDeleted_SinglePart();
            // The base marking runs first, so the stitch deletion sees and skips triangles that
            // are already deleted.
            DeleteStitchedTriangles();
        }

        protected override void MarkBadTrianglesAsDeleted_MultiPart() {
            base.MarkBadTrianglesAsDeleted_MultiPart();
            DeleteStitchedTriangles();
        }

        private void DeleteStitchedTriangles() {
            // get an estimate of the longest side-segment
            double maxDist = 0;
            for (int i = 0; i < _maxSideLengths.Count; i++) {
                if (maxDist < _maxSideLengths[i]) {
                    maxDist = _maxSideLengths[i];
                }
            }
            // With maximum side lengths 3 and 5, maxDist becomes 5 * 2.0001 = 10.0005. An empty
            // list leaves maxDist at 0, so any triangle with a nonzero span cuts.
            maxDist *= 2.0001; // ensure clear cutting of large triangles

            // kill all peripheral triangles that contain a side segment with length >2*length
            for (int i = 0; i < _tin.TriangleCount; i++) {
                TriangleDefinition td = _tin.TriangleDefinition[i];
                if (td.IsDeleted) {
                    continue;
                }

                Point pt0 = _tin.Points[td.p0];
                Point pt1 = _tin.Points[td.p1];
                Point pt2 = _tin.Points[td.p2];

                // The test compares X and Y spans separately rather than the Euclidean length, so
                // a side is cut if either axis difference exceeds maxDist.
                if (Math.Abs(pt0.X - pt1.X) > maxDist || Math.Abs(pt0.Y - pt1.Y) > maxDist) {
                    MarkDeleted(i);
                }
                else if (Math.Abs(pt1.X - pt2.X) > maxDist || Math.Abs(pt1.Y - pt2.Y) > maxDist) {
                    MarkDeleted(i);
                }
                else if (Math.Abs(pt2.X - pt0.X) > maxDist || Math.Abs(pt2.Y - pt0.Y) > maxDist) {
                    MarkDeleted(i);
                }
                _tin.TriangleDefinition[i] = td;
            }

            // process segment after segment
            foreach(var stitch in _stitches) {
                // The walks run after the length-based pass, over the same triangle array.
                DeleteTrianglesLeftOfStitchEdge(stitch);
            }
        }


        private void DeleteTrianglesLeftOfStitchEdge(Segment segment) {
            // Some Segments do not start at existing points, so we only
            // know the triangle they start from (bracket-point)
            segment = segment.Translate(_normalizedOffset);

            int tri, findItm;
            // The stitch is searched in the offset frame produced by _normalizedOffset. findItm
            // receives a point index alongside the starting triangle, and that index seeds the
            // first bisect search.
            tri = _tin.FindTriangleCheckNearbyCorners(segment.A, TriangulationParameters.Tolerance, out findItm);

            while (true) {
                // find the triangle edge that this stitch-segment hits
                int prevTri;
                TriangleDefinition triDef;
                // tri is advanced to the triangle whose edge, identified by prevTri, the segment
                // crosses.
                SpinFindTriangleToBisect(segment, findItm, ref tri, out triDef, out prevTri);

                // segment intersects with 'tri' at edge 'prevTri'
                var intEdge = _tin.Edge(tri, prevTri);
                var d1 = segment.DistanceToPoint(intEdge.A);
                var d2 = segment.DistanceToPoint(intEdge.B);

                // The edge endpoint nearer the segment decides the step. For example, d1 = 0.2 and
                // d2 = 1.5 take this branch: the walk pivots on A and deletes the neighbour across
                // the next clockwise edge instead of tri.
                if (d1 < d2) {
                    // delete the adjacent triangle that is left of the edge
                    // (separated from the segment by the point intEdge.A)
                    triDef = _tin.TriangleDefinition[tri];
                    findItm = triDef.EdgePointA(prevTri);

                    prevTri = TriangleDefinition.RotateClockwiseE012(prevTri);
                    triDef = _tin.TriangleDefinition[tri];
                    int nextTri = triDef.AdjacentTriangleIdx(prevTri);

                    MarkDeleted(nextTri);
                    RotateAroundPoint_DeleteTriangles(nextTri);

                }
                else {
                    // delete 'tri' and continue with the adjacent triangle
                    // covered by the intersecting line
                    triDef = _tin.TriangleDefinition[tri];
                    // The walk continues from edge point B after tri and the triangles around it
                    // are deleted.
                    findItm = triDef.EdgePointB(prevTri);

                    MarkDeleted(tri);
                    RotateAroundPoint_DeleteTriangles(tri);
                }

                var ptFind = _tin.Points[findItm];
                // The walk ends once the current pivot point lies within tolerance of the
                // segment's end in XY.
                if (ptFind.CloseToXY(segment.B, TriangulationParameters.Tolerance)) {
                    break;
                }
            }
        }

    }
}
