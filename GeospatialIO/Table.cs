using System;
using System.Collections.Generic;
using System.Linq;
using H5Assist.Identifiers;
using H5Assist;

namespace Geospatial.IO
{
    /// <summary>
    /// An in-memory row table. Each row is an object array whose length always equals ColumnCount.
    /// </summary>
    public class Table
    {
        /// <summary>
        /// Returned as read-only views of the internal lists.
        /// </summary>
        public IReadOnlyList<string> ColumnNames {  get { return _colNames; } }
        public IReadOnlyList<Type> ColumnTypes { get { return _colTypes; } }

        public int ColumnCount { get { return _colNames.Count; } }
        public int RowCount { get { return _rows.Count; } }

        public Table()
        {

        }

        private readonly List<string> _colNames = new List<string>();
        private readonly List<Type> _colTypes = new List<Type>();
        private readonly List<object[]> _rows = new List<object[]>();

        /// <summary>
        /// Adds a new column to the table.
        /// </summary>
        /// <param name="colName"></param>
        /// <param name="colType"></param>
        /// <returns>The column id</returns>
        public int AddColumn(string colName, Type colType)
        {
            _colNames.Add(colName);
            _colTypes.Add(colType);

            //update the number of elements in each row.
            int row_count = this.RowCount;
            if (row_count > 0)
            {
                /* optimization - we already know this value. */
                int column_count = this.ColumnCount;

                /* If the column type is a value type, its default form, via Activator.CreateInstance is not null. 
                 * This is desired behavior, as the array is reinitialized after every assignment, and the new column
                 * is assumed to be populated. */
                object new_defaultValue = colType.IsValueType ?
                    Activator.CreateInstance(colType) : null;
                

                /* iterate each row */
                for (int i = 0; i < row_count; i++)
                {
                    var oldRow = _rows[i];

                    /* copy all the old columns */
                    var newRow = new object[column_count];
                    for (int j = 0; j < column_count - 1; j++)
                    {
                        newRow[j] = oldRow[j];
                    }
                    
                    /* fill the final column with default value */
                    newRow[column_count - 1] = new_defaultValue;

                    _rows[i] = newRow;
                }

            }
            return _colNames.Count - 1;
        }

        public void AddColumn<T>(string colName)
        {
            AddColumn(colName, typeof(T));
        }

        /// <summary>
        /// The returned array is the stored row itself, so writes to it change the table. Its
        /// length is fixed at the current column count until the next AddColumn.
        /// </summary>
        public object[] AddRow()
        {
            var arr = new object[ColumnCount];
            _rows.Add(arr);
            return arr;
        }

        public void AddRow(object[] rowData)
        {
            if (rowData == null)
            {
                throw new ArgumentNullException("rowData");
            }
            if (rowData.Length != ColumnCount)
            {
                throw new ArgumentException("rowData column count incorrect.");
            }
            // The row is copied, so the caller's array is not kept by the table.
            _rows.Add(rowData.ToArray());
        }

        public object[] GetRow(int idx)
        {
            return _rows[idx];
        }

        /// <summary>
        /// Writes this Table to a compound table within a hdf5 file
        /// </summary>
        /// <param name="h5w">The HDF5 file to write to.</param>
        /// <param name="dset">The full path to the table, including dataset name.</param>
        public void WriteCompoundDataset(H5Writer h5w, string dset)
        {
            if(ColumnCount == 0)
            {
                h5w.Delete(dset);
                return;
            }

            //create the Compound Type
            var ctd = new CompoundTypeDefinition();
            for(int i = 0; i < ColumnCount; i++)
            {
                string colName = _colNames[i];
                Type colType = _colTypes[i];
                if(colType.IsPrimitive)
                {
                    ctd.AddField(colType, colName);
                }
                else if(colType == typeof(string))
                {
                    /* determine the max length of the string column */
                    int maxStrLen = 0;
                    for (int j = 0; j < _rows.Count; j++)
                    {
                        string colData = _rows[j][i] as string;
                        if(!string.IsNullOrEmpty(colData))
                        {
                            maxStrLen = Math.Max(maxStrLen, colData.Length);
                        }
                    }
                    ctd.AddStringField(colName, maxStrLen);
                }
                else
                {
                    throw new NotSupportedException("Column type must be a primitive or string. Actual: " + colType.FullName);
                }
            }

            // The value 100 is passed to the dataset creation call. Elements are appended one row
            // at a time in row order.
            h5w.Create1DCompoundDataset(dset, 100, ctd);

            for (int i = 0; i < _rows.Count; i++)
            {
                h5w.AddCompoundElement(dset, _rows[i]);
            }



        }
    }
}
