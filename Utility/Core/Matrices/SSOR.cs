/*
 * Holds the fields of a partial SSOR preconditioner over a sparse matrix: relaxation, tolerance
 * and iteration limit as settings, plus error values, a status and an iteration count.
 */
using System.Numerics;
using Utility.Matrices;

namespace Utility.Core.Matrices;

/// <summary>
/// Symmetric successive overrelaxation
/// </summary>
public partial class SSOR<T> : IPreconditioner<T> where T : unmanaged, IFloatingPoint<T>, IRootFunctions<T>
{
    public SparseMatrix<T> M;
    public T         Error0;
    public T         Error;
    public T[]       r;
    public bool      CheckConvergence;
    public IPreconditioner<T>.ConvergenceStatus Status;
    public T         Relaxation;
    public T         Tolerance;
    public int       MaxIterations;
    /// <summary>
    /// Read-only view of the private counter, so callers can read it but not reset it.
    /// </summary>
    public int       Iterations => _iter;

    private T[] _array;
    private int _iter;
    private int _n;
}
