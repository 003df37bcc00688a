using System.Numerics;

namespace Utility.Matrices
{
    // The per-row and per-entry work that the public operations of SparseMatrix split over threads.
    // Entry-wise operations ("Data") take an inclusive range of data indices; the "Safe" forms take
    // an inclusive range of rows and match entries by column, a column missing from a matrix
    // counting as zero.
    public partial class SparseMatrix<T>
    {
        private static void AddData(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int start, int stop)
            => CombineData(A, B, C, start, stop, (a, b) => a + b);

        private static void SubtractData(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int start, int stop)
            => CombineData(A, B, C, start, stop, (a, b) => a - b);

        private static void DotProductData(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int start, int stop)
            => CombineData(A, B, C, start, stop, (a, b) => a * b);

        private static void AddDataSafe(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int startRow, int stopRow)
            => CombineDataSafe(A, B, C, startRow, stopRow, (a, b) => a + b);

        private static void SubtractDataSafe(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int startRow, int stopRow)
            => CombineDataSafe(A, B, C, startRow, stopRow, (a, b) => a - b);

        private static void DotProductDataSafe(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int startRow, int stopRow)
            => CombineDataSafe(A, B, C, startRow, stopRow, (a, b) => a * b);

        private static void CombineData(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int start, int stop, Func<T, T, T> op)
        {
            for (var lev = 0; lev < C.LevelCount; lev++)
                for (var k = start; k <= stop; k++)
                    C._data[lev][k] = op(A._data[lev][k], B._data[lev][k]);
        }

        private static void CombineDataSafe(SparseMatrix<T> A, SparseMatrix<T> B, SparseMatrix<T> C, int startRow, int stopRow, Func<T, T, T> op)
        {
            for (var i = startRow; i <= stopRow; i++)
                for (var k = C._rowPointers[i]; k < C._rowPointers[i + 1]; k++)
                {
                    var col = C._columnIndices[k];
                    int ia = A.GetIndexRowColumn(i, col), ib = B.GetIndexRowColumn(i, col);
                    for (var lev = 0; lev < C.LevelCount; lev++)
                        C._data[lev][k] = op(ia < 0 ? T.Zero : A._data[lev][ia], ib < 0 ? T.Zero : B._data[lev][ib]);
                }
        }

        public static T DotProduct(ReadOnlySpan<T> a, ReadOnlySpan<T> b)
        {
            var sum = T.Zero;
            for (var i = 0; i < a.Length; i++) sum += a[i] * b[i];
            return sum;
        }

        /// <summary>
        /// b = A·x on level <paramref name="lev"/>.
        /// </summary>
        public static void ProductMatrixVector(SparseMatrix<T> A, Memory<T> x, Memory<T> b, int lev = 0, bool isParallel = false)
        {
            if (!isParallel || A.RowCount <= 2000)
                ProductMatrixVectorStartStop(A, x.Span, b.Span, lev, 0, A.RowCount - 1);
            else
                Parallel.SmartFor(A.RowCount, (start, stop) => ProductMatrixVectorStartStop(A, x.Span, b.Span, lev, start, stop), 1000);
        }

        /// <summary>
        /// b[row] = (A·x)[row] on one level.
        /// </summary>
        public void ProductRow(Span<T> x, Span<T> b, int row, int lev)
        {
            var sum = T.Zero;
            var data = _data[lev];
            for (var k = _rowPointers[row]; k < _rowPointers[row + 1]; k++) sum += data[k] * x[_columnIndices[k]];
            b[row] = sum;
        }

        /// <summary>
        /// b[row, lev] = (A·x)[row] for every level.
        /// </summary>
        public void ProductRow(T[] x, T[,] b, int row)
        {
            for (var lev = 0; lev < LevelCount; lev++)
            {
                var sum = T.Zero;
                var data = _data[lev];
                for (var k = _rowPointers[row]; k < _rowPointers[row + 1]; k++) sum += data[k] * x[_columnIndices[k]];
                b[row, lev] = sum;
            }
        }

        /// <summary>
        /// The row of the product with the entry-wise square of the matrix: b[row, lev] = Σ a² x.
        /// </summary>
        public void Product2Row(T[] x, T[,] b, int row) => ProductMatrixVectorRow(this, this, x, b, row);

        /// <summary>
        /// The row of the product with the entry-wise product of A and B, whose structures must match:
        /// b[row, lev] = Σ a·b·x.
        /// </summary>
        public static void ProductMatrixVectorRow(SparseMatrix<T> A, SparseMatrix<T> B, T[] x, T[,] b, int row)
        {
            for (var lev = 0; lev < A.LevelCount; lev++)
            {
                var sum = T.Zero;
                for (var k = A._rowPointers[row]; k < A._rowPointers[row + 1]; k++)
                    sum += A._data[lev][k] * B._data[lev][k] * x[A._columnIndices[k]];
                b[row, lev] = sum;
            }
        }

        public static void MultiplyMatrixRowbyScalar(SparseMatrix<T> A, T x, int row, int lev)
        {
            for (var k = A._rowPointers[row]; k < A._rowPointers[row + 1]; k++) A._data[lev][k] *= x;
        }

        public static void MultiplyMatrixRowDiagonal(SparseMatrix<T> A, T x, int row, int lev)
        {
            var k = A._diagonalPointers[row];
            if (k >= 0) A._data[lev][k] *= x;
        }

        /// <summary>
        /// r[row] = b[row] - (A·x)[row].
        /// </summary>
        public static void ResidualsLinearSystemRow(SparseMatrix<T> A, T[] x, T[] b, T[] r, int row, int lev)
        {
            var sum = T.Zero;
            for (var k = A._rowPointers[row]; k < A._rowPointers[row + 1]; k++) sum += A._data[lev][k] * x[A._columnIndices[k]];
            r[row] = b[row] - sum;
        }

        public void AddDataDiagonalRow(int row, T value, int lev = 0)
        {
            var k = _diagonalPointers[row];
            _data[lev][k] += value;
        }

        /// <summary>
        /// Multiplies every row by its diagonal value raised to <paramref name="power"/>; -1 divides
        /// each row by its diagonal. Rows without a diagonal are left alone.
        /// </summary>
        public void ScaleRowsDiagonal(int power)
        {
            ComputeDiagonalPointers();
            for (var lev = 0; lev < LevelCount; lev++)
                for (var i = 0; i < RowCount; i++)
                {
                    var k = _diagonalPointers[i];
                    if (k < 0) continue;
                    var f = Pow(_data[lev][k], power);
                    for (var j = _rowPointers[i]; j < _rowPointers[i + 1]; j++) _data[lev][j] *= f;
                }
        }

        private static T Pow(T v, int power)
        {
            var r = T.One;
            for (var i = 0; i < Math.Abs(power); i++) r *= v;
            return power < 0 ? T.One / r : r;
        }

        private static bool Significant(T value, T tolerance) => T.Abs(value) > tolerance;

        public static int GetNumberNonZeroValues(T[,] A, T tolerance)
        {
            var n = 0;
            foreach (var v in A) if (Significant(v, tolerance)) n++;
            return n;
        }

        /// <summary>
        /// Counts the positions where any level is significant.
        /// </summary>
        public static int GetNumberNonZeroValues(T[,,] A, T tolerance)
        {
            var n = 0;
            for (var i = 0; i < A.GetLength(0); i++)
                for (var j = 0; j < A.GetLength(1); j++)
                    if (AnyLevelSignificant(A, i, j, tolerance)) n++;
            return n;
        }

        private static bool AnyLevelSignificant(T[,,] A, int i, int j, T tolerance)
        {
            for (var l = 0; l < A.GetLength(2); l++) if (Significant(A[i, j, l], tolerance)) return true;
            return false;
        }

        public void CopyStructureFromDense(T[,] A, T tolerance) => CopyStructure(A.GetLength(0), A.GetLength(1), (i, j) => Significant(A[i, j], tolerance));

        public void CopyStructureFromDense(T[,,] A, T tolerance) => CopyStructure(A.GetLength(0), A.GetLength(1), (i, j) => AnyLevelSignificant(A, i, j, tolerance));

        /// <summary>
        /// The structure is that of the codes in <paramref name="C"/>, whatever the values of A.
        /// </summary>
        public void CopyStructureFromDense(T[,] A, int[,] C, T tolerance) => CopyStructureFromDense(C);

        private void CopyStructure(int rows, int cols, Func<int, int, bool> stored)
        {
            var counter = 0;
            _rowPointers[0] = 0;
            for (var i = 0; i < rows; i++)
            {
                for (var j = 0; j < cols; j++)
                    if (stored(i, j)) _columnIndices[counter++] = j;
                _rowPointers[i + 1] = counter;
            }
        }

        /// <summary>
        /// Fills row <paramref name="row"/> on level <paramref name="lev"/>, starting where the
        /// previous row ended: negative columns and values not above the tolerance are skipped.
        /// A length of zero takes all the columns given.
        /// </summary>
        public void BuildRow(int lev, int row, int[] columns, T[] values, T tolerance, int length)
        {
            if (length <= 0) length = columns.Length;
            var count = _rowPointers[row];
            for (var i = 0; i < length; i++)
            {
                if (columns[i] < 0 || !Significant(values[i], tolerance)) continue;
                _columnIndices[count] = columns[i];
                _data[lev][count] = values[i];
                count++;
            }
            _rowPointers[row + 1] = count;
        }

        /// <summary>
        /// Fills the next row with every value given, zeros included.
        /// </summary>
        public void BuildRow(int row, int[] columns, T[] values) => BuildRow(0, row, columns, values, -T.One, columns.Length);

        /// <summary>
        /// Writes level 0 into <paramref name="dense"/>, which must be at least RowCount square;
        /// positions not stored are set to zero.
        /// </summary>
        public void ToDense(T[,] dense)
        {
            Array.Clear(dense);
            for (var i = 0; i < RowCount; i++)
                for (var k = _rowPointers[i]; k < _rowPointers[i + 1]; k++)
                    dense[i, _columnIndices[k]] += _data[0][k];
        }
    }
}
