namespace Utility.Matrices {
    public partial class PGMRES<T> {
        /// <summary>
        /// Thirty inner iterations per restart; tolerances from the convergence settings.
        /// </summary>
        public PGMRES() {
            InnerIterMax = 30;
            ToleranceAbs = Convergence.AbsoluteTolerance;
            ToleranceRel = Convergence.RelativeTolerance;
        }

        /// <summary>
        /// Restarted GMRES on M⁻¹·A·x = M⁻¹·b, starting from x. Stops when the preconditioned
        /// residual norm is at most ToleranceAbs, or ToleranceRel times the first one, or after the
        /// maximum number of iterations. The matrix is prepared first when it is not the one
        /// prepared last.
        /// </summary>
        public override bool Solve(SparseMatrix<T> A, T[] x, T[] b) {
            if (this.A != A || P == null) Prepare(A, P);
            int m = InnerIterMax;
            T beta0 = T.Zero;
            int iter = 0;
            while (true) {
                SparseMatrix<T>.ResidualsLinearSystem(A, x, b, t);
                P.Apply(t, r);
                T beta = Norm(r);
                if (iter == 0) beta0 = beta;
                if (Converged(beta, beta0)) return true;
                if (iter >= _IterMax) return false;

                for (int i = 0; i < _n; i++) v[0][i] = r[i] / beta;
                Array.Clear(g);
                g[0] = beta;
                int k = 0;
                bool done = false;
                for (int j = 0; j < m; j++) {
                    SparseMatrix<T>.ProductMatrixVector(A, v[j], t);
                    P.Apply(t, r);
                    for (int i = 0; i <= j; i++) {
                        h[i, j] = SparseMatrix<T>.DotProduct(r, v[i]);
                        for (int q = 0; q < _n; q++) r[q] -= h[i, j] * v[i][q];
                    }
                    T hNext = Norm(r);
                    if (j + 1 < m && hNext != T.Zero)
                        for (int q = 0; q < _n; q++) v[j + 1][q] = r[q] / hNext;

                    // Earlier rotations, then a new one that zeroes the subdiagonal entry.
                    for (int i = 0; i < j; i++) {
                        T hij = h[i, j];
                        h[i, j] = c[i] * hij + s[i] * h[i + 1, j];
                        h[i + 1, j] = -s[i] * hij + c[i] * h[i + 1, j];
                    }
                    T denom = T.Sqrt(h[j, j] * h[j, j] + hNext * hNext);
                    c[j] = h[j, j] / denom;
                    s[j] = hNext / denom;
                    h[j, j] = denom;
                    g[j + 1] = -s[j] * g[j];
                    g[j] = c[j] * g[j];

                    iter++;
                    k = j + 1;
                    done = Converged(T.Abs(g[j + 1]), beta0);
                    if (done || hNext == T.Zero || iter >= _IterMax) break;
                }

                // Back substitution of the k by k triangle, then the update of x.
                for (int i = k - 1; i >= 0; i--) {
                    T sum = g[i];
                    for (int q = i + 1; q < k; q++) sum -= h[i, q] * y[q];
                    y[i] = sum / h[i, i];
                }
                for (int i = 0; i < k; i++)
                    for (int q = 0; q < _n; q++) x[q] += y[i] * v[i][q];
                if (done) return true;
            }
        }

        public override SolverType SolType() => SolverType.GMRES;

        private bool Converged(T residual, T initial) => residual <= ToleranceAbs || residual <= ToleranceRel * initial;
    }
}
