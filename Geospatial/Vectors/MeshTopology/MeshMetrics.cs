/*
 * Computes quality measures for the cells and faces of SlidingMesh and Mesh: skewness from edge
 * bearings, area ratios between neighbouring cells, offsets between cell centers and faces, and
 * orthogonality. Many measures divide by a regular-polygon reference for the same side count
 * (RegularArea, RegularSpacing), so triangle and quad values can be compared. Overloads for the
 * two mesh types compute the same quantity from each type's own accessors.
 */
using System;
using System.Linq;
using Geospatial.IO;
using Utility.Mathematics;

namespace Geospatial.Vectors.MeshTopology
{
    public static class MeshMetrics
    {
        /// <summary>
        /// Collects one bearing per face, in the cell's face order, for BearingsToSkewness, which
        /// expects consecutive edges around the cell.
        /// </summary>
        public static float CellSkewness(SlidingMesh mesh, int cIdx)
        {
            // Assumes a convex cell (SMA formualtion for structured quad meshes)
            var faces = mesh.CellFaces[cIdx];
            int numFaces = faces.Count;
            
            double[] bearings = new double[numFaces];
            for (int i = 0; i < numFaces; i++)
            {
                var seg = mesh.FaceSegment(faces[i]);
                bearings[i] = seg.Bearing;
            }

            return BearingsToSkewness(bearings);
        }

        public static float CellSkewness(Mesh mesh, int cIdx)
        {
            var points = mesh.CellCornerPoints(cIdx);
            // Each consecutive pair of corners gives one edge, so points.Length - 1 bearings are
            // produced.
            double[] bearings = new double[points.Length - 1];
            for (int i = 0; i < bearings.Count(); i++)
            {
                var pt2 = points[i + 1];
                var pt1 = points[i];
                bearings[i] = (pt2 - pt1).MathBearing;
            }
            
            return BearingsToSkewness(bearings);
        }

        /// <summary>
        /// The turn between consecutive bearings is wrapped into [0, 2π), and the interior angle is
        /// π minus that turn. The result is the larger of the relative over-angle and the relative
        /// under-angle against the regular n-gon angle π - 2π/n. A square with bearings 0, π/2, π,
        /// 3π/2 gives 0. A rhombus with angles of 60° and 120° gives max(30/90, 30/90) ≈ 0.333.
        /// Bearings must increase around the cell; reversed order gives negative interior angles.
        /// </summary>
        public static float BearingsToSkewness(double[] bearings)
        {
            int numFaces = bearings.Length;
            // Assumes a convex cell (SMA formualtion for structured quad meshes)

            double min_angle = 2.0 * Math.PI;
            double max_angle = 0;
            for (var i = 0; i < numFaces; i++)
            {
                var bearing1 = bearings[i];
                var bearing2 = bearings[(i + 1) % numFaces];
                
                double angle = bearing2 - bearing1;
                if (angle < 0)
                    angle += 2.0 * Math.PI;

                var interiorAngle = Math.PI - angle;

                min_angle = Math.Min(min_angle, interiorAngle);
                max_angle = Math.Max(max_angle, interiorAngle);
            }

            double idealAngle = Math.PI - 2.0 * Math.PI / numFaces;
            
            return (float)Math.Max((max_angle - idealAngle)/(Math.PI - idealAngle), (idealAngle - min_angle) / idealAngle);
        }

        static double RegularArea(int nSides)
        {
            double[] regularAreas = new[] { 0.4330127, 1.0 };
            // Three sides use the first entry, and four or more sides are clamped to 1.0. Fewer
            // than three sides makes the index negative and throws.
            int idx = Math.Min(regularAreas.Length - 1, nSides - 3);
            return regularAreas[idx];
        }

        /// <summary>
        /// A boundary face, where one side has no cell, returns 1.0. Otherwise the larger area is
        /// divided by the smaller, so the result is at least 1. For example, quads with areas 2 and
        /// 8 give 4.
        /// </summary>
        public static double FaceAreaRatio(SlidingMesh mesh, int fIdx, bool normalize = true)
        {
            var cells = mesh.FaceCells[fIdx];
            if (cells.A < 0 || cells.B < 0)
                return 1.0;
            
            var area1 = mesh.CellSimpleArea(cells.A);
            var area2 = mesh.CellSimpleArea(cells.B);
            if (normalize)
            {
                area1 /= RegularArea(mesh.CellFaces[cells.A].Count);
                area2 /= RegularArea(mesh.CellFaces[cells.B].Count);
            }
            
            return Math.Max(area1, area2) / Math.Min(area1, area2);
        }

        /// <summary>
        /// Returns the worst larger-to-smaller area ratio against the neighbour across each face.
        /// Starting at 1.0 means a cell with no neighbours reports 1. For example, area 4 with
        /// neighbours of area 2 and 6 gives max(2, 1.5) = 2.
        /// </summary>
        public static float CellAreaRatio(SlidingMesh mesh, int cIdx, bool normalize = true)
        {
            var cells = mesh.CellFaces[cIdx];
            var area = mesh.CellSimpleArea(cIdx);
            if (normalize)
            {
                 area /= RegularArea(mesh.CellFaces[cIdx].Count);
            }
            
            double maxRatio = 1.0;
            foreach (var face in cells)
            {
                var cellB = mesh.HalfEdgeToOppositeCell(face);
                if (cellB < 0)
                    continue;

                var areaB = mesh.CellSimpleArea(cellB);
                if (normalize)
                {
                    areaB /= RegularArea(mesh.CellFaces[cellB].Count);
                }
                
                double ratio;
                if (areaB < area)
                    ratio = area / areaB;
                else
                    ratio = areaB / area;
                
                maxRatio = Math.Max(maxRatio, ratio);
            }
            return (float)maxRatio;
        }
        
        
        public static float CellAreaRatio(Mesh mesh, int cIdx, bool normalize = true)
        {
            var cell = mesh.Cells[cIdx];
            if (cell.Faces.Length < 3) // Not physically possible, return a value for visualization
                return 1f;
                
            var area = mesh.CellSimpleArea(cIdx);
            if (normalize)
            {
                area /= RegularArea(cell.Faces.Length);
            }
            
            double maxRatio = 1.0;
            foreach (var c in mesh.GetCellsAroundCell(cIdx))
            {
                double areaB = mesh.CellSimpleArea(c);
                // Neighbours with zero area are skipped, which keeps the division by areaB below
                // from being a division by zero.
                if (areaB == 0)
                    continue;

                if (normalize)
                {
                    areaB /= RegularArea(mesh.Cells[c].Faces.Length);
                }
                
                double ratio;
                if (areaB < area)
                    ratio = area / areaB;
                else
                    ratio = areaB / area;
                
                maxRatio = Math.Max(maxRatio, ratio);
            }
            return (float)maxRatio;
        }

        /// <summary>
        /// Finds the side length of the regular n-gon that has this cell's area, then returns its
        /// apothem 0.5·s·tan(interior/2), which is the center-to-edge distance. For example, a quad
        /// of area 4 gives s = 2, tan(π/4) = 1, and a spacing of 1.
        /// </summary>
        public static double RegularSpacing(DynamicMesh mesh, int cIdx)
        {
            int nSides = mesh.CellFaces[cIdx].Count;
            double area = mesh.CellSimpleArea(cIdx);

            double rSpacing = Math.Sqrt(area / RegularArea(nSides));
		
            var interiorAngle = Math.PI - 360.0 * MathUtil.DegToRad / nSides;
            return 0.5 * rSpacing * Math.Tan(interiorAngle / 2.0);
        }
        
        public static double RegularSpacing(Mesh mesh, int cIdx)
        {
            int nSides = mesh.Cells[cIdx].Faces.Length;
            double area = mesh.CellSimpleArea(cIdx);

            double rSpacing = Math.Sqrt(area / RegularArea(nSides));
		
            var interiorAngle = Math.PI - 360.0 * MathUtil.DegToRad / nSides;
            return 0.5 * rSpacing * Math.Tan(interiorAngle / 2.0);
        }


        
        /// <summary>
        /// Joins the circumcenters of the two cells and projects that connector onto the face's
        /// unit perpendicular, then divides by the sum of both cells' regular spacings. The angle
        /// between the perpendicular and the connector is reported in degrees. A boundary face
        /// gives NaN for both outputs. Two 2x2 squares have a connector of length 2 and spacings of
        /// 1 + 1, so the magnitude is 1; the sign follows the face's node order.
        /// </summary>
        public static void FaceCenterMetrics(SlidingMesh mesh, int fIdx, out double perpendicularDistance, out double angleErrorDegrees)
        {
            // Narrow channel off-center value
            var cells = mesh.FaceCells[fIdx];
            if (cells.A < 0 || cells.B < 0)
            {
                perpendicularDistance = double.NaN;
                angleErrorDegrees = double.NaN;
                return;
            }

            var ptA = mesh.CellCircumcenter(cells.A);
            var ptB = mesh.CellCircumcenter(cells.B);

            var faceNodes = mesh.FaceNodes[fIdx];
            Vector vecU = mesh.NodePoints[faceNodes.B] - mesh.NodePoints[faceNodes.A];
            vecU = vecU.UnitVector();
            var vecPerpendicular = vecU.Perpendicular();
            Vector connectingVec = ptB - ptA;
            double regularSpacing = RegularSpacing(mesh, cells.A) + RegularSpacing(mesh, cells.B);
		
            perpendicularDistance = connectingVec.Dot(vecPerpendicular) / regularSpacing;
            angleErrorDegrees = Math.Abs(vecPerpendicular.AngleBetweenRads(connectingVec)) * 180.0 / Math.PI;
        }
        
        public static double FaceAngleErrorDegrees(SlidingMesh mesh, int fIdx)
        {
            // The first out value receives the normalized perpendicular distance and the second
            // receives the angle, so this method returns the angle error.
            double err, angle;
            FaceCenterMetrics(mesh, fIdx, out err, out angle);
            return angle;
        }
        
	    public static double FaceCenterSpacing(SlidingMesh mesh, int fIdx)
        {
            // Narrow channel off-center value
            double err, angle;
            // err holds the normalized perpendicular distance, not an angle, and that is the value
            // returned.
            FaceCenterMetrics(mesh, fIdx, out err, out angle);
            return err;
        }

	    /// <summary>
	    /// Takes the minimum signed distance from the circumcenter to each face line along that
	    /// face's perpendicular, and divides it by the cell's regular spacing. Any point on the
	    /// face gives the same projection, so using node A is enough. A small or negative result
	    /// means the center sits close to, or beyond, some face.
	    /// </summary>
	    public static float CellCenterSpacing(SlidingMesh mesh, int cIdx)
        {
            var center = mesh.CellCircumcenter(cIdx);
            double regularSpacing = RegularSpacing(mesh, cIdx);

            double outputValue = Double.MaxValue;
            
            foreach (HalfEdge hedge in mesh.CellFaces[cIdx])
            {
                var seg = mesh.FaceSegment(hedge);
                Vector vecU = seg.AsVector();
                vecU = vecU.UnitVector();
                var vecPerpendicular = vecU.Perpendicular();
                Vector centerVec = mesh.NodePoints[mesh.FaceNodes[hedge.fIdx].A] - center;
                outputValue = Math.Min(outputValue, centerVec.Dot(vecPerpendicular));
            }

            return (float)(outputValue / regularSpacing);
        }
        
        public static float CellCenterSpacing(Mesh mesh, int cIdx)
        {
            var cell = mesh.Cells[cIdx];
            if (cell.Faces.Length < 3) // Not physically possible, return a value for visualization
                return 1f;

            // This overload uses the stored cell center instead of a circumcenter, and edge
            // midpoints from the corner list instead of face nodes.
            var center = mesh.CellCenters[cIdx];
            double regularSpacing = RegularSpacing(mesh, cIdx);

            double outputValue = Double.MaxValue;
            var corners = mesh.CellCornerPoints(cIdx);
            for (int i = 0; i < corners.Length - 1; i++)
            {
                var seg = new Segment(corners[i], corners[i + 1]);
                Vector vecU = seg.AsVector();
                vecU = vecU.UnitVector();
                var vecPerpendicular = vecU.Perpendicular();
                Vector segVec = seg.Midpoint() - center;
                outputValue = Math.Min(outputValue, segVec.Dot(vecPerpendicular));
            }

            return (float)(outputValue / regularSpacing);
        }
        
	    public static int FaceNodeDegree(SlidingMesh mesh, int fIdx)
	    {
		    // Sums the degrees of the face's two end nodes.
		    return mesh.NodeDegree(mesh.FaceNodes[fIdx].A) + mesh.NodeDegree(mesh.FaceNodes[fIdx].B);
	    }


        /// <summary>
        /// For each interior face, takes the dot product of the face direction with the
        /// cell-to-cell connecting line, both as unit vectors. A perpendicular pair gives 0.
        /// Starting at 0 means negative dot products never raise the result, and boundary faces
        /// (cellB &lt; 0) are skipped.
        /// </summary>
        public static float CellOrthogonality(Mesh mesh, int cIdx)
        {
            var cell = mesh.Cells[cIdx];
            var output = 0.0;
            foreach (var fIdx in cell.Faces.Span)
            {
                var face = mesh.Faces[fIdx];
                if (face.cellB >= 0)
                {
                    var connectLine = mesh.CellToCellSegment(face.cellA, face.cellB);
                    var dot = mesh.FaceSegment(fIdx).UnitVector().Dot(connectLine.UnitVector());
                    output = Math.Max(output, dot);
                }
            }

            return (float)output;
        }

        /// <summary>
        /// For each edge, takes the cosine between the edge direction and the direction from the
        /// stored center to the edge midpoint, and keeps the largest value. The result is 0 when
        /// the center lies on every edge's perpendicular bisector; negative cosines are floored at
        /// 0.
        /// </summary>
        public static float CellCircumcenter(Mesh mesh, int cIdx)
        {
            var center = mesh.CellCenters[cIdx];
            var output = 0.0;
            var corners = mesh.CellCornerPoints(cIdx);
            for (int i = 0; i < corners.Length - 1; i++)
            {
                var seg = new Segment(corners[i], corners[i + 1]);
                var segVec = seg.Midpoint() - center;
                output = Math.Max(output, seg.UnitVector().Dot(segVec.UnitVector()));
            }

            return (float)output;
        }
    }
}
