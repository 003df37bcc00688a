/*
 * Stores a sparse matrix in compressed-row form. Row pointers mark each row's slice of one shared
 * column-index array, and one or more value levels reuse that structure, so level k's value for
 * stored entry j sits at Data[k][j]. Matrices are built from dense arrays (negative integers or a
 * tolerance decide which entries are kept), from other sparse matrices (a copy, or the union of
 * two patterns), or from row-pointer and column arrays; Pack can trim spare capacity afterwards.
 * Static methods handle element-wise arithmetic, matrix-vector products, residuals and scaling,
 * running serially under about 2000 rows, through SmartFor in 1000-row chunks up to about 50000
 * rows, and with a range partitioner beyond that. Diagonal and column pointers are optional lookup
 * tables built by ComputeDiagonalPointers, ComputeColumnPointers or Sort, and they must exist
 * before the methods that read them.
 */
using System.Collections.Concurrent;
using System.IO;
using System.Numerics;
using System.Runtime.CompilerServices;
using CommunityToolkit.HighPerformance;
using Utility.Extensions;
using Utility.Systems;

namespace Utility.Matrices
{
    public partial class SparseMatrix<T> : IStreamableObject where T : unmanaged, INumber<T>
    {
        #region Attributes

        /// <summary>
        /// Written and read back by StreamOut and StreamIn; none of the arithmetic here consults
        /// it.
        /// </summary>
        public bool IsUpper;
        /// <summary>
        /// Row i occupies storage positions _rowPointers[i] up to _rowPointers[i + 1] - 1, and the
        /// last element is the count of used entries, which can be smaller than the column array's
        /// length.
        /// </summary>
        private int[] _rowPointers;        // [rows + 1]
        private int[] _columnIndices;      // [nnz]
        /// <summary>
        /// Filled only by ComputeColumnPointers or Sort. When Sort builds it, element p holds the
        /// current storage position of the entry that sat at position p before sorting.
        /// </summary>
        private int[] _columnPointers;     // [nnz]
        /// <summary>
        /// Holds -1 for rows without a stored diagonal entry, and stays empty until
        /// ComputeDiagonalPointers or a copy fills it.
        /// </summary>
        private int[] _diagonalPointers;   // [rows]
        /// <summary>
        /// Every level has the same length and uses the same storage positions as _columnIndices.
        /// </summary>
        private T[][] _data;               // [levels][nnz]
        /// <summary>
        /// Set by Sort and by StreamIn. Once it is true and column pointers exist,
        /// ComputeColumnPointers refuses to rebuild them.
        /// </summary>
        private bool _hasSortedIndices;
        /// <summary>
        /// Replaced each time a large-matrix parallel loop runs with this matrix as A, and not
        /// streamed.
        /// </summary>
        private OrderablePartitioner<Tuple<int, int>> rangePartitioner;

        #endregion

        #region Properties

        /// <summary>
        /// Math.Max makes an empty pointer array report 0 rows rather than -1.
        /// </summary>
        public int RowCount => Math.Max(_rowPointers.Length, 1) - 1;

        public int[] RowPointers => _rowPointers;

        /// <summary>
        /// The last row pointer counts used entries; an empty matrix has no such element, hence the
        /// guard.
        /// </summary>
        public int NonZeroCount => _rowPointers.Length == 0 ? 0 : _rowPointers[RowCount];

        public int[] ColumnIndices => _columnIndices;

        /// <summary>
        /// Length of the column array, which may exceed NonZeroCount until Pack trims it.
        /// </summary>
        public int NonZeroCapacity => _columnIndices.Length;

        public int[] ColumnPointers => _columnPointers;

        public int[] DiagonalPointers => _diagonalPointers;

        public T[][] Data => _data;

        public int LevelCount => _data.Length;

        /// <summary>
        /// Length of level 0, taken as the length of every level; like NonZeroCapacity it can
        /// include unused trailing slots.
        /// </summary>
        public int DataCount => _data.Length != 0 ? _data[0].Length : 0;

        public bool HasSortedIndices => _hasSortedIndices;

        #endregion

        #region Constructors

        /// <summary>
        /// Every constructor calls the parameterless Initialize first so that all arrays are empty
        /// rather than null. Checks such as RowCount == 0 and DiagonalPointers.Length == 0 depend
        /// on this.
        /// </summary>
        public SparseMatrix()
        {
            Initialize();
        }

        /// <summary>
        /// Allocates zeroed row pointers, a column array of maxNonZero slots and numLevels value
        /// arrays of the same length; rows are filled in later, for example by BuildRow.
        /// </summary>
        public SparseMatrix(int numRows, int maxNonZero, int numLevels = 1)
        {
            Initialize();
            Initialize(numRows, maxNonZero, numLevels);
        }

        /// <summary>
        /// Deep copy of A's structure, diagonal pointers and every value level; column pointers are
        /// not carried over.
        /// </summary>
        public SparseMatrix(SparseMatrix<T> A)
        {
            Initialize();
            Initialize(A);
        }


        /// <summary>
        /// Builds only the union pattern of A and B, with zeroed values; nothing is added.
        /// </summary>
        public SparseMatrix(SparseMatrix<T> A, SparseMatrix<T> B)
        {
            Initialize();
            Initialize(A, B);
        }

        /// <summary>
        /// Single-level matrix; the tolerance decides which dense entries become stored entries.
        /// </summary>
        public SparseMatrix(T[,] A, T tolerance)
        {
            Initialize();
            Initialize(A, tolerance);
        }

        /// <summary>
        /// Gives a structure only: entries with C[i, j] &gt;= 0 are kept, and no value levels are
        /// allocated.
        /// </summary>
        public SparseMatrix(int[,] C)
        {
            Initialize();
            Initialize(C);
        }

        /// <summary>
        /// Pattern positions come from C and values from A; afterwards each stored column index is
        /// replaced by the matching entry of C.
        /// </summary>
        public SparseMatrix(T[,] A, int[,] B, T tolerance)
        {
            Initialize();
            Initialize(A, B, tolerance);
        }

        /// <summary>
        /// The third dimension of A becomes the level count, and all levels share one pattern.
        /// </summary>
        public SparseMatrix(T[,,] A, T tolerance)
        {
            Initialize();
            Initialize(A, tolerance);
        }

        /// <summary>
        /// ia has one more element than there are rows, and ja holds one column per entry. Because
        /// Initialize allocates first, SetStructure copies into the existing arrays. Example: ia
        /// {0,2,3} and ja {0,1,1} give two rows with entries (0,0), (0,1) and (1,1).
        /// </summary>
        public SparseMatrix(int[] ia, int[] ja, T[] a = null)
        {
            var numRows = ia.Length - 1;
            var numNonZeros = ja.Length;

            Initialize();
            Initialize(numRows, numNonZeros, 1);
            SetStructure(ia, ja);

            if (a != null) SetData(a);
        }

        #endregion

        #region Static Methods

        /// <summary>
        /// When row pointers and column arrays are identical, values are combined position by
        /// position; otherwise the row-based path runs.
        /// </summary>
        public static void AddMatrices(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, bool isParallel = false)
        {
            if (HaveSameStructure(A, B)) AddMatricesWithSameStructure(A, B, C, isParallel);
            else AddMatricesWithDifferentStructure(A, B, C, isParallel);
        }

        /// <summary>
        /// An empty C (zero rows) first receives the union pattern of A and B. Work is split over
        /// storage positions 0..DataCount-1, but the serial-or-parallel choice uses the row count:
        /// serial under 2000 rows, SmartFor in chunks of 1000 under 50000, otherwise a range
        /// partitioner.
        /// </summary>
        public static void AddMatricesWithSameStructure(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, bool isParallel = false)
        {
            if (C.RowCount == 0) C.Initialize(A, B);

            if (!isParallel || A.RowCount < 2000) AddData(A, B, C, 0, A.DataCount - 1);
            else if (A.RowCount < 50000) Parallel.SmartFor(A.DataCount,
                (start, stop) => { AddData(A, B, C, start, stop); }, 1000);
            else // use range partitioner instead of simple parallelization
            {
                // Partitioner.Create yields half-open ranges, so Item2 - 1 is passed to match the
                // inclusive stop of the serial call.
                A.rangePartitioner = Partitioner.Create(0, A.DataCount);
                System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner, (range, loopState) => { AddData(A, B, C, range.Item1, range.Item2 - 1); });
            }
        }

        /// <summary>
        /// Splits work by rows instead of storage positions, because stored entries of A, B and C
        /// do not line up when the patterns differ.
        /// </summary>
        public static void AddMatricesWithDifferentStructure(SparseMatrix<T> A, SparseMatrix<T> B,
            SparseMatrix<T> C, bool isParallel = false)
        {
            if (C.RowCount == 0) C.Initialize(A, B);

            // The serial call covers rows 0 to RowCount - 1 inclusive.
            if (!isParallel || A.RowCount < 2000) AddDataSafe(A, B, C, 0, A.RowCount - 1);
            else if (A.RowCount < 50000)
                Parallel.SmartFor(A.RowCount, (start, stop) => { AddDataSafe(A, B, C, start, stop); }, 1000);
            else // use range partitioner
            {
                A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner,
                    (range, loopState) => { AddDataSafe(A, B, C, range.Item1, range.Item2 - 1); });
            }
        }

        /// <summary>
        /// Dispatches on HaveSameStructure the same way AddMatrices does.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void SubtractMatrices(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, bool isParallel = false)
        {
            if (HaveSameStructure(A, B)) SubtractMatricesWithSameStructure(A, B, C, isParallel);
            else SubtractMatricesWithDifferentStructure(A, B, C, isParallel);
        }

        /// <summary>
        /// Unlike addition, this has no range-partitioner branch: every parallel call above 2000
        /// rows goes through SmartFor.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void SubtractMatricesWithSameStructure(SparseMatrix<T> A, SparseMatrix<T> B,
            SparseMatrix<T> C, bool isParallel = false)
        {
            if (C.RowCount == 0) C.Initialize(A, B);

            if (!isParallel || A.RowCount < 2000) SubtractData(A, B, C, 0, A.DataCount - 1);
            else Parallel.SmartFor(A.DataCount, (start, stop) => { SubtractData(A, B, C, start, stop); }, 1000);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void SubtractMatricesWithDifferentStructure(SparseMatrix<T> A, SparseMatrix<T> B,
            SparseMatrix<T> C, bool isParallel = false)
        {
            if (C.RowCount == 0) C.Initialize(A, B);

            if (!isParallel || A.RowCount < 2000) SubtractDataSafe(A, B, C, 0, A.RowCount - 1);
            else if (A.RowCount < 50000)
                Parallel.SmartFor(A.RowCount, (start, stop) => { SubtractDataSafe(A, B, C, start, stop); }, 1000);
            else // use range partitioner
            {
                A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner,
                    (range, loopState) => { SubtractDataSafe(A, B, C, range.Item1, range.Item2 - 1); });
            }
        }

        /// <summary>
        /// Chooses between the two paths below by comparing the patterns of A and B.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void DotProductMatrices(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C,
            bool isParallel = false)
        {
            if (HaveSameStructure(A, B)) DotProductMatricesWithSameStructure(A, B, C, isParallel);
            else DotProductMatricesWithDifferentStructure(A, B, C, isParallel);
        }

        /// <summary>
        /// The threshold here is &lt;= 2000 rows, so exactly 2000 rows stays serial, whereas the
        /// different-structure path parallelizes at 2000.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void DotProductMatricesWithSameStructure(SparseMatrix<T> A, SparseMatrix<T> B,
            SparseMatrix<T> C, bool isParallel = false)
        {
            if (C.RowCount == 0) C.Initialize(A, B);

            if (!isParallel || A.RowCount <= 2000) DotProductData(A, B, C, 0, A.DataCount - 1);
            else Parallel.SmartFor(A.DataCount,
                (start, stop) => { DotProductData(A, B, C, start, stop); }, 1000);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void DotProductMatricesWithDifferentStructure(SparseMatrix<T> A, SparseMatrix<T> B,
            SparseMatrix<T> C, bool isParallel = false)
        {
            if (C.RowCount == 0) C.Initialize(A, B);

            if (!isParallel || A.RowCount < 2000) DotProductDataSafe(A, B, C, 0, A.RowCount - 1);
            else if (A.RowCount < 50000)
            {
                Parallel.SmartFor(A.RowCount,
                    (start, stop) => { DotProductDataSafe(A, B, C, start, stop); }, 1000);
            }
            else // use range partitioner
            {
                A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner,
                    (range, loopState) => { DotProductDataSafe(A, B, C, range.Item1, range.Item2 - 1); });
            }
        }

        /// <summary>
        /// Runs ProductMatrixVector with z then t, then returns DotProduct of z and t, so the
        /// result depends on what that call leaves in both arrays.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static T DotMatrixProduct(SparseMatrix<T> A, T[] t, T[] z)
        {
            ProductMatrixVector(A, z, t);
            return DotProduct(z, t);
        }

        /// <summary>
        /// Covers rows start to stop inclusive, all on level lev.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ProductMatrixVectorStartStop(SparseMatrix<T> A, Span<T> x, Span<T> b, int lev, int start,
            int stop)
        {
            for (var i = start; i <= stop; i++) A.ProductRow(x, b, i, lev);
        }

        /// <summary>
        /// b needs at least one column per level; for example, a 3-level matrix with b of shape [n,
        /// 2] throws. With chunkSize 1000, the serial path covers up to 2000 rows and SmartFor up
        /// to 50000.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ProductMatrixVector(SparseMatrix<T> A, T[] x, T[,] b, bool isParallel = false)
        {
            if (b.GetLength(1) < A.LevelCount) throw new Exception("Invalid Array Size");

            var chunkSize = 1000;
            if (!isParallel || A.RowCount <= 2 * chunkSize)
                ProductMatrixVectorStartStop(A, x, b, 0, A.RowCount - 1);
            else
            {
                if (A.RowCount <= 50 * chunkSize)
                {
                    Parallel.SmartFor(A.RowCount,
                        (start, stop) => { ProductMatrixVectorStartStop(A, x, b, start, stop); }, chunkSize);
                }
                else // use range partitioner instead of simple parallelization
                {
                    A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                    System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner,
                        (range, loopState) => { ProductMatrixVectorStartStop(A, x, b, range.Item1, range.Item2 - 1); });
                }
            }
        }

        /// <summary>
        /// Handles every level of row i in one ProductRow call, since no level is passed.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static void ProductMatrixVectorStartStop(SparseMatrix<T> A, T[] x, T[,] b, int start, int stop)
        {
            for (var i = start; i <= stop; i++) A.ProductRow(x, b, i);
        }

        /// <summary>
        /// Same size check and thresholds as ProductMatrixVector, but each row goes through
        /// Product2Row.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ProductMatrix2Vector(SparseMatrix<T> A, T[] x, T[,] b, bool isParallel = false)
        {
            if (b.GetLength(1) < A.LevelCount) throw new Exception("Invalid Array Size");

            var chunkSize = 1000;
            if (!isParallel || A.RowCount <= 2 * chunkSize)
                ProductMatrix2VectorStartStop(A, x, b, 0, A.RowCount - 1);
            else
            {
                if (A.RowCount <= 50 * chunkSize)
                {
                    Parallel.SmartFor(A.RowCount,
                        (start, stop) => { ProductMatrix2VectorStartStop(A, x, b, start, stop); }, chunkSize);
                }
                else // use range partitioner instead of simple parallelization
                {
                    A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                    System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner,
                        (range, loopState) => { ProductMatrix2VectorStartStop(A, x, b, range.Item1, range.Item2 - 1); });
                }
            }
        }

        /// <summary>
        /// Inclusive row range, matching the callers' stop values.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static void ProductMatrix2VectorStartStop(SparseMatrix<T> A, T[] x, T[,] b, int start, int stop)
        {
            for (var i = start; i <= stop; i++) A.Product2Row(x, b, i);
        }

        /// <summary>
        /// Only the listed rows are processed, in the given order; a repeated index is processed
        /// again.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ProductMatrix2VectorRowIndices(SparseMatrix<T> A, T[] x, T[,] b, Span<int> rowIndices)
        {
            if (b.GetLength(1) < A.LevelCount) throw new ArgumentException("Invalid Array Size");

            var rowIndicesSpan = rowIndices;
            for (var j = 0; j < rowIndicesSpan.Length; j++)
            {
                var row = rowIndicesSpan[j];
                A.Product2Row(x, b, row);
            }
        }

        /// <summary>
        /// Each listed row goes to ProductMatrixVectorRow together with both A and B.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ProductMatrixVectorRowIndices(SparseMatrix<T> A, SparseMatrix<T> B, T[] x, T[,] b,
            Span<int> rowIndices)
        {
            if (b.GetLength(1) < A.LevelCount) throw new ArgumentException("Invalid Array Size");

            var rowIndicesSpan = rowIndices;
            for (var j = 0; j < rowIndicesSpan.Length; j++)
            {
                var row = rowIndicesSpan[j];
                ProductMatrixVectorRow(A, B, x, b, row);
            }
        }

        /// <summary>
        /// Defaults to parallel, unlike the instance method MultiplyByScalar, which defaults to
        /// serial.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void MultiplyMatrixByScalar(SparseMatrix<T> A, T x, int lev = 0, bool isParallel = true)
        {
            if (!isParallel || A.RowCount <= 2000) MultiplyStartStop(A, x, lev, 0, A.RowCount - 1);
            else if (A.RowCount < 50000)
                Parallel.SmartFor(A.RowCount, (start, stop) => { MultiplyStartStop(A, x, lev, start, stop); }, 1000);
            else // use range partitioner instead of simple parallelization
            {
                A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner,
                    (range, loopState) => { MultiplyStartStop(A, x, lev, range.Item1, range.Item2 - 1); });
            }
        }

        /// <summary>
        /// Touches only level lev, rows start to stop inclusive.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static void MultiplyStartStop(SparseMatrix<T> A, T x, int lev, int start, int stop)
        {
            for (var i = start; i <= stop; i++) MultiplyMatrixRowbyScalar(A, x, i, lev);
        }

        /// <summary>
        /// Row i is handled with x[i] on level lev, so x needs one value per row.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void MultiplyMatrixDiagonalbyVector(SparseMatrix<T> A, T[] x, int lev = 0, bool isParallel = true)
        {
            // Make sure diagonal pointers are computed
            if (A.DiagonalPointers.Length == 0) A.ComputeDiagonalPointers();

            if (!isParallel || A.RowCount <= 2000) MultiplyDiagonalStartStop(A, x, lev, 0, A.RowCount - 1);
            else if (A.RowCount <= 50000)
                Parallel.SmartFor(A.RowCount,
                    (start, stop) => { MultiplyDiagonalStartStop(A, x, lev, start, stop); }, 1000);
            else // use range partitioner instead of simple parallelization
            {
                A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner,
                    (range, loopState) => { MultiplyDiagonalStartStop(A, x, lev, range.Item1, range.Item2 - 1); });
            }
        }

        /// <summary>
        /// Passes the single element x[i] rather than the whole vector.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        private static void MultiplyDiagonalStartStop(SparseMatrix<T> A, T[] x, int lev, int start, int stop)
        {
            for (var i = start; i <= stop; i++) MultiplyMatrixRowDiagonal(A, x[i], i, lev);
        }

        /// <summary>
        /// Negative entries mark absent positions, while zero and positive ones count. Example:
        /// {{0,-1},{-1,5}} gives 2.
        /// </summary>
        public static int GetNumberNonZeroValues(int[,] C)
        {
            var numRows = C.GetLength(0);
            var numColumns = C.GetLength(1);
            var numMaxNonzero = 0;

            for (var i = 0; i < numRows; i++)
                for (var j = 0; j < numColumns; j++)
                    if (C[i, j] >= 0)
                        numMaxNonzero++;

            return numMaxNonzero;
        }

        /// <summary>
        /// The size check covers row count, data length and level count. The arrays are then
        /// compared whole, so a difference in unused trailing capacity also counts as a different
        /// structure.
        /// </summary>
        public static bool HaveSameStructure(SparseMatrix<T> A, SparseMatrix<T> B)
        {
            if (!HaveSameSize(A, B)) return false;

            // check if row pointers are equal
            if (!A.RowPointers.SequenceEqual(B.RowPointers)) return false;

            // check if column indices are equal
            if (!A.ColumnIndices.SequenceEqual(B.ColumnIndices)) return false;

            return true;
        }

        /// <summary>
        /// Compares lengths only, not patterns.
        /// </summary>
        public static bool HaveSameSize(SparseMatrix<T> A, SparseMatrix<T> B)
            => A.RowCount == B.RowCount && A.DataCount == B.DataCount && A.LevelCount == B.LevelCount;

        /// <summary>
        /// Same thresholds as ProductMatrixVector: serial up to 2000 rows, SmartFor up to 50000,
        /// and a range partitioner above that.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ResidualsLinearSystem(SparseMatrix<T> A, T[] x, T[] b, T[] r, int lev = 0,
            bool isParallel = false)
        {
            var chunkSize = 1000;
            if (!isParallel || A.RowCount <= 2 * chunkSize)
                ResidualsLinearSystemStartStop(A, x, b, r, lev, 0, A.RowCount - 1);
            else
            {
                if (A.RowCount <= 50 * chunkSize)
                {
                    Parallel.SmartFor(A.RowCount,
                        (start, stop) => { ResidualsLinearSystemStartStop(A, x, b, r, lev, start, stop); }, chunkSize);
                }
                else // use range partitioner instead of simple parallelization
                {
                    A.rangePartitioner = Partitioner.Create(0, A.RowCount);
                    System.Threading.Tasks.Parallel.ForEach(A.rangePartitioner, (range, loopState) =>
                    {
                        ResidualsLinearSystemStartStop(A, x, b, r, lev, range.Item1, range.Item2 - 1);
                    });
                }
            }
        }

        /// <summary>
        /// Each row i in the inclusive range goes to ResidualsLinearSystemRow on level lev.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public static void ResidualsLinearSystemStartStop(SparseMatrix<T> A, T[] x, T[] b, T[] r, int lev, int start,
            int stop)
        {
            for (var i = start; i <= stop; i++) ResidualsLinearSystemRow(A, x, b, r, i, lev);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Resets to an empty matrix and leaves IsUpper unchanged.
        /// </summary>
        public void Initialize()
        {
            _columnIndices = Array.Empty<int>();
            _columnPointers = Array.Empty<int>();
            _rowPointers = Array.Empty<int>();
            _diagonalPointers = Array.Empty<int>();
            _data = Array.Empty<T[]>();
            _hasSortedIndices = false;
        }

        /// <summary>
        /// A new int array is already zero-filled; only the first pointer is set explicitly.
        /// </summary>
        public void Initialize(int numRows, int maxNonZero, int numLevels = 1)
        {
            AllocateStructure(numRows, maxNonZero);
            _rowPointers[0] = 0; // first value is always zero (no non-zero elements in the row)
            AllocateData(maxNonZero, numLevels);
        }

        /// <summary>
        /// Sizes the structure by A.DataCount rather than A.NonZeroCount, so any spare capacity in
        /// A carries over.
        /// </summary>
        public void Initialize(SparseMatrix<T> A)
        {
            var dataCount = A.DataCount;
            var numRows = A.RowCount;
            var numLevels = A.LevelCount;

            AllocateStructure(numRows, dataCount);
            CopyStructureFromSparse(A);
            AllocateData(dataCount, numLevels);
            CopyDataFromSparse(A);
        }

        /// <summary>
        /// A capacity of A.DataCount + B.DataCount covers the case where no column is shared. Pack
        /// then trims to the union size, and only after that are the zeroed value levels allocated
        /// at that size.
        /// </summary>
        public void Initialize(SparseMatrix<T> A, SparseMatrix<T> B)
        {
            if (A.RowCount != B.RowCount) throw new ArgumentException("Matrices must have same number of rows");

            if (A.LevelCount != B.LevelCount) throw new ArgumentException("Matrices must have same number of dimensions");

            var maxNonZero = A.DataCount + B.DataCount;
            var numRows = A.RowCount;
            var numLevels = A.LevelCount;

            AllocateStructure(numRows, maxNonZero);
            CombineStructures(A, B);
            Pack(); // remove empty entries

            // Pack only trims levels that already exist, and at this point there are none, so
            // allocation has to come after it.
            AllocateData(NonZeroCapacity, numLevels);
        }

        /// <summary>
        /// No value levels are allocated here, so DataCount stays 0.
        /// </summary>
        public void Initialize(int[,] C)
        {
            var maxNonZero = GetNumberNonZeroValues(C);
            var numRows = C.GetLength(0);
            AllocateStructure(numRows, maxNonZero);
            CopyStructureFromDense(C);
        }

        /// <summary>
        /// Produces one level, sized to the count of entries that pass the tolerance.
        /// </summary>
        public void Initialize(T[,] A, T tolerance)
        {
            var maxNonZero = GetNumberNonZeroValues(A, tolerance);
            var numRows = A.GetLength(0);
            AllocateStructure(numRows, maxNonZero);
            CopyStructureFromDense(A, tolerance);
            AllocateData(maxNonZero);
            CopyDataFromDense(A);
        }

        /// <summary>
        /// The entry count comes from C, so C sets the capacity even though A also helps shape the
        /// pattern.
        /// </summary>
        public void Initialize(T[,] A, int[,] C, T tolerance)
        {
            var maxNonZero = GetNumberNonZeroValues(C);
            var numRows = A.GetLength(0);

            AllocateStructure(numRows, maxNonZero);
            CopyStructureFromDense(A, C, tolerance);
            AllocateData(maxNonZero);
            // Values must be copied while _columnIndices still holds real column numbers;
            // CopyIndicesFromDense overwrites them afterwards with entries of C.
            CopyDataFromDense(A);
            CopyIndicesFromDense(C);
        }

        /// <summary>
        /// Levels come from A's third dimension, and one pattern serves them all.
        /// </summary>
        public void Initialize(T[,,] A, T tolerance)
        {
            var maxNonZero = GetNumberNonZeroValues(A, tolerance);
            var numRows = A.GetLength(0);
            var numLevels = A.GetLength(2);

            AllocateStructure(numRows, maxNonZero);
            CopyStructureFromDense(A, tolerance);
            AllocateData(maxNonZero, numLevels);
            CopyDataFromDense(A);
        }

        /// <summary>
        /// The write order must match StreamIn exactly: two flags, four int buffers, then the
        /// jagged value levels.
        /// </summary>
        public void StreamOut(BinaryWriter bw)
        {
            bw.Write(IsUpper);
            bw.Write(_hasSortedIndices);

            bw.WriteBuffer(_rowPointers.AsMemory());
            bw.WriteBuffer(_columnIndices.AsMemory());
            bw.WriteBuffer(_columnPointers.AsMemory());
            bw.WriteBuffer(_diagonalPointers.AsMemory());
            bw.WriteJagged(_data);
        }

        /// <summary>
        /// Replaces every array wholesale; rangePartitioner is not restored.
        /// </summary>
        public void StreamIn(BinaryReader br)
        {
            IsUpper = br.ReadBoolean();
            _hasSortedIndices = br.ReadBoolean();

            _rowPointers = br.ReadBuffer<int>();
            _columnIndices = br.ReadBuffer<int>();
            _columnPointers = br.ReadBuffer<int>();
            _diagonalPointers = br.ReadBuffer<int>();
            _data = br.ReadJagged<T>();
        }

        /// <summary>
        /// Clears column and diagonal pointers, because any old ones would index the old layout.
        /// </summary>
        public void AllocateStructure(int numRows, int maxNonZero)
        {
            AllocateRowPointers(numRows);
            AllocateColumnIndices(maxNonZero);
            _columnPointers = Array.Empty<int>();
            _diagonalPointers = Array.Empty<int>();
        }

        /// <summary>
        /// numRows + 1 slots, so the final slot can hold the entry count.
        /// </summary>
        public void AllocateRowPointers(int numRows)
        {
            _rowPointers = new int[numRows + 1];
        }

        private void AllocateColumnIndices(int maxNonZero)
        {
            _columnIndices = new int[maxNonZero];
        }

        /// <summary>
        /// Each level gets its own zeroed array of the same length.
        /// </summary>
        private void AllocateData(int maxNonZero, int numLevels = 1)
        {
            _data = new T[numLevels][];
            for (var i = 0; i < numLevels; i++) _data[i] = new T[maxNonZero];
        }

        /// <summary>
        /// Allocates only when this matrix has no rows; otherwise the existing arrays must already
        /// be large enough. Only A's NonZeroCount used column entries are copied.
        /// </summary>
        public void CopyStructureFromSparse(SparseMatrix<T> A)
        {
            if (RowCount == 0) AllocateStructure(A.RowCount, A.NonZeroCapacity);

            // Copy from existing structure
            for (var i = 0; i <= A.RowCount; i++) _rowPointers[i] = A.RowPointers[i];
            for (var i = 0; i < A.NonZeroCount; i++) _columnIndices[i] = A.ColumnIndices[i];

            // Copy diagonal pointers if they exist
            if (A.DiagonalPointers.Length > 0)
            {
                // A fresh array, so later changes to A's diagonal pointers do not reach this copy.
                _diagonalPointers = new int[A.RowCount];
                for (var i = 0; i < A.RowCount; i++) _diagonalPointers[i] = A.DiagonalPointers[i];
            }
        }

        /// <summary>
        /// Row pointers are copied first because the column loop's bound, NonZeroCount, reads the
        /// just-copied last row pointer.
        /// </summary>
        public void SetStructure(int[] rowPointers, int[] columnIndices)
        {
            if (RowCount == 0) AllocateStructure(rowPointers.Length - 1, columnIndices.Length);

            // Copy from existing structure
            for (var i = 0; i <= RowCount; i++) _rowPointers[i] = rowPointers[i];
            for (var i = 0; i < NonZeroCount; i++) _columnIndices[i] = columnIndices[i];
        }

        /// <summary>
        /// Uses A's level and slot counts, so this matrix needs at least as many of each.
        /// </summary>
        public void CopyDataFromSparse(SparseMatrix<T> A)
        {
            for (var j = 0; j < A.LevelCount; j++)
                for (var i = 0; i < A.DataCount; i++)
                    _data[j][i] = A.Data[j][i];
        }

        /// <summary>
        /// Example: C = {{3,-1},{-1,0}} gives row pointers {0,1,2} and column indices {0,1}; only
        /// non-negative markers become entries.
        /// </summary>
        public void CopyStructureFromDense(int[,] C)
        {
            var numRows = C.GetLength(0);
            var numColumns = C.GetLength(1);
            var counter = 0;
            _rowPointers[0] = counter;

            for (var i = 0; i < numRows; i++)
            {
                for (var j = 0; j < numColumns; j++)
                {
                    if (C[i, j] < 0) continue;
                    _columnIndices[counter] = j;
                    counter++;
                }

                _rowPointers[i + 1] = counter;
            }
        }

        /// <summary>
        /// Each value is placed by searching its row for column j, on level 0.
        /// </summary>
        private void CopyDataFromDense(T[,] A)
        {
            for (var i = 0; i < RowCount; i++)
            {
                int j;

                for (var k = _rowPointers[i]; k < _rowPointers[i + 1]; k++)
                {
                    j = _columnIndices[k];
                    SetDataRowColumn(i, j, A[i, j]);
                }
            }
        }

        /// <summary>
        /// Same walk as the two-dimensional version, repeated for each level k.
        /// </summary>
        private void CopyDataFromDense(T[,,] A)
        {
            int j, k, levelCount = LevelCount;

            for (var i = 0; i < RowCount; i++)
                for (var l = _rowPointers[i]; l < _rowPointers[i + 1]; l++)
                {
                    j = _columnIndices[l];
                    for (k = 0; k < levelCount; k++)
                        SetDataRowColumn(i, j, k, A[i, j, k]);
                }
        }

        /// <summary>
        /// Replaces each stored column number j with C[i, j], so any later column lookup sees these
        /// numbers.
        /// </summary>
        private void CopyIndicesFromDense(int[,] C)
        {
            for (var i = 0; i < RowCount; i++)
            {
                int j;
                for (var k = _rowPointers[i]; k < _rowPointers[i + 1]; k++)
                {
                    j = _columnIndices[k];
                    _columnIndices[k] = C[i, j];
                }
            }
        }

        /// <summary>
        /// Each row lists A's columns first, in A's order, then the B columns that A's row lacks.
        /// Example: an A row {0,2} and a B row {2,3} give {0,2,3}. The result is not sorted.
        /// </summary>
        private void CombineStructures(SparseMatrix<T> A, SparseMatrix<T> B)
        {
            int i, j, idxB;
            var counter = 0;
            _rowPointers[0] = counter;
            bool flag; // a flag checking if the value of a row of B exists in the corresponding row of A

            for (i = 0; i < RowCount; i++)
            {
                for (j = A.RowPointers[i]; j < A.RowPointers[i + 1]; j++)
                {
                    _columnIndices[counter] = A.ColumnIndices[j];
                    counter++;
                }

                for (j = B.RowPointers[i]; j < B.RowPointers[i + 1]; j++)
                {
                    idxB = B.ColumnIndices[j];
                    flag = A.CheckIndexRowColumn(i, idxB);
                    if (flag) continue;

                    _columnIndices[counter] = idxB;
                    counter++;
                }

                _rowPointers[i + 1] = counter;
            }
        }

        /// <summary>
        /// Returns early when the array already has one slot per row. Each row is scanned linearly,
        /// and the first entry whose column equals the row index wins.
        /// </summary>
        public void ComputeDiagonalPointers()
        {
            if (_diagonalPointers.Length == RowCount) return;

            _diagonalPointers = new int[RowCount];
            for (var i = 0; i < RowCount; i++)
            {
                _diagonalPointers[i] = -1;
                for (var j = _rowPointers[i]; j < _rowPointers[i + 1]; j++)
                    if (_columnIndices[j] == i)
                    {
                        _diagonalPointers[i] = j;
                        break;
                    }
            }
        }

        /// <summary>
        /// Fills each used position p with p, so the k-th entry of a row maps to its own position;
        /// unused trailing slots stay 0. After a Sort that mapping would no longer follow insertion
        /// order, hence the guard.
        /// </summary>
        public void ComputeColumnPointers()
        {
            if (_hasSortedIndices && _columnPointers.Length > 0)
                throw new ArgumentException("Cannot compute column pointers after matrix has been sorted");

            _columnPointers = new int[NonZeroCapacity];
            for (var i = 0; i < RowCount; i++)
            for (var j = _rowPointers[i]; j < _rowPointers[i + 1]; j++)
                _columnPointers[j] = j;
        }

        /// <summary>
        /// Passes the level and the parallel flag through to ProductMatrixVector.
        /// </summary>
        public void Product(Memory<T> x, Memory<T> b, int lev = 0, bool isParallel = false)
        {
            ProductMatrixVector(this, x, b, lev, isParallel);
        }

        /// <summary>
        /// Writes every level of the product into the columns of b.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void Product(T[] x, T[,] b, bool isParallel = false)
        {
            ProductMatrixVector(this, x, b, isParallel);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void ProductRowStartStop(T[] x, T[,] b, int start, int stop)
        {
            for (var i = start; i <= stop; i++) ProductRow(x, b, i);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void ProductRowStartStop(T[] x, T[] b, int start, int stop)
        {
            for (var i = start; i <= stop; i++) ProductRow(x, b, i, 0);
        }

        /// <summary>
        /// Runs serially, handling rows in the order given.
        /// </summary>
        public void ProductRows(T[] x, T[,] b, Span<int> rowIndices)
        {
            var rowIndicesSpan = rowIndices;
            for (var j = 0; j < rowIndicesSpan.Length; j++)
            {
                var row = rowIndicesSpan[j];
                ProductRow(x, b, row);
            }
        }

        public void Product2(T[] x, T[,] b, bool isParallel = false)
        {
            ProductMatrix2Vector(this, x, b, isParallel);
        }

        public void Product2Rows(T[] x, T[,] b, Span<int> rowIndices)
        {
            var rowIndicesSpan = rowIndices;
            for (var j = 0; j < rowIndicesSpan.Length; j++)
            {
                var row = rowIndicesSpan[j];
                Product2Row(x, b, row);
            }
        }

        /// <summary>
        /// Always runs serially, since the parallel flag is not forwarded.
        /// </summary>
        public void Residuals(T[] x, T[] b, T[] r, int lev = 0)
        {
            ResidualsLinearSystem(this, x, b, r, lev);
        }

        /// <summary>
        /// Defaults to serial, unlike the static method it calls.
        /// </summary>
        public void MultiplyByScalar(T x, int lev = 0, bool isParallel = false)
        {
            MultiplyMatrixByScalar(this, x, lev, isParallel);
        }

        /// <summary>
        /// Rows are scaled using x[row] on one level.
        /// </summary>
        public void MultiplyDiagonalByVector(T[] x, int lev = 0, bool isParallel = false)
        {
            MultiplyMatrixDiagonalbyVector(this, x, lev, isParallel);
        }

        /// <summary>
        /// Nothing changes when count equals capacity. Otherwise the column array and each value
        /// level are cut to NonZeroCount, keeping the leading entries. Example: capacity 10 with
        /// row pointers ending at 7 leaves arrays of length 7.
        /// </summary>
        public void Pack()
        {
            var nonZeroCount = NonZeroCount;
            var nonZeroCapacity = NonZeroCapacity;

            if (nonZeroCount == nonZeroCapacity) return; // matrix is already packed, no need
            var newColumnIndices = new int[nonZeroCount];
            Array.Copy(_columnIndices, 0, newColumnIndices, 0, nonZeroCount);
            AllocateColumnIndices(nonZeroCount);
            Array.Copy(newColumnIndices, 0, _columnIndices, 0, nonZeroCount);

            // data
            if (DataCount <= 0) return;

            {
                // Reached only when value levels exist; each is replaced by a shorter copy.
                var numLevels = LevelCount;

                for (var i = 0; i < numLevels; i++)
                {
                    T[] newData = new T[nonZeroCount];
                    Array.Copy(_data[i], 0, newData, 0, nonZeroCount);
                    _data[i] = newData;
                }
            }
        }

        public void Filter(T tol)
        {
        }

        public void PermuteRows()
        {
        }

        public void PermuteColumns()
        {
        }

        public void PermuteRowsColumns(T tol)
        {
        }

        public void Transpose()
        {
        }

        /// <summary>
        /// If the column is not stored, the lookup returns -1, which indexes out of range here;
        /// writes go to level 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetDataRowColumn(int row, int col, T value)
        {
            var idx = GetIndexRowColumn(row, col);
            _data[0][idx] = value;
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetDataRowColumn(int row, int col, int lev, T value)
        {
            var idx = GetIndexRowColumn(row, col);
            _data[lev][idx] = value;
        }

        /// <summary>
        /// cols and values are paired by index, and each column is searched for separately.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetDataRow(int row, int[] cols, int lev, T[] values)
        {
            for (var i = 0; i < cols.Length; i++)
            {
                var idx = GetIndexRowColumn(row, cols[i]);
                _data[lev][idx] = values[i];
            }
        }

        /// <summary>
        /// Level 0 shortcut for the overload below.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetDataRowColumnIndex(int row, int columnIndex, T value)
        {
            SetDataRowColumnIndex(row, columnIndex, 0, value);
        }

        /// <summary>
        /// Needs column pointers from ComputeColumnPointers or Sort. columnIndex counts entries
        /// within the row, not matrix columns.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void SetDataRowColumnIndex(int row, int columnIndex, int lev, T value)
        {
            var idx = GetIndexRowColumnIndex(row, columnIndex);
            _data[lev][idx] = value;
        }

        /// <summary>
        /// Forwards to the overload that takes a leading int argument, passing 0.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void BuildRow(int row, int[] columns, T[] values, T tolerance, int length = 0)
        {
            BuildRow(0, row, columns, values, tolerance, length);
        }

        /// <summary>
        /// Writing starts at _rowPointers[row], which must already be set, so rows are built in
        /// ascending order from row 0; negative columns are skipped. Example: start 5 with columns
        /// {4,-1,2} and length 3 writes 4 and 2 and sets the next pointer to 7.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void BuildRow(int row, int[] columns, int length)
        {
            // populate data
            var count = _rowPointers[row];
            for (var counter = 0; counter < length; counter++)
            {
                // add values and indices
                if (columns[counter] < 0) continue;
                _columnIndices[count] = columns[counter];
                count++;
            }

            _rowPointers[row + 1] = count;
        }

        /// <summary>
        /// Sorts column indices within each row and moves every level's values the same way.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void Sort(bool skipColumnPointers = false)
        {
            // temp is indexed by absolute storage position, so one buffer serves every row.
            var temp = new T[DataCount];
            var map = new int[NonZeroCapacity];

            void SortRow(int row)
            {
                var rs = _rowPointers[row];
                var re = _rowPointers[row + 1] - 1;
                var l = _rowPointers[row + 1] - rs;

                // Array.Sort carries map along with the keys, so afterwards map[p] is the old
                // position of the entry now at p. Example: a row at positions 5..6 with columns
                // {3,1} becomes {1,3}, with map[5]=6 and map[6]=5.
                Array.Sort(_columnIndices, map, rs, l);
                for (var j = 0; j < LevelCount; j++)
                {
                    // Values are copied out before being gathered from their old positions, so
                    // writes inside the row do not overwrite a source still needed.
                    for (var i = rs; i <= re; i++) temp[i] = _data[j][i];
                    for (var i = rs; i <= re; i++) _data[j][i] = temp[map[i]];
                }
            }

            // map starts as the identity over the whole capacity, so positions outside any row
            // keep mapping to themselves.
            for (var i = 0; i < NonZeroCapacity; i++) map[i] = i;
            for (var row = 0; row < RowCount; row++) SortRow(row);

            // Built only when no column pointers exist yet. Inverting map gives each old position
            // its entry's new position, which GetIndexRowColumnIndex uses to find an entry by its
            // pre-sort order.
            if (!skipColumnPointers && _columnPointers.Length == 0)
            {
                _columnPointers = new int[NonZeroCapacity];
                for (var i = 0; i < NonZeroCapacity; i++) _columnPointers[map[i]] = i;
            }

            _hasSortedIndices = true;
        }

        /// <summary>
        /// Requires diagonal pointers; nothing checks for them here.
        /// </summary>
        public void SetDataDiagonal(int row, T value, int lev = 0)
        {
            var idx = _diagonalPointers[row];
            _data[lev][idx] = value;
        }

        /// <summary>
        /// Copies NonZeroCount values, so values must have at least that many.
        /// </summary>
        public void SetData(T[] values, int lev = 0)
        {
            for (var i = 0; i < NonZeroCount; i++) _data[lev][i] = values[i];
        }

        /// <summary>
        /// Level 0 only; idx is a storage position, not a column.
        /// </summary>
        public void SetDataIndex(int idx, T value)
        {
            _data[0][idx] = value;
        }

        public void SetDataIndex(int idx, int lev, T value)
        {
            _data[lev][idx] = value;
        }

        /// <summary>
        /// Same as the overload below, but with the level before the value.
        /// </summary>
        public void SetDataDiagonalRow(int row, int lev, T value)
        {
            var idx = _diagonalPointers[row];
            _data[lev][idx] = value;
        }

        public void SetDataDiagonalRow(int row, T value, int lev = 0)
        {
            var idx = _diagonalPointers[row];
            _data[lev][idx] = value;
        }

        /// <summary>
        /// Computes diagonal pointers when none exist, then applies values[i] to row i.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public void AddDataDiagonal(T[] values, int lev = 0)
        {
            if (_diagonalPointers.Length == 0) ComputeDiagonalPointers();
            for (var i = 0; i < RowCount; i++) AddDataDiagonalRow(i, values[i], lev);
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public T GetDataRowColumn(int row, int col, int lev = 0)
        {
            var idx = GetIndexRowColumn(row, col);
            return _data[lev][idx];
        }

        /// <summary>
        /// Returns missingValue instead of failing when the entry is not stored; reads level 0
        /// only.
        /// </summary>
        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public T GetDataRowColumn(int row, int col, T missingValue)
        {
            var idx = GetIndexRowColumn(row, col);
            if (idx < 0) return missingValue;
            return _data[0][idx];
        }

        [MethodImpl(MethodImplOptions.AggressiveInlining)]
        public T GetDataRowColumnIndex(int row, int colIndex, int lev = 0)
        {
            var idx = GetIndexRowColumnIndex(row, colIndex);
            return _data[lev][idx];
        }

        /// <summary>
        /// Reads level 0 and depends on diagonal pointers being present.
        /// </summary>
        public T GetDataDiagonalRow(int row)
        {
            var idx = _diagonalPointers[row];
            return _data[0][idx];
        }

        /// <summary>
        /// Linear scan of the row, so cost grows with row length; returns the first match, or -1.
        /// </summary>
        public int GetIndexRowColumn(int row, int col)
        {
            for (var j = _rowPointers[row]; j < _rowPointers[row + 1]; j++)
                if (_columnIndices[j] == col)
                    return j;

            return -1;
        }

        /// <summary>
        /// Does not check the row length: a columnIndex past the row's end reads the next row's
        /// column pointer.
        /// </summary>
        public int GetIndexRowColumnIndex(int row, int columnIndex)
        {
            return _columnPointers[_rowPointers[row] + columnIndex];
        }

        /// <summary>
        /// Same scan as GetIndexRowColumn, reporting only presence; CombineStructures relies on it.
        /// </summary>
        public bool CheckIndexRowColumn(int row, int col)
        {
            for (var j = _rowPointers[row]; j < _rowPointers[row + 1]; j++)
                if (_columnIndices[j] == col)
                    return true;

            return false;
        }

        /// <summary>
        /// A span over the row's slice of the shared array, so writes through it change the matrix.
        /// </summary>
        public Span<int> GetColumnIndices(int row)
        {
            var startPtr = _rowPointers[row];
            var length = _rowPointers[row + 1] - startPtr;
            return _columnIndices.AsSpan(startPtr, length);
        }

        /// <summary>
        /// Covers one row of level lev, and writes through it change the stored values.
        /// </summary>
        public Span<T> GetRowDataAsSpan(int row, int lev = 0)
        {
            var startPtr = _rowPointers[row];
            var length = _rowPointers[row + 1] - startPtr;
            return _data[lev].AsSpan(startPtr, length);
        }

        /// <summary>
        /// Leaves out unused capacity past NonZeroCount.
        /// </summary>
        public Span<T> GetDataAsSpan(int lev = 0)
        {
            return _data[lev].AsSpan(0, NonZeroCount);
        }

        /// <summary>
        /// pos tracks the widest distance below the diagonal and neg the widest above it. Example:
        /// entries (0,0), (2,0) and (0,1) give pos 2 and neg 1, so the result is 4. A matrix with
        /// no entries returns 1.
        /// </summary>
        public int Bandwidth()
        {
            int j, colIdx;
            var neg = 0;
            var pos = 0;

            for (var i = 0; i < RowCount; i++)
                for (j = _rowPointers[i]; j < _rowPointers[i + 1]; j++)
                {
                    colIdx = _columnIndices[j];
                    pos = Math.Max(pos, i - colIdx);
                    neg = Math.Max(neg, colIdx - i);
                }

            return pos + 1 + neg;
        }

        /// <summary>
        /// Checks that for every stored (i, col) the entry (col, i) is also stored; values are
        /// ignored. Column numbers must be valid row indices, as in a square matrix.
        /// </summary>
        public bool IsStructureSymmetric()
        {
            for (var i = 0; i < RowCount; i++)
                for (var j = _rowPointers[i]; j < _rowPointers[i + 1]; j++)
                {
                    var col = _columnIndices[j];
                    if (GetIndexRowColumn(col, i) >= 0) continue;

                    return false;
                }

            return true;
        }

        #endregion
    }
}
