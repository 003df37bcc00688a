/*
 * Tracks, for each raster row, the span of columns covered by included pixels, with per-row and
 * per-column exclusion lists alongside. All arrays are sized from the raster's row and column
 * counts at construction, so pixels passed in must lie inside that grid.
 */
namespace Geospatial.Rasters
{
    using System.Collections.Generic;

    public class ContinuousRasterRegion // note: not threadsafe
    {
        RasterDefinition _raster;
        Range1D[] _rowData;
        Range1D[] _colData;
        List<Range1D>[] _rowDisincludes;
        List<Range1D>[] _columnDisincludes;
        public ContinuousRasterRegion(RasterDefinition raster)
        {
            _raster = raster;
            _rowData = new Range1D[raster.Rows];
            _colData = new Range1D[raster.Cols];
            _rowDisincludes = new List<Range1D>[raster.Rows];
            _columnDisincludes = new List<Range1D>[raster.Cols];

            // Every row and column span begins as the null range, which Include treats as "no
            // pixel yet".
            for (int i = 0; i < raster.Cols; ++i)
            {
                _colData[i] = Range1D.NullRange;
            }
            for (int i = 0; i < raster.Rows; ++i)
            {
                _rowData[i] = Range1D.NullRange;
            }
        }

        /// <summary>
        /// Widens the row's span to cover the pixel's column. An empty row starts a one-column span
        /// (c, c), a column left of Start moves Start, and a column right of End moves End. A
        /// column already within the span changes nothing. Example: span (3, 7) plus column 1 gives
        /// (1, 7).
        /// </summary>
        public void Include(Pixel px)
        {
            int r = px.Row, c = px.Column;

            bool rnull = _rowData[r].IsNull();

            if (rnull)
            {
                _rowData[r] = new Range1D(c, c);
            }
            else
            {
                if (c == _rowData[r].Start ||
                    c == _rowData[r].End)
                {
                    return;
                }

                if (c < _rowData[r].Start)
                {
                    var endRange = _rowData[r].End;
                    _rowData[r] = new Range1D(c, endRange);
                }
                else if (c > _rowData[r].End)
                {
                    _rowData[r] = new Range1D(_rowData[r].Start, c);
                }
            }
        }
        void DisincludeRow(int row, int startCol, int endCol)
        {
            // Exclusion lists are created lazily, so a null entry means the row has none yet.
            var dincList = _rowDisincludes[row];

            if (dincList == null)
            {
                dincList = new List<Range1D>();
                _rowDisincludes[row] = dincList;
                dincList.Add(new Range1D(startCol, endCol));
                return;
            }
        }
        public bool Contains(Pixel px)
        {
            return false;
        }
    }
}
