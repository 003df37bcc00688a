using System;
using System.Collections.Generic;
using Utility.Matrices;

namespace Geospatial.Vectors.Meshes;

/// <summary>
/// Linear operators, one row per face, that give the velocity along each face from the
/// face-normal velocities of the mesh. The tangent is the face normal turned a quarter turn
/// counter-clockwise (fpA toward fpB), the direction <see cref="HydraulicMeshComputer"/> rebuilds
/// face velocities with. A reads the Perot velocity of the face's cellA, B that of its cellB, and H
/// blends them: weight w on A and 1 - w on B, w from the face weights given (0.5 when none are
/// given). A face with only one real cell uses that cell for all three.
/// </summary>
public class FaceTangential
{
    public SparseMatrix<double> A { get; }
    public SparseMatrix<double> B { get; }
    public SparseMatrix<double> H { get; }

    public FaceTangential(Mesh mesh, double[] fWeights)
    {
        HydraulicMeshComputer hmc = mesh.MetadataCache;
        Vector[] perot = hmc.PerotUV;
        int[] cellStart = hmc.CellFaceStartIndex;
        double[] areas = hmc.CellAreas;
        Vector[] normals = hmc.FaceNormal;

        int faceCount = mesh.FaceCount;
        var rowsA = new List<(int Col, double Val)>[faceCount];
        var rowsB = new List<(int Col, double Val)>[faceCount];
        var rowsH = new List<(int Col, double Val)>[faceCount];
        for (int f = 0; f < faceCount; f++)
        {
            Face face = mesh.Faces[f];
            Vector tangent = new(-normals[f].Y, normals[f].X);
            var a = CellRow(face.cellA);
            var b = CellRow(face.cellB);
            a ??= b ?? new List<(int, double)>();
            b ??= a;
            double w = fWeights?[f] ?? 0.5;
            var h = new SortedDictionary<int, double>();
            foreach (var (col, val) in a) h[col] = w * val;
            foreach (var (col, val) in b) h[col] = h.GetValueOrDefault(col) + (1 - w) * val;
            rowsA[f] = a;
            rowsB[f] = b;
            rowsH[f] = [.. System.Linq.Enumerable.Select(h, kv => (kv.Key, kv.Value))];

            // tangent · (Perot velocity of cell c) as coefficients on the normal velocities of
            // the cell's faces; null when c is not a real cell.
            List<(int, double)> CellRow(int c)
            {
                if (c < 0 || c >= mesh.CellCount || mesh.CellIsVirtual(c) || !(areas[c] > 0)) return null;
                var faces = mesh.Cells[c].Faces;
                var row = new List<(int, double)>(faces.Count);
                for (int i = 0; i < faces.Count; i++)
                    row.Add((faces[i], perot[cellStart[c] + i].Dot(tangent)));
                row.Sort();
                return row;
            }
        }
        A = ToMatrix(rowsA);
        B = ToMatrix(rowsB);
        H = ToMatrix(rowsH);
    }

    private static SparseMatrix<double> ToMatrix(List<(int Col, double Val)>[] rows)
    {
        var ia = new int[rows.Length + 1];
        for (int r = 0; r < rows.Length; r++) ia[r + 1] = ia[r] + rows[r].Count;
        var ja = new int[ia[rows.Length]];
        var values = new double[ja.Length];
        for (int r = 0; r < rows.Length; r++)
            for (int k = 0; k < rows[r].Count; k++)
            {
                ja[ia[r] + k] = rows[r][k].Col;
                values[ia[r] + k] = rows[r][k].Val;
            }
        return new SparseMatrix<double>(ia, ja, values);
    }
}

/// <summary>The row products that the face-tangential operators are read with.</summary>
public static class FaceOperatorExtensions
{
    /// <summary>Row <paramref name="row"/> of the matrix (level 0) times x.</summary>
    public static double ProductRow(this SparseMatrix<double> matrix, Span<double> x, int row)
    {
        double sum = 0;
        int[] rowStart = matrix.RowPointers, cols = matrix.ColumnIndices;
        double[] data = matrix.Data[0];
        for (int k = rowStart[row]; k < rowStart[row + 1]; k++) sum += data[k] * x[cols[k]];
        return sum;
    }
}
