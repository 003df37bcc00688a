/*
 * Finds geometric defects in a SlidingMesh: faces that overlap other faces, nodes lying inside
 * cells they do not belong to, and mesh faces that cross arcs of a ConceptualMesh. The face and
 * point spatial indexes are built from the mesh on first use and then cached for the checker's
 * lifetime, so they describe the mesh as it was at that first use. Each check first gets
 * candidates from an index lookup and then runs an exact geometric test on them. Check runs the
 * face-face test and then the node-cell test into one list, and returns true only when that list
 * stays empty.
 */
using System;
using System.Collections.Generic;
using Geospatial.DataStructures;
using Geospatial;

namespace Geospatial.Vectors.MeshTopology
{
    public class MeshIntersectionChecker
    {
        /// <summary>
        /// One detected defect. Any field that is not involved holds -1, and ToString leaves those
        /// fields out; point is set only for arc crossings.
        /// </summary>
        public struct MeshIntersection
        {
            public int faceA;
            public int faceB;
            public int node;
            public int cell;
            public int arc;
            public Point point;


            /// <summary>
            /// Only an explicit call gives -1 defaults; new MeshIntersection() with no arguments
            /// uses the struct default, so every field is zero.
            /// </summary>
            public MeshIntersection(int faceA = -1, int faceB = -1, int node = -1, int cell = -1, int arc = -1)
            {
                this.arc = arc;
                this.faceA = faceA;
                this.faceB = faceB;
                this.node = node;
                this.cell = cell;
            }

            public override string ToString()
            {
                string str = "MeshIntersection(";

                if (faceA >= 0)
                    str += $"face={faceA}, ";
                if (faceB >= 0)
                    str += $"face={faceB}, ";
                if (cell >= 0)
                    str += $"cell={cell}, ";
                if (node >= 0)
                    str += $"node={node}, ";
                if (arc >= 0)
                    str += $"arc={arc}, ";

                // Each field that is present appends ", ", and the Substring cuts the last
                // separator. For example, faceA=5 and faceB=2 give "MeshIntersection(face=5,
                // face=2)".
                return str.Substring(0, str.Length - 2) + ")";

            }
        }


        SlidingMesh mesh;


        protected SpatialIndex<int> _faceIndex;
        /// <summary>
        /// Built from the mesh on the first get and cached after that, so later mesh edits are not
        /// reflected in it.
        /// </summary>
        public SpatialIndex<int> FaceIndex
        {
            get
            {
                if (_faceIndex == null)
                {
                    _faceIndex = mesh.FaceIndex();
                }

                return _faceIndex;
            }
        }
        protected SpatialIndex<int> _pointIndex;
        public SpatialIndex<int> PointIndex
        {
            get
            {
                if (_pointIndex == null)
                {
                    _pointIndex = mesh.PointIndex();
                }

                return _pointIndex;
            }
        }

        public MeshIntersectionChecker(SlidingMesh mesh)
        {
            this.mesh = mesh;
        }

        public bool Check(out List<MeshIntersection> intersections)
        {
            intersections = new List<MeshIntersection>();

            CheckFaceFaceIntersection(ref intersections);
            CheckNodeCellIntersection(ref intersections);

            return intersections.Count == 0;
        }

        /// <summary>
        /// Uses the face index to find candidates near each face segment. Skipping otherFIdx &gt;=
        /// fIdx tests each unordered pair once and never tests a face against itself; for example,
        /// faces 2 and 5 are compared only while fIdx is 5.
        /// </summary>
        public bool CheckFaceFaceIntersection(ref List<MeshIntersection> intersections)
        {
            bool result = true;

            var index = FaceIndex;

            foreach (var fIdx in mesh.FaceIterator())
            {
                var segA = mesh.FaceSegment(fIdx);

                foreach (var otherFIdx in index.GetElements(segA))
                {
                    if (otherFIdx >= fIdx)
                        continue;

                    if (FaceFaceIntersection(fIdx, otherFIdx))
                    {
                        intersections.Add(new MeshIntersection(fIdx, otherFIdx, -1, -1, -1));
                        result = false;
                    }
                }
            }

            return result;
        }

        public bool CheckNodeCellIntersection(ref List<MeshIntersection> intersections)
        {
            bool result = true;

            var index = PointIndex;

            foreach (var cIdx in mesh.CellIterator())
            {
                var poly = mesh.CellSimplePolygon(cIdx);

                foreach (var nIdx in index.GetElements(poly.Extent))
                {
                    // Nodes that belong to the cell's own topology lie on its boundary, so they
                    // are excluded before the containment test.
                    if (mesh.NodeInCellTopology(nIdx, cIdx))
                        continue;

                    if (poly.Contains(mesh.NodePoints[nIdx]))
                    {
                        result = false;
                        intersections.Add(new MeshIntersection(-1, -1, nIdx, cIdx));
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Treats the two vectors as rays from a common origin and returns true when they point
        /// almost the same way, using 1 - cos(angle) &lt; epsilon. For example, an angle of 1e-6
        /// rad gives about 5e-13, which counts as overlapping.
        /// </summary>
        public bool RaysIntersect(Vector vecA, Vector vecB, double epsilon = 1e-10)
        {
            vecA.Normalize();
            vecB.Normalize();

            double epsilonMath = 1.0 - (vecA.Dot(vecB));
            return epsilonMath < epsilon;
        }

        public bool FaceFaceIntersection(int fIdx1, int fIdx2)
        {
            var segA = mesh.FaceSegment(fIdx1);
            var segB = mesh.FaceSegment(fIdx2);

            // Quick rejection based on bounding box first
            if (!segA.MBROverlaps(segB))
                return false;

            // Nodes check
            int faceANode0 = mesh.FaceNodes[fIdx1].A;
            int faceANode1 = mesh.FaceNodes[fIdx1].B;
            int faceBNode0 = mesh.FaceNodes[fIdx2].A;
            int faceBNode1 = mesh.FaceNodes[fIdx2].B;

            const double threshold = 1e-10;


            // When the faces share a node, both vectors are built to point away from that shared
            // node, so the two faces overlap only if those directions coincide. When both nodes
            // are shared, the faces are duplicates.
            if (faceANode0 == faceBNode0)
            {
                if (faceANode1 == faceBNode1)
                    return true; // duplicates
                
                return RaysIntersect(segA.B - segA.A, segB.B - segB.A, threshold);
                
            }
            if (faceANode0 == faceBNode1)
            {
                if (faceANode1 == faceBNode0)
                    return true; // duplicates

                // Here A0 is the same node as B1, so segB is reversed (A minus B) to make it point
                // away from B1 as well.
                return RaysIntersect(segA.B - segA.A, segB.A - segB.B, threshold);
                
            }
            if (faceANode1 == faceBNode0) {
                return RaysIntersect(segA.A - segA.B, segB.B - segB.A, threshold);
            }
            if (faceANode1 == faceBNode1)
            {
                return RaysIntersect(segA.A - segA.B, segB.A - segB.B, threshold);
            }

            // Faces that share no node fall back to a general segment intersection test with a
            // 1e-6 tolerance.
            return segA.Intersects(segB, 1e-6);
        }

        /// <summary>
        /// For each conceptual arc, gets the nearby mesh faces from the face index and records
        /// every point where the arc's smooth line crosses a mesh face. It returns true when no
        /// crossing is found.
        /// </summary>
        public bool CheckAgainstArcs(ConceptualMesh cmesh, out List<MeshIntersection> intersections, double eps = 1e-5)
        {
            intersections = new List<MeshIntersection>();

            var index = FaceIndex;

            foreach (var cmFIdx in cmesh.FaceIterator())
            {

                var smoothLine = cmesh.FaceSmoothLine[cmFIdx];

                foreach (var smFIdx in index.GetElements(smoothLine))
                {
                    var faceConstraint = mesh.FaceConstraints[smFIdx];

                    // A negative constraint means the face is unconstrained. A face constrained to
                    // this same arc lies along it on purpose, so it is not reported.
                    if ((int)faceConstraint >= 0 && (mesh.constraints[(int)faceConstraint].arcIdx == cmFIdx))
                    {
                        continue;
                    }

                    foreach (var intx in smoothLine.GetAllIntersections(mesh.FaceSegment(smFIdx)))
                    {
                        var trueX = intx;

                        // Crossings within eps of either end of the mesh face are ignored, so a
                        // face that merely ends on the arc is not reported. With eps 1e-5, a
                        // fraction of 0.000005 is skipped and 0.5 is reported.
                        if (trueX.BIntersection.Fraction <= eps ||
                            trueX.BIntersection.Fraction >= 1.0 - eps)
                            continue;

                        var result = new MeshIntersection(smFIdx, -1, -1, -1, cmFIdx);
                        result.point = trueX.Point;
                        intersections.Add(result);
                    }
                }

            }

            return intersections.Count == 0;
        }
    }
}
