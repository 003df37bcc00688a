namespace Utility.Matrices
{
    public partial class PCG<T>
    {
        /// <summary>
        /// Preconditioned conjugate gradients for a symmetric positive definite A, starting from x.
        /// The matrix is prepared first when it is not the one prepared last; a null preconditioner
        /// keeps the one prepared before.
        /// </summary>
        public bool Solve(SparseMatrix<T> A, T[] x, T[] b, IPreconditioner<T>? preconditioner)
        {
            if (this.A != A || P == null || preconditioner != null)
                Prepare(A, preconditioner ?? P);
            var rhs = ScaledRhs(b);

            SparseMatrix<T>.ResidualsLinearSystem(Am, x, rhs, _r);
            if (Convergence.Check(0, Norm(_r))) return Convergence.Converged;

            P.Apply(_r, _z);
            Array.Copy(_z, _p, _n);
            var rz = SparseMatrix<T>.DotProduct(_r, _z);
            for (var k = 1; ; k++)
            {
                var pt = SparseMatrix<T>.DotMatrixProduct(Am, _t, _p);
                var alpha = rz / pt;
                for (var i = 0; i < _n; i++)
                {
                    x[i] += alpha * _p[i];
                    _r[i] -= alpha * _t[i];
                }
                if (Convergence.Check(k, Norm(_r))) return Convergence.Converged;

                P.Apply(_r, _z);
                var rzNew = SparseMatrix<T>.DotProduct(_r, _z);
                var beta = rzNew / rz;
                rz = rzNew;
                for (var i = 0; i < _n; i++) _p[i] = _z[i] + beta * _p[i];
            }
        }
    }
}
