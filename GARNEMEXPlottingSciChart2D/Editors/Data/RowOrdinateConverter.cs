/*
 * Supplies a read-only row number column: Convert turns the zero-based RowIndex into a one-based
 * number (row 0 shows 1), and ConvertBack always throws NotSupportedException.
 */
using System;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Data
{
    internal class RowOrdinateConverter : AbstractRow2DConverter
    {
        public override object Convert(Row2DViewModel viewModel)
        {
            return viewModel.RowIndex + 1;
        }

        public override object ConvertBack(object value)
        {
            throw new NotSupportedException();
        }
    }
}
