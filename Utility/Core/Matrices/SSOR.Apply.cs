using Utility.Matrices;

namespace Utility.Core.Matrices;

public partial class SSOR<T>
{
	/// <summary>
	/// Takes A, whose rows must all hold a diagonal. A relaxation of zero is taken as one
	/// (symmetric Gauss-Seidel).
	/// </summary>
	public void Prepare(SparseMatrix<T> A)
	{
		M = A;
		M.ComputeDiagonalPointers();
		_n = M.RowCount;
		_array = new T[_n];
		if (Relaxation == T.Zero)
			Relaxation = T.One;
		Status = IPreconditioner<T>.ConvergenceStatus.NotStarted;
	}

	/// <summary>
	/// z = M⁻¹·r with M = (D + ωL)·D⁻¹·(D + ωU) / (ω(2 - ω)): a forward sweep, a scaling by the
	/// diagonal and a backward sweep.
	/// </summary>
	public void Apply(ReadOnlySpan<T> r, Span<T> z)
	{
		T w = Relaxation;
		int[] rp = M.RowPointers, ci = M.ColumnIndices, dp = M.DiagonalPointers;
		T[] a = M.Data[0];
		for (int i = 0; i < _n; i++)
		{
			T sum = r[i];
			for (int k = rp[i]; k < rp[i + 1]; k++)
				if (ci[k] < i) sum -= w * a[k] * _array[ci[k]];
			_array[i] = sum / a[dp[i]];
		}
		for (int i = 0; i < _n; i++)
			_array[i] *= a[dp[i]];
		for (int i = _n - 1; i >= 0; i--)
		{
			T sum = _array[i];
			for (int k = rp[i]; k < rp[i + 1]; k++)
				if (ci[k] > i) sum -= w * a[k] * z[ci[k]];
			z[i] = sum / a[dp[i]];
		}
		T scale = w * (T.One + T.One - w);
		for (int i = 0; i < _n; i++)
			z[i] *= scale;
		Status = IPreconditioner<T>.ConvergenceStatus.Converged;
	}
}
