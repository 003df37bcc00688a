using Geospatial.Rasters;
using Utility.Logging;
using Microsoft.Extensions.Logging;
using Utility.Matrices;
using Utility.Systems;
using System.Text.Json;
using System.Text.Json.Serialization;
using Geospatial.Vectors.MeshTopology;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Implements the tin Laplacian operator for finite element analysis.
/// This class constructs the A matrix, b RHS vector, and x solution vector
/// for a maximum smoothness problem (Laplacian interpolant) on a triangulated
/// irregular network (TIN). Fixed boundary conditions can be included by specifying
/// a value for a node in nodeValues.
/// </summary>
public class TinLaplacian
{
    private Tin _tin;
    /// <summary>
    /// Walk hint for triangle searches in SetGradientBC, kept between calls so each search starts
    /// where the last one ended.
    /// </summary>
    private int _triGradient;


    public Tin Tin { get { return _tin; } }

    /// <summary>
    /// The maximum number of iterations when solving via <see cref="SolveByFixedPoint(SparseMatrix{double}, double[], double[], double)"/>
    /// </summary>
    private int maxIterations = 2500;

    /// <summary>
    /// Instantiate.
    /// </summary>
    /// <param name="tin">The <see cref="Tin"/> live model.</param>
    public TinLaplacian(Tin tin)
    {
        _tin = tin;
    }


    /// <summary>
    /// Builds the matrices and vectors associated with the Laplacian 
    /// built using the Finite Elements method.
    /// </summary>
    /// <param name="nodeValues">Values to associated with each node/point
    /// of the tin. If the value is not finite (e.g., NaN), the node is allowed
    /// to float freely to solve the Laplacian minimum-gradient problem.</param>
    /// <param name="gradients">Hash where the keys are node indices of the boundary
    /// where the gradient was specified, which map to angles (or NaN) in radians.</param>
    /// <param name="A">Un-restricted A sparse matrix, with one row per node.</param>
    /// <param name="b">Un-restricted RHS (free nodes) or forcing function (constrained nodes).</param>
    /// <param name="x">Un-restricted equal to nodeValues for constrained, or the iteration
    /// value for free nodes.</param>
    /// <returns>True if at least one node remains unconstrained.</returns>
    public bool BuildMatrix(double[] nodeValues, Dictionary<int,double> gradients, out SparseMatrix<double> A, out double[] b, out double[] x)
    {
        // Build a dictionary that from each node, has a dictionary to the node connected to it.
        List<List<int>> connectedTo = Enumerable.Range(0, _tin.PointCount).Select(nIdx => new List<int>()).ToList();
        // Parallel to connectedTo: connectedWeight[n][k] is the summed stiffness between n and
        // connectedTo[n][k].
        List<List<double>> connectedWeight = Enumerable.Range(0, _tin.PointCount).Select(nIdx => new List<double>()).ToList(); // As gradientPhi[authorning node][dependent node]
        for (int t = 0; t < _tin.TriangleCount; t++)
        {
            TriangleDefinition td = _tin.TriangleDefinition[t];
            Triangle tt = _tin.Triangles[t];
            if (td.IsDeleted) continue;
            double x1 = tt.PointA.X;
            double y1 = tt.PointA.Y;
            double x2 = tt.PointB.X;
            double y2 = tt.PointB.Y;
            double x3 = tt.PointC.X;
            double y3 = tt.PointC.Y;
            // Rotated edge vectors opposite each vertex; the dot product of two of them over the
            // area term gives the stiffness contribution between those two vertices.
            double[] triGradPhi = new double[3] { y2 - y3, y3 - y1, y1 - y2 }; // Gradient τ∇ϕi as weight_ij of i (author) for each j at the point loop below
            double[] triGradChi = new double[3] { x2 - x3, x3 - x1, x1 - x2 }; // Gradient χ∇ϕi as weight_ij of i (author) for each j at the point loop below
            double area2 = 0.5 * tt.Area;
            // Zero-area triangles add nothing and are skipped, which also keeps the division below
            // finite.
            if (area2 == 0) continue;
            for (int p1 = 0; p1 < 3; p1++)
            {
                int n1 = td.Point(p1); // n1 EXPLORES n2
                for (int p2 = 0; p2 < 3; p2++)
                {
                    if (p1 == p2) continue;
                    int n2 = td.Point(p2);

                    // The linear search keeps one entry per neighbour, so an edge shared by two
                    // triangles accumulates both contributions into that entry.
                    int p2Idx = connectedTo[n1].IndexOf(n2);
                    if (p2Idx == -1)
                    {
                        p2Idx = connectedTo[n1].Count;
                        connectedTo[n1].Add(n2);
                        connectedWeight[n1].Add(0.0);
                    }
                    connectedWeight[n1][p2Idx] += (triGradPhi[p1] * triGradPhi[p2] + triGradChi[p1] * triGradChi[p2]) / area2;
                }
            }

        }

        // The number of unknowns is every node of the tin.
        int nUnknowns = _tin.PointCount;
        // One diagonal plus one entry per neighbour for each row, used to size the matrix storage.
        int nCoefficients = nUnknowns;
        for (int n0 = 0; n0 < _tin.PointCount; n0++)
        {
            nCoefficients += connectedTo[n0].Count;
        }
        double rhsMin = double.MaxValue;
        double rhsMax = double.MinValue;
        for (int n = 0; n < _tin.PointCount; n++)
        {
            if (double.IsFinite(nodeValues[n]))
            {
                if (nodeValues[n] < rhsMin)
                {
                    rhsMin = nodeValues[n];
                }
                if (nodeValues[n] > rhsMax)
                {
                    rhsMax = nodeValues[n];
                }
            }
        }
        // Midpoint of the finite node values, used as the starting guess for free nodes. With no
        // finite values, rhsMin and rhsMax stay at ±double.MaxValue and the midpoint is 0.
        double rhsMid = (rhsMin + rhsMax) * 0.5;

        // Allocate the sparse matrix.
        A = new SparseMatrix<double>();
        A.Initialize(nUnknowns, nCoefficients, 1);
        List<int> indices = new();
        List<double> values = new();
        // Allocate the RHS vector to the number of unknowns.
        b = new double[nUnknowns];
        // Allocate the unknowns vector to the number of unknowns.
        x = new double[nUnknowns];

        // Iterate over each point in the tin, constructing the matrix and vectors.
        int constrained = 0;
        double maxDiag = 0;
        for (int n0 = 0; n0 < _tin.PointCount; n0++)
        {
            indices.Clear();
            values.Clear();
            // Precedence: a finite node value wins over a gradient entry, and a node with neither
            // gets the Laplacian row.
            if (double.IsFinite(nodeValues[n0]))
            {
                SetDirichletBC(n0, nodeValues[n0], indices, values, b, x);
                ++constrained;
            }
            else if (gradients != null && gradients.ContainsKey(n0))
            {
                SetGradientBC(n0, gradients[n0], indices, values, b, x);
                // Set after SetGradientBC so the starting guess replaces the 0.5 that the helper
                // writes into x.
                x[n0] = rhsMid;
            }
            else
            {
                double sumOffDiag = 0;
                for (int connIdx = 0; connIdx < connectedTo[n0].Count; connIdx++)
                {
                    indices.Add(connectedTo[n0][connIdx]);
                    double alpha = connectedWeight[n0][connIdx];
                    values.Add(alpha);
                    sumOffDiag += alpha;
                }
                // Such a node gets an identity row with zero value and counts as constrained, so
                // solving never changes it.
                if (sumOffDiag == 0) // Then this didn't belong to a triangle.
                {
                    indices.Add(n0);
                    values.Add(1d);
                    x[n0] = 0;
                    b[n0] = 0;
                    ++constrained;
                }
                else
                {
                    // The diagonal is minus the off-diagonal sum, so each row sums to zero and a
                    // constant field gives A·x = 0.
                    indices.Add(n0); // Do last, out of natural order (nUnknown), because it responds to all others afterwards.
                    values.Add(-sumOffDiag);
                    b[n0] = 0;
                    x[n0] = rhsMid;
                    maxDiag = Math.Max(maxDiag, -sumOffDiag);
                }
            }
            A.BuildRow(n0, indices.ToArray(), values.ToArray());
        }

        // Gradient rows and Laplacian rows count as unconstrained; false means every row is fixed
        // and there is nothing to solve.
        return constrained < nUnknowns;
    }

    /// <summary>
    /// Sets the row of the matrix and the RHS vector for a Dirichlet (constrained) boundary condition.
    /// </summary>
    private void SetDirichletBC(int i, double value, List<int> columns, List<double> values, double[] b, double[] x)
    {
        // Identity row with b = x = value, so this row's residual is zero from the start.
        columns.Add(i);
        values.Add(1.0);
        b[i] = value; // Change from prediction to true impact
        x[i] = b[i];

    }

    /// <summary>
    /// Sets the row of the matrix and the RHS vector for a Neumann (gradient, flux) boundary condition.
    /// Note that this is only handled automatically as a net-zero flux boundary condition (e.g., no child
    /// cells by virtue of it being a exterior and there being a perfect nesting of parent by its child cells).
    /// </summary>
    private void SetGradientBC(int n0, double gradientAngle, List<int> columns, List<double> alphas, double[] b, double[] x)
    {

        // The coefficients use the direction at a right angle to the given angle.
        double fluxOrthoRad = gradientAngle + Math.PI * 0.5;
        double cosChi = Math.Cos(fluxOrthoRad);
        double sinChi = Math.Sin(fluxOrthoRad);
        // Moves _triGradient to the triangle containing the node before the boundary fan around it
        // is gathered.
        _tin.FindTriangleContainingPoint(_tin.Points[n0], ref _triGradient); // To continue a traversal
        bool boundaryCCW;
        List<int> aroundPointCCW = _tin.BoundaryTrianglesAroundPointCCW(n0, out boundaryCCW, _triGradient);
        int dIdx = aroundPointCCW.Count;
        int difCount = dIdx + 1;
        List<int> difs = new();
        // difs is the ring of neighbours: the counter-clockwise vertex of the first triangle, then
        // the clockwise vertex of each triangle. It therefore holds one more entry than there are
        // triangles.
        for (int d = 0; d < aroundPointCCW.Count; d++)
        {
            TriangleDefinition tdA = _tin.TriangleDefinition[aroundPointCCW[d]];
            if (d == 0)
            {
                difs.Add(tdA.GetCounterClockwisePointWithinTriangle(n0));
            }
            difs.Add(tdA.GetClockwisePointWithinTriangle(n0));
        }

        Point p0A = _tin.Points[n0];
        // Process the n0's natural row, and add in the derivative.
        double sumnA = 0;
        // Each ring neighbour's weight is half the sum of its terms with its predecessor and its
        // successor; the first and last neighbours get only one side. The node's own weight sumnA
        // builds up from each consecutive pair.
        for (int d = 0; d < difCount; d++)
        {
            Double alpha = 0;
            if (d > 0)
            {
                Point difBA = _tin.Points[difs[d - 1]];
                alpha += cosChi * (p0A.Y - difBA.Y);
                alpha += sinChi * (difBA.X - p0A.X);
            }
            if (d < dIdx)
            {
                Point difBAp = _tin.Points[difs[d + 1]];
                alpha += cosChi * (difBAp.Y - p0A.Y);
                alpha += sinChi * (p0A.X - difBAp.X);
                Point difBA = _tin.Points[difs[d]];
                sumnA += cosChi/2 * (difBA.Y - difBAp.Y);
                sumnA += sinChi/2 * (difBAp.X - difBA.X);
            }
            alphas.Add(alpha / 2);
            columns.Add(difs[d]);
        }
        b[n0] = 0;
        x[n0] = 0.5;
        alphas.Add(sumnA);
        // With b zero, negating the whole row keeps the equation and makes the diagonal
        // non-negative.
        if (sumnA < 0)
        {
            for (int alp = 0; alp < alphas.Count; alp++)
            {
                alphas[alp] = -alphas[alp];
            }
        }
        // The diagonal column goes last, matching alphas, where sumnA was appended last.
        columns.Add(n0);
    }

    /// <summary>
    /// Solves the linear system by fixed-point iterations scaled by the largest diagonal entry.
    /// </summary>
    public void SolveByFixedPoint(SparseMatrix<double> A, double[] b, double[] x, double absTol)
    {
        // Richardson iteration x ← x − (A·x − b) / maxDiag, with the largest diagonal entry as the
        // step scale.
        A.ComputeDiagonalPointers();
        double maxDiag = 0;
        foreach (int dIdx in A.DiagonalPointers)
        {
            maxDiag = Math.Max(maxDiag, A.Data[0][dIdx]);
        }
        double factor = 1 / maxDiag;
        double[] r = new double[_tin.PointCount];
        for (int iter = 0; iter < maxIterations; iter++)
        {
            A.Product(x, r);
            double maxErr = 0;
            for (int i = 0; i < _tin.PointCount; i++)
            {
                // Rows with only a unit diagonal that start at x = b (Dirichlet and isolated rows)
                // get a zero update and keep their value.
                double diff = (factor * ( r[i] - b[i] ));
                maxErr = Math.Max(maxErr, Math.Abs(diff));
                x[i] -= diff;
            }
            // Stops when the largest update in a sweep falls below absTol, or after maxIterations
            // sweeps.
            if(maxErr < absTol)
            {
                break;
            }
        }
    }    

    /// <summary>
    /// Solves the Laplacian in place: nodes with a finite value keep it, nodes in gradients take
    /// the flux condition, and every other node gets the value that makes the field harmonic.
    /// </summary>
    public void SolveLaplacian(double[] nodeValues, Dictionary<int, double> gradients)
    {
        if (!BuildMatrix(nodeValues, gradients, out var A, out var b, out var x))
            return;
        double range = 0;
        foreach (double v in nodeValues)
            if (double.IsFinite(v)) range = Math.Max(range, Math.Abs(v));
        SolveByFixedPoint(A, b, x, 1e-9 * Math.Max(range, 1.0));
        Array.Copy(x, nodeValues, nodeValues.Length);
    }

    public void DumpMatrixProblem(SparseMatrix<double> A, double[] b, string label, double[] x, int[]? indexMap, double[] rhsBound)
    {
        // System.Text.Json does not serialize multidimensional arrays, so the dense matrix is
        // written as nested lists.
        static List<List<double>> ToSimple(double[,] M)
        {
            List<List<double>> outL = new();
            for (int r = 0; r < M.GetLength(0); r++)
            {
                List<double> sub = new();
                for (int c = 0; c < M.GetLength(1); c++)
                {
                    sub.Add(M[r, c]);
                }
                outL.Add(sub);
            }
            return outL;
        }
        // Files go to fixed paths under C:\Temp and are overwritten on each call; label separates
        // the matrix and RHS dumps, while cmd.json is shared by all labels.
        A.StreamOutToFile($@"C:\Temp\sparseA-{label}.bin");
        using (var raw = File.Create($@"C:\Temp\rhs-{label}.bin"))
        using (var bw = new BinaryWriter(raw))
        {
            foreach (double v in b)
            {
                bw.Write(v);
            }
        }
        // The dense copy holds RowCount² doubles, so this is only practical for small tins.
        double[,] Adense = new double[A.RowCount, A.RowCount];
        A.ToDense(Adense);
        List<List<object>> command = new()
            {
                new(){"SET", "tin_raw", _tin },
                new(){"SET", "A_raw", ToSimple(Adense) },
                new(){"SET", "b_raw", b },
                new(){"SET", "x_raw", x },
                new(){"SET", "indexMap_raw", indexMap },
                new(){"SET", "rhsBound_raw", rhsBound },
                new(){"PYTHON", @"
tin=json_to_mesh(tin_raw)
# Drop exterior triangles.
[tin.delete_cell(c) for c in np.nonzero(tin.cells['state']==1)[0]]
fig,ax = plt.subplots(num = 10, clear = 1,figsize=(8.4,7))
ax.set_adjustable('datalim')
ax.set_position([0,0,1,1])
tin.plot_edges(ax = ax, lw = 0.7, color='k', alpha = 0.6)
ax.axis('equal')
ax.axis('off')
A=np.array(A_raw)
b=np.array(b_raw)
x=np.array(x_raw)
if indexMap_raw is not None:
    indexMap=np.array(indexMap_raw)
    rhsBound=np.array(rhsBound_raw)
    xFull = np.where(indexMap>=0, x[indexMap.clip(0)], rhsBound[(~indexMap).clip(0)])
else:
    xFull=x
tin.contour_node_values(xFull, np.linspace(0,1,50), colors='r')
"}
            };
        string tempCmd = @$"C:\Temp\cmd.json";
        using (var stream = File.Create(tempCmd))
        {
            // Named floating-point literals let NaN and infinities in b, x or rhsBound be written
            // instead of throwing; the tin is written through TinJsonConverter.
            var options = new JsonSerializerOptions
            {
                WriteIndented = true, // Enables formatting
                NumberHandling = JsonNumberHandling.AllowNamedFloatingPointLiterals,
                Converters = { new TinJsonConverter() }
            };
            JsonSerializer.Serialize(stream, command, options);
        }
    }
}
