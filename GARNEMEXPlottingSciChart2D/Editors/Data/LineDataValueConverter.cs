/*
 * Binds one column of the row data editor to a value in the current row. Column indices cover the
 * metadata columns first, then one column for each line series. Convert reads the metadata value
 * or the formatted series value for a row. ConvertBack parses edited text into a DateTime or a
 * double and writes it into the row being edited, which it gets from the provider.
 */
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System;
using System.Collections.Generic;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Data
{
    internal class LineDataValueConverter : AbstractRow2DConverter
    {
        private int _lineDataIndex;
        private Axis _axis;
        private EditedRow2DViewProvider _provider;
        /// <summary>
        /// The index is a column position counted across metadata columns and then line series. The
        /// axis chooses which array of the series this column shows.
        /// </summary>
        public LineDataValueConverter(int index, Axis axis, EditedRow2DViewProvider provider)
        {
            _lineDataIndex = index;
            _axis = axis;
            _provider = provider;
        }

        public override object Convert(Row2DViewModel viewModel)
        {
            object output = null;
            List<SciLineData> lineDataList = viewModel.LineData;
            List<GARNEMEX.Plotting.Core.DataModel.MetaData.IChartMetaData> metaDataList = viewModel.MetaData;
            int row = viewModel.RowIndex;
            int lineIndex = _lineDataIndex;
            // When metaDataList is null, this lifted comparison is false, so the index is used as
            // a line index with nothing subtracted.
            if (lineIndex < metaDataList?.Count)
            {
                output = metaDataList[lineIndex].GetValue(row);
            }
            else
            {
                if (metaDataList != null)
                {
                    // For example, with 2 metadata columns, column index 3 maps to line index 1.
                    // An index past the last line returns null.
                    lineIndex -= metaDataList.Count;
                }
                if (lineDataList.Count > lineIndex)
                {
                    SciLineData lineData = lineDataList[lineIndex];
                    output = viewModel.GetLineDataValue(lineData, _axis);
                }
            }
            return output;
        }

        public override object ConvertBack(object value)
        {
            // The written value goes to the row the provider reports as currently edited, not to a
            // row taken from the value.
            Row2DViewModel model = GetSelectedModel();
            if (model == null)
            {
                return null;
            }

            if (value != null)
            {
                model.SetValue(Parse(value.ToString(), model), GetLineIndex(model), _axis);
            }
            else
            {
                model.UnsetValue(GetLineIndex(model), _axis);
            }

            return model;
        }

        /// <summary>
        /// A DateTime value type is parsed as a date. Any other type, including the null type
        /// GetValueType returns for an index it rejects, is parsed as a double.
        /// </summary>
        private IComparable Parse(string value, Row2DViewModel model)
        {
            IComparable output;
            if (model.GetValueType(GetLineIndex(model), _axis) == typeof(DateTime))
            {
                output = ParseDateTime(value.ToString());
            }
            else
            {
                output = ParseDouble(value.ToString());
            }
            return output;
        }

        private DateTime ParseDateTime(string value)
        {
            // A failed parse leaves the result at default(DateTime), which is then returned.
            DateTime.TryParse(value, out DateTime result);
            return result;
        }

        private Double ParseDouble(string value)
        {
            // Blank input becomes NaN, which FormatValue in Row2DViewModel shows as an empty cell.
            // Text that is not blank but does not parse returns 0, because TryParse sets its out
            // value to 0 on failure.
            if (string.IsNullOrWhiteSpace(value))
            {
                return Double.NaN;
            }
            Double.TryParse(value, out Double result);
            return result;
        }

        /// <summary>
        /// The column index less the metadata columns, as in Convert: the index into the row's line data.
        /// </summary>
        private int GetLineIndex(Row2DViewModel model)
        {
            return _lineDataIndex - (model.MetaData?.Count ?? 0);
        }

        private Row2DViewModel GetSelectedModel()
        {
            return _provider.EditedRow2DViewModel;
        }

    }
}
