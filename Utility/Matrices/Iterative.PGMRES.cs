namespace Utility.Matrices {
    /// <summary>
    /// A restarted, preconditioned version of the Generalized Minimal Residual solver.
    /// </summary>
    /// <remarks>We use restarted GMRES which simply restarts the algorithm
    /// after a fixed number of iterations once a given threshold has been reached.
    /// This approach consumes less memory and usually requires only slightly more iteration steps than the regular GMRES method.
    /// Furthermore a preconditioner can be set which will be used for a preconditioned GMRES method.</remarks>
    public partial class PGMRES<T>:MatrixSolver<T>
        where T :unmanaged, System.Numerics.IFloatingPoint<T>, System.Numerics.IRootFunctions<T> {
        #region Private Fields
        private int _n;
        private T[] c;
        private T[] g;
        private T[,] h;
        private T[] l;
        private T[] r;
        private T[] s;
        private T[] t;
        private T[][] v;
        private T[] y;
        #endregion Private Fields

        #region Public Fields

        /// <summary>
        /// The maximum number of GMRES inner iterations used during each pass.
        /// </summary>
        public int InnerIterMax;

        private int _IterMax;

        /// <summary>
        /// The absolute residual threshold for GMRES process
        /// </summary>
        public T ToleranceAbs;


        /// <summary>
        /// The relative residual threshold for GMRES process
        /// </summary>
        public T ToleranceRel;
        #endregion Public Fields

        #region Public Methods

        /// <summary>
        /// Prepare solving <c>AX = B</c> using GMRES iterative method.
        /// </summary>
        /// <param name="matrix">SparseMatrix <c>A</c> stored in RowMajor.</param>
        /// <param name="preconditioner">Preconditioner object </param>
        /// <returns>True if successfully Prepared.</returns>
        public override bool Prepare(SparseMatrix<T> matrix, IPreconditioner<T>? preconditioner) {
            Convergence.Prepare();

            // Workspaces are rebuilt only when the matrix is new or its size changed; another
            // matrix of the same size reuses the old buffers but is sorted like the first.
            if (A == null || _n != A.RowCount || !SparseMatrix<T>.HaveSameSize(A, matrix))// If size changed, re-allocate the workspaces.
            {
                A = matrix;
                _n = A.RowCount;
                Allocate();

                // Before fixing the ordering, preprocess the matrix such that the sparsity ordering is fixed.
                A.Sort(false); // This pre-processing step  standardises the ordering of the non-zero values of each row of the matrix, using the column index as the key, as well as pre-computing the required indexes for the diagonal coefficients
                A.ComputeDiagonalPointers();
            }
            else if (A != matrix) {
                A = matrix;
                A.Sort(false);
                A.ComputeDiagonalPointers();
            }

            // A null preconditioner is replaced by one that does nothing, so the solve loop can
            // always call P without a null check.
            if (preconditioner == null) {
                P = new NoPreconditioner<T>();
            }
            else {
                P = preconditioner;
            }

            // The preconditioner is prepared on every call, even when the workspaces are reused,
            // so it follows any changed values in A.
            P.Prepare(A);

            // Store IterationMax in local variable to avoid runtime time-consuming call of properties 
            _IterMax = Convergence.MaxIterations;

            return true;
        }


        #endregion Public Methods

        /// <summary>
        /// Sizes follow the inner iteration count m: the Hessenberg matrix is (m+1) by m, and the
        /// rotation and right-hand vectors hold m+1 entries; with m = 30 that is a 31 by 30 h.
        /// </summary>
        private void Allocate() {
            c = new T[InnerIterMax + 1];
            g = new T[InnerIterMax + 1];
            h = new T[InnerIterMax + 1, InnerIterMax];
            l = new T[A.NonZeroCount + 1];
            r = new T[_n];
            s = new T[InnerIterMax + 1];
            t = new T[_n];
            // The outer array has m+1 slots, but the loop fills only the first m; the last slot
            // stays null.
            v = new T[InnerIterMax + 1][];
            for(int i = 0; i < InnerIterMax; i++) {
                v[i] = new T[_n];
            }
            y = new T[InnerIterMax + 1];
        }
    }
}
