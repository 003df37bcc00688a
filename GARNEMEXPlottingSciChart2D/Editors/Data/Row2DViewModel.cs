/*
 * Represents one row of the data table editor: a row index together with the shared metadata
 * columns and line series it reads from. It can give the row's cells as raw objects, as
 * tab-separated text, or as formatted strings for each series and axis. Values pass through the
 * series' format strings, an optional date formatter and a decimal-place rounding. SetValue writes
 * an edited value back into a series array in place, then calls Refresh on that series.
 */
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel.MetaData;
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System;
using System.Collections.Generic;
using System.Text;

namespace GARNEMEX.Plotting.SciChart2D.Editors.Data
{
    public class Row2DViewModel
    {
        public int RowIndex { get; set; }
        public List<SciLineData> LineData { get; set; }
        public List<IChartMetaData> MetaData { get; set; }

        /// <summary>
        /// Cells are built in order: metadata values, then X and Y for each series. A missing
        /// metadata entry, or a row past the end of an array, gives a null cell.
        /// </summary>
        public List<object> RowData
        {
            get
            {
                List<object> output = new List<object>();
                if (MetaData?.Count > 0)
                {
                    foreach (IChartMetaData metaData in MetaData)
                    {
                        output.Add(metaData?.GetValue(RowIndex) ?? null);
                    }
                }
                foreach (SciLineData lineData in LineData)
                {
                    AddColumn(output, lineData.XArray);
                    AddColumn(output, lineData.YArray);
                    if (lineData.HasZAxis)
                    {
                        throw new NotImplementedException("This should not have happened...");
                    }
                }
                return output;
            }
        }

        private int _numDecimalPlacesShown;

        /// <summary>
        /// When set, this formatter takes priority over the series' date format string.
        /// </summary>
        private Func<DateTime, string> _formatDateTimeFunc;

        public Row2DViewModel(int row, List<SciLineData> lineData, List<IChartMetaData> metaData,
                              int numberDecimalPlacesShown,
                              Func<DateTime, string> formatDateTimeFunc)
        {
            RowIndex = row;
            LineData = lineData;
            MetaData = metaData;
            _numDecimalPlacesShown = numberDecimalPlacesShown;
            _formatDateTimeFunc = formatDateTimeFunc;
        }

        /// <summary>
        /// Builds the row as tab-separated text: the row index, then only the metadata marked
        /// ShowInTable, then the series values. With collapseXAxis true, only the first series
        /// writes its X, so two series give "index, x0, y0, y1". No tab follows the last value.
        /// MetaData must be non-null here.
        /// </summary>
        public string GetValuesAsText(bool collapseXAxis)
        {
            StringBuilder sb = new StringBuilder();
            sb.Append(RowIndex).Append("\t");
            foreach (IChartMetaData metaData in MetaData)
            {
                if (metaData.ShowInTable)
                {
                    sb.Append(metaData.GetValue(RowIndex)).Append("\t");
                }
            }
            bool shownXAxis = true;
            for (int l = 0; l < LineData.Count; l++)
            {
                var lineData = LineData[l];
                if (shownXAxis || collapseXAxis == false)
                {
                    shownXAxis = false;
                    string xValue = GetLineDataValue(lineData, Core.Axis.X);
                    sb.Append(xValue).Append("\t");
                }
                string yValue = GetLineDataValue(lineData, Core.Axis.Y);
                sb.Append(yValue);
                if (lineData.HasZAxis)
                {
                    string zValue = GetLineDataValue(lineData, Core.Axis.Z);
                    sb.Append("\t").Append(zValue);
                }
                if (l < LineData.Count - 1)
                {
                    sb.Append("\t");
                }
            }
            return sb.ToString();
        }

        public string GetLineDataValue(SciLineData lineData, Axis axis)
        {
            string output = null;
            Array dataArray = null;
            string formatString = null;
            // A Z axis logs a console message and leaves dataArray null, so the result is null.
            switch (axis)
            {
                case Axis.X:
                    dataArray = lineData.XArray;
                    formatString = lineData.XValueTableFormat;
                    break;
                case Axis.Y:
                    dataArray = lineData.YArray;
                    formatString = lineData.YValueTableFormat;
                    break;
                case Axis.Z:
                    Console.WriteLine("ZAxis is not supported at this time.");
                    break;
            }
            // A row past the end of this series' array gives null, so series of different lengths
            // leave blank cells.
            if (dataArray != null && RowIndex < dataArray.Length)
            {
                object value = dataArray.GetValue(RowIndex);
                try
                {
                    output = FormatValue(formatString, value);
                }
                catch (FormatException fe)
                {
                    StringBuilder sb = new StringBuilder("Formatting Exception occurred on ");
                    sb.Append(axis);
                    sb.Append(" axis.\r\n");
                    sb.Append("Please verify your formatting of \"");
                    sb.Append(formatString);
                    sb.Append("\" is correct. (quotes are not a part of the format provided)\r\n");
                    Console.WriteLine(sb.ToString());
                    Console.WriteLine("Error message:");
                    Console.WriteLine(fe.Message);
                    output = dataArray.GetValue(RowIndex).ToString();
                }
            }
            return output;
        }

        private string FormatValue(string formatString, object value)
        {
            string output = null;
            if (value is DateTime)
            {
                DateTime dateTime = (DateTime)value;
                if (IsValidDateTime(dateTime))
                {
                    if (_formatDateTimeFunc != null)
                    {
                        output = _formatDateTimeFunc(dateTime);
                    }
                    else
                    {
                        // A null or empty format string gives DateTime's default string form.
                        output = dateTime.ToString(formatString);
                    }
                }
            }
            else if (value is Double)
            {
                Double dVal = (Double)value;
                // NaN gives null, so the cell shows empty.
                if (IsValidDouble(dVal))
                {
                    if (string.IsNullOrEmpty(formatString))
                    {
                        // With no format string, the value is rounded: 3.14159 with 2 decimal
                        // places shows as "3.14".
                        output = Math.Round(dVal, _numDecimalPlacesShown).ToString();
                    }
                    else
                    {
                        output = dVal.ToString(formatString);
                    }
                }
            }
            else if (value != null)
            {
                output = value.ToString();
            }
            return output;
        }

        private bool IsValidDateTime(DateTime dateTime)
        {
            bool isValid = true;
            return isValid;
        }

        private bool IsValidDouble(Double dVal)
        {
            bool isValid = true;
            if (Double.IsNaN(dVal))
            {
                isValid = false;
            }
            return isValid;
        }

        /// <summary>
        /// Adds the array value at RowIndex, or null when the array is null or too short, so every
        /// series always adds exactly one cell per axis.
        /// </summary>
        private void AddColumn(List<object> output, Array array)
        {
            object value = null;
            if (array != null && RowIndex < array.Length)
            {
                value = array.GetValue(RowIndex);
            }
            output.Add(value);
        }

        internal void UnsetValue(int lineIndex, Axis axis)
        {
            SciLineData lineData = LineData[lineIndex];
            if (isWithinArray(lineData, axis))
            {
                if (axis == Axis.X)
                {
                    var array = lineData.XArray;
                }
                else
                {
                    var array = lineData.YArray;
                }
            }
        }

        /// <summary>
        /// A null value goes to UnsetValue. Otherwise the value is written into the existing array
        /// element and Refresh is called on the series.
        /// </summary>
        internal void SetValue(IComparable value, int lineIndex, Axis axis)
        {
            if (value == null)
            {
                UnsetValue(lineIndex, axis);
                return;
            }
            Type type = GetValueType(lineIndex, axis);
            if (ValidateLineDataIndex(lineIndex))
            {
                SciLineData lineData = LineData[lineIndex];
                if (isWithinArray(lineData, axis))
                {
                    // Array.SetValue needs the value's runtime type to fit the array's element
                    // type, for example a double for NumericLineData. The write bypasses the
                    // XData/YData setters, so their min/max hooks do not run here.
                    Array array = (axis == Axis.X ? lineData.XArray : lineData.YArray);
                    array.SetValue(value, RowIndex);
                    lineData.Refresh();
                }
            }
        }

        /// <summary>
        /// Any axis other than X is checked against the Y array.
        /// </summary>
        private bool isWithinArray(SciLineData lineData, Axis axis)
        {
            Array array = (axis == Axis.X) ? lineData.XArray : lineData.YArray;
            return ((RowIndex >= 0) && (RowIndex < array.Length));
        }

        /// <summary>
        /// Returns null when the index fails ValidateLineDataIndex.
        /// </summary>
        internal Type GetValueType(int lineIndex, Axis axis)
        {
            Type type = null;
            if (ValidateLineDataIndex(lineIndex))
            {
                SciLineData lineData = LineData[lineIndex];
                type = axis == Axis.X ? lineData.XType : lineData.YType;
            }
            return type;
        }

        private bool ValidateLineDataIndex(int index)
        {
            return (index >= 0) && (index < (MetaData.Count + LineData.Count));
        }
    }
}
