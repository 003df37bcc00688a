using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Progress;

namespace Geospatial.Vectors.MeshTopology
{
    public partial class SlidingMesh
    {
        /// <summary>
        /// Merges pairs of triangles across the given faces into quads. A pair is merged when the
        /// face is unconstrained (or mergeConstrained), the two circumcentres lie within
        /// circumcenterThreshold times the face length of each other (the four corners are nearly
        /// on one circle), and every corner of the quad turns left by at least minAngle radians (the
        /// quad is convex). Each triangle is merged at most once. Returns the number of merges.
        /// </summary>
        public int MergeTriangles(IList<int> faces, bool mergeConstrained = false, double circumcenterThreshold = 0.15, double minAngle = 0.087, ProgressReporter reporter = null)
        {
            int merged = 0;
            for (int k = 0; k < faces.Count; k++)
            {
                if (reporter != null)
                {
                    if (k % Math.Max(1, faces.Count / 100) == 0)
                        reporter.ReportProgressFraction((float)k / faces.Count);
                    if (reporter.CancelRequested)
                        break;
                }
                int f = faces[k];
                if (f < 0 || FaceDeleted[f] || (!mergeConstrained && FaceConstraints[f] >= 0))
                    continue;
                int cA = FaceCells[f].A, cB = FaceCells[f].B;
                if (cA < 0 || cB < 0 || cA == cB || CellDeleted[cA] || CellDeleted[cB] || CellNumSides(cA) != 3 || CellNumSides(cB) != 3)
                    continue;
                if (CellCircumcenter(cA).DistanceTo(CellCircumcenter(cB)) > circumcenterThreshold * FaceLength(f))
                    continue;

                var loop = MergedLoop(f, cA, cB);
                if (!IsConvex(loop.Select(he => NodePoints[HalfEdgeNodeBack(he)]).ToList(), minAngle))
                    continue;
                DeleteCell(cB);
                DeleteFace(f);
                CellFaces[cA].Clear();
                foreach (var he in loop)
                    CellAddFace(cA, he.fIdx, he.orient);
                merged++;
            }
            return merged;
        }

        /// <summary>The half edges around cells a and b without face f, in order: a's after f, then b's after f.</summary>
        private List<HalfEdge> MergedLoop(int f, int a, int b)
        {
            var loop = new List<HalfEdge>();
            foreach (int c in new[] { a, b })
            {
                var hes = CellFaces[c];
                int i = hes.FindIndex(he => he.fIdx == f);
                for (int k = 1; k < hes.Count; k++)
                    loop.Add(hes[(i + k) % hes.Count]);
            }
            return loop;
        }

        private static bool IsConvex(List<Point> pts, double minAngle)
        {
            for (int i = 0; i < pts.Count; i++)
            {
                var d1 = pts[(i + 1) % pts.Count] - pts[i];
                var d2 = pts[(i + 2) % pts.Count] - pts[(i + 1) % pts.Count];
                double turn = Math.Atan2(d1.DeltaX * d2.DeltaY - d1.DeltaY * d2.DeltaX, d1.DeltaX * d2.DeltaX + d1.DeltaY * d2.DeltaY);
                if (turn < minAngle)
                    return false;
            }
            return true;
        }
    }
}
