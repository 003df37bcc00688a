/*
 * Exercises the sparse matrix and its iterative solvers. A small, diagonally heavy tridiagonal
 * system is built row by row, and its right side is made from a known solution so that both
 * solvers must recover it. A row-scaling solver is then reused on a changed matrix of the same
 * size. Last, the matrix round-trips through the streamable-object format.
 */
using Utility.Core.Matrices;
using Utility.Matrices;
using Utility.Systems;

namespace CSharpTests.Utility;

public class MatrixTests
{
	// The 1D Laplacian with a heavier diagonal: symmetric positive definite.
	private static SparseMatrix<double> Tridiagonal(int n)
	{
		var a = new SparseMatrix<double>(n, 3 * n);
		for (int i = 0; i < n; i++)
		{
			// The diagonal goes in first, then the left and right neighbours where they exist, so
			// the first and last rows hold two entries and every other row holds three.
			var cols = new List<int> { i };
			var vals = new List<double> { 4 };
			if (i > 0) { cols.Add(i - 1); vals.Add(-1); }
			if (i < n - 1) { cols.Add(i + 1); vals.Add(-1); }
			a.BuildRow(i, cols.ToArray(), vals.ToArray());
		}
		return a;
	}

	[Fact]
	public void PcgAndPgmresSolveASmallSystem()
	{
		const int n = 40;
		var a = Tridiagonal(n);
		var expected = Enumerable.Range(0, n).Select(i => Math.Sin(i)).ToArray();
		var b = new double[n];
		// b = A·expected, so the exact solution of A x = b is known in advance.
		a.Product(expected, b);

		var cg = new PCG<double>();
		cg.Prepare(a, new SSOR<double>());
		var x1 = new double[n];
		Assert.True(cg.Solve(a, x1, b));

		var gmres = new PGMRES<double> { InnerIterMax = 5 };
		// Unlike the SSOR preconditioner given to PCG, none is passed here.
		gmres.Prepare(a, null);
		var x2 = new double[n];
		Assert.True(gmres.Solve(a, x2, b));

		for (int i = 0; i < n; i++)
		{
			// Both solvers must match the known solution to six decimal places.
			Assert.Equal(expected[i], x1[i], 6);
			Assert.Equal(expected[i], x2[i], 6);
		}
	}

	[Fact]
	public void PcgWithScaledRowsSolvesANewMatrixOfTheSameSize()
	{
		const int n = 10;
		var b = Enumerable.Repeat(1.0, n).ToArray();
		var cg = new PCG<double> { ScaleRows = true };
		// The result of this first solve is thrown away. The second call, on a matrix whose first
		// diagonal entry goes from 4 to 10, must still give an x with A x = b, which is checked by
		// multiplying back.
		cg.Solve(Tridiagonal(n), new double[n], b);

		var a = Tridiagonal(n);
		a.SetDataRowColumn(0, 0, 10.0);
		var x = new double[n];
		Assert.True(cg.Solve(a, x, b));
		var ax = new double[n];
		a.Product(x, ax);
		for (int i = 0; i < n; i++) Assert.Equal(b[i], ax[i], 6);
	}

	[Fact]
	public async Task MatrixRoundTripsAsAStreamableObject()
	{
		var a = Tridiagonal(5);
		var ms = new MemoryStream();
		StreamableObjectHelper.Write(ms, a);
		ms.Position = 0;

		var back = Assert.IsType<SparseMatrix<double>>(await StreamableObjectHelper.ReadAsync(ms));

		Assert.Equal(a.RowPointers, back.RowPointers);
		Assert.Equal(a.ColumnIndices, back.ColumnIndices);
		// Row 2 holds -1 at column 3, its right neighbour, so this checks stored values as well as
		// structure.
		Assert.Equal(-1, back.GetDataRowColumn(2, 3));
	}
}
