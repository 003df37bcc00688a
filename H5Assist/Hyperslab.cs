/*
 * Builds the size and offset arrays that select a block of rows, columns or elements; the row and
 * column helpers call the 2D builder and span the whole other dimension read from size.
 */
namespace H5Assist;
static class Hyperslab
{
    /// <summary>
    /// Example: startRow 10, numRows 5, size {100, 3} gives dims {5, 3} and offset {10, 0}.
    /// </summary>
    public static void GetRowDims(int startRow, int numRows, ulong[] size, out ulong[] hyperslabDims, out ulong[] offset)
    {
        Get2DDims(startRow, numRows, 0, (int)size[1], out hyperslabDims, out offset);
    }

    public static void GetColDims(int startCol, int numCols, ulong[] size, out ulong[] hyperslabDims, out ulong[] offset)
    {
        Get2DDims(0, (int)size[0], startCol, numCols, out hyperslabDims, out offset);
    }

    /// <summary>
    /// Negative ints wrap to very large values in the ulong casts.
    /// </summary>
    public static void Get2DDims(int startRow, int numRows, int startCol, int numCols, out ulong[] hyperslabDims, out ulong[] offset)
    {
        hyperslabDims = new ulong[2];
        hyperslabDims[0] = (ulong)numRows;
        hyperslabDims[1] = (ulong)numCols;

        offset = new ulong[2];
        offset[0] = (ulong)startRow;
        offset[1] = (ulong)startCol;
    }

    public static void Get1DDims(int startElement, int numElements, out ulong[] hyperslabDims, out ulong[] offset)
    {
        hyperslabDims = new ulong[1];
        hyperslabDims[0] = (ulong)numElements;

        offset = new ulong[1];
        offset[0] = (ulong)startElement;
    }
}
