using System.Numerics;

namespace Utility.Matrices
{
    public enum SolverType
    {
        Unknown,
        CG,
        GMRES,
        Pardiso
    }

    /// <summary>
    /// When an iterative solve stops: after <see cref="MaxIterations"/>, or once the residual norm
    /// is at most the absolute tolerance or the relative tolerance times the first residual norm.
    /// </summary>
    public class MatrixConvergence<T> where T : unmanaged, IFloatingPoint<T>, IRootFunctions<T>
    {
        public int MaxIterations { get; set; } = 1000;
        public T AbsoluteTolerance { get; set; } = T.CreateChecked(1e-10);
        public T RelativeTolerance { get; set; } = T.CreateChecked(1e-8);

        public int Iterations { get; private set; }
        public T InitialResidual { get; private set; }
        public T Residual { get; private set; }
        public bool Converged { get; private set; }

        /// <summary>
        /// Clears the counters before a solve.
        /// </summary>
        public void Prepare()
        {
            Iterations = 0;
            InitialResidual = T.Zero;
            Residual = T.Zero;
            Converged = false;
        }

        /// <summary>
        /// Records the residual norm of iteration <paramref name="iteration"/> (0 for the start) and
        /// tells whether the solve should stop.
        /// </summary>
        public bool Check(int iteration, T residualNorm)
        {
            if (iteration == 0) InitialResidual = residualNorm;
            Iterations = iteration;
            Residual = residualNorm;
            Converged = residualNorm <= AbsoluteTolerance || residualNorm <= RelativeTolerance * InitialResidual;
            return Converged || iteration >= MaxIterations;
        }
    }

    /// <summary>
    /// An approximate inverse M of a matrix, applied as z = M⁻¹·r.
    /// </summary>
    public interface IPreconditioner<T> where T : unmanaged, INumber<T>
    {
        public enum ConvergenceStatus
        {
            NotStarted,
            Running,
            Converged,
            Diverged,
            MaxIterationsReached
        }

        void Prepare(SparseMatrix<T> A);

        void Apply(ReadOnlySpan<T> r, Span<T> z);
    }

    /// <summary>
    /// The identity: z = r.
    /// </summary>
    public class NoPreconditioner<T> : IPreconditioner<T> where T : unmanaged, INumber<T>
    {
        public void Prepare(SparseMatrix<T> A) { }

        public void Apply(ReadOnlySpan<T> r, Span<T> z) => r.CopyTo(z);
    }

    /// <summary>
    /// An iterative solver of A·x = b for sparse A. <see cref="Prepare"/> takes the matrix and the
    /// preconditioner; Solve starts from the x given.
    /// </summary>
    public abstract class MatrixSolver<T> where T : unmanaged, IFloatingPoint<T>, IRootFunctions<T>
    {
        protected SparseMatrix<T> A;
        /// <summary>
        /// The matrix the iteration runs on: A itself, or a row-scaled copy when ScaleRows is set.
        /// </summary>
        protected SparseMatrix<T> Am;
        protected IPreconditioner<T> P;

        public MatrixConvergence<T> Convergence { get; }

        /// <summary>
        /// Divides each row, and its right-hand side, by the row's diagonal before iterating.
        /// </summary>
        public bool ScaleRows { get; set; }

        public bool IsPreconditioner { get; set; }

        protected MatrixSolver() : this(new MatrixConvergence<T>()) { }

        protected MatrixSolver(MatrixConvergence<T> convergence)
        {
            Convergence = convergence;
        }

        public virtual SolverType SolType() => SolverType.Unknown;

        public abstract bool Prepare(SparseMatrix<T> matrix, IPreconditioner<T>? preconditioner);

        /// <summary>
        /// Solves A·x = b; true when the convergence test was met.
        /// </summary>
        public abstract bool Solve(SparseMatrix<T> A, T[] x, T[] b);

        protected static T Norm(ReadOnlySpan<T> v) => T.Sqrt(SparseMatrix<T>.DotProduct(v, v));

        /// <summary>
        /// The right-hand side matching Am: b divided row by row by A's diagonal when rows are scaled.
        /// </summary>
        protected T[] ScaledRhs(T[] b)
        {
            if (!ScaleRows) return b;
            var scaled = new T[b.Length];
            for (var i = 0; i < b.Length; i++)
            {
                var k = A.DiagonalPointers[i];
                scaled[i] = k < 0 ? b[i] : b[i] / A.Data[0][k];
            }
            return scaled;
        }
    }
}
