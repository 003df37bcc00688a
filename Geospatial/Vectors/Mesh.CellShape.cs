using System;
using System.Collections.Generic;

namespace Geospatial.Vectors {
    public partial class Mesh {
        /// <summary>
        /// The cell's face points in face order, closed: the first point is repeated at the end,
        /// so n corners give n sides.
        /// </summary>
        public Point[] CellCornerPoints(int cIdx) {
            var fps = CellFacePoints(cIdx);
            var corners = new Point[fps.Count + 1];
            for (int i = 0; i < fps.Count; i++)
                corners[i] = FacePoints[fps[i]].Point;
            corners[fps.Count] = corners[0];
            return corners;
        }

        /// <summary>Area of the polygon through the cell's face points only (shoelace formula).</summary>
        public double CellSimpleArea(int cIdx) {
            if (!Cells[cIdx].IsInitialized) return 0;
            var corners = CellCornerPoints(cIdx);
            double twice = 0;
            for (int i = 0; i < corners.Length - 1; i++)
                twice += corners[i].X * corners[i + 1].Y - corners[i + 1].X * corners[i].Y;
            return Math.Abs(twice) / 2.0;
        }

        /// <summary>The cells across the cell's faces; boundary faces, which have no cell there, give none.</summary>
        public IEnumerable<int> GetCellsAroundCell(int cIdx) {
            var faces = Cells[cIdx].Faces;
            for (int i = 0; i < faces.Count; i++) {
                Face f = Faces[faces[i]];
                int other = f.cellA == cIdx ? f.cellB : f.cellA;
                if (other >= 0) yield return other;
            }
        }

        /// <summary>The line from the centre of cell a to the centre of cell b.</summary>
        public Segment CellToCellSegment(int a, int b) {
            return new Segment(CellCenters[a], CellCenters[b]);
        }
    }
}
