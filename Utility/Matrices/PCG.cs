using System.Runtime.InteropServices;
using System.Numerics;

namespace Utility.Matrices
{
    /// <summary>
    /// This allows us to compute without allocating more memory.
    /// How much time does that save us?
    /// Allocation of the memory needs a lot of time, when large matrices are used.
    /// But we can use the same heap multiple times.
    /// </summary>
    public partial class PCG<T> : MatrixSolver<T> where T :
        unmanaged,
        IFloatingPointIeee754<T>,
        IRootFunctions<T>
    {
        int _n;
        /// <summary>
        /// Working vectors of length _n, allocated in Allocate and reused by every solve while the
        /// matrix size stays the same.
        /// </summary>
        T[] _r, _z, _p, _t;
        /// <summary>
        /// Return type of solver.
        /// </summary>
        public override SolverType SolType()
        {
            return SolverType.CG;
        }

        public PCG()
        {
            Convergence.MaxIterations = 20;
        }

        public PCG(MatrixConvergence<T> convergence)
            : base(convergence)
        {
            IsPreconditioner = false;
        }
        /// <summary>
        /// How much do we need for preparing this algorithm?
        /// </summary>
        public override bool Prepare(
            [In] SparseMatrix<T> matrix,
            IPreconditioner<T>? preconditioner)
        {
            Convergence.Prepare();
            // Arrays and diagonal pointers are rebuilt only when no matrix is held or the size
            // differs; a same-sized matrix reuses them.
            if (A == null ||
                _n != A.RowCount ||
                !SparseMatrix<T>.HaveSameSize(A, matrix))
            {
                A = matrix;
                _n = A.RowCount;
                Allocate();
                A.ComputeDiagonalPointers();
            }
            else if (!ReferenceEquals(A, matrix))
            {
                A = matrix;
                A.ComputeDiagonalPointers();
            }
            if (ScaleRows)
            {
                // Am is a separate copy, so row scaling never alters A; the copy is refreshed
                // from A on every call.
                Am = new SparseMatrix<T>(A);
                Am.ScaleRowsDiagonal(-1);
            }
            else
            {
                // Without scaling Am is the same object as A.
                Am = A;
            }
            // A null preconditioner becomes NoPreconditioner, so P is never null after Prepare.
            if (preconditioner == null)
            {
                P = new NoPreconditioner<T>();
            }
            else
            {
                P = preconditioner;
            }
            P.Prepare(Am);
            return true;
        }

        private void Allocate()
        {
            _r = new T[_n];
            _z = new T[_n];
            _p = new T[_n];
            _t = new T[_n];
        }

        public override bool Solve(
            [In] SparseMatrix<T> A,
            [In, Out] T[] x,
            [In] T[] b)
        {
            return Solve(A, x, b, null);
        }
    }
}
