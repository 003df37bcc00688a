/*
 * Builds a table in memory, with columns as parallel name and type lists and rows as object arrays
 * in column order, then writes it to HDF5 as a one-dimensional compound dataset. Columns may be
 * added after rows; each existing row is then widened and padded. WriteCompoundDataset derives the
 * compound layout from the column types and the current row contents, so string widths reflect the
 * rows present at that call.
 */
using H5Assist;
using H5Assist.Identifiers;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial.IO.ORM
{
    public class FeatureIOTable
    {
        public IReadOnlyList<string> ColumnNames
        {
            get
            {
                return _colNames;
            }
        }
        public IReadOnlyList<Type> ColumnTypes
        {
            get
            {
                return _colTypes;
            }
        }
        public int ColumnCount
        {
            get
            {
                return _colNames.Count;
            }
        }
        public int RowCount
        {
            get
            {
                return _rows.Count;
            }
        }

        /// <summary>
        /// Kept in step with _colTypes: index i in both describes column i and element i of every
        /// row.
        /// </summary>
        private readonly List<string> _colNames = new List<string>();
        private readonly List<Type> _colTypes = new List<Type>();
        private readonly List<object[]> _rows = new List<object[]>();

        /// <summary>
        /// Returns the new column's index. Existing rows are replaced by longer copies padded with
        /// the type's default. Adding an int column to a table of 3 rows by 2 columns gives each
        /// row length 3 ending in 0; reference types get null.
        /// </summary>
        public int AddColumn(string colName, Type colType)
        {
            _colNames.Add(colName);
            _colTypes.Add(colType);

            int rowCount = RowCount;

            if (rowCount != 0)
            {
                int colCount = ColumnCount;
                object defVal = colType.IsValueType ? Activator.CreateInstance(colType) : null;

                for (int rowIdx = 0; rowIdx < rowCount; ++rowIdx)
                {
                    object[] oldRow = _rows[rowIdx];
                    object[] newRow = new object[colCount];

                    for(int colIdx = 0; colIdx < colCount - 1; ++colIdx)
                        newRow[colIdx] = oldRow[colIdx];

                    newRow[colCount - 1] = defVal;
                    _rows[rowIdx] = newRow;
                }
            }

            return _colNames.Count - 1;
        }

        public void AddColumn<T>(string colName)
        {
            AddColumn(colName, typeof(T));
        }

        /// <summary>
        /// The returned array is stored as it is, so filling it fills the table row; all its slots
        /// start null, even for value-type columns.
        /// </summary>
        public object[] AddRow()
        {
            object[] r = new object[ColumnCount];
            _rows.Add(r);
            return r;
        }

        public void AddRow(object[] rowData)
        {
            if (rowData == null)
                throw new ArgumentNullException("rowData");
            
            if(rowData.Length != ColumnCount)
                throw new ArgumentException("rowData column count incorrect.");

            // Stores a copy, so later changes to the caller's array do not reach the table.
            _rows.Add(rowData.ToArray());
        }

        /// <summary>
        /// Returns the stored array itself, so changes to it change the table.
        /// </summary>
        public object[] GetRow(int idx)
        {
            return _rows[idx];
        }

        public void WriteCompoundDataset(H5Writer h5w, string dset)
        {
            // With no columns, the dataset is deleted instead of written.
            if(ColumnCount == 0)
            {
                h5w.Delete(dset);
                return;
            }

            CompoundTypeDefinition ctd = new CompoundTypeDefinition();
            for(int ci = 0; ci < ColumnCount; ++ci)
            {
                string col = _colNames[ci];
                Type t = _colTypes[ci];

                // Only primitive and string columns can be laid out; any other type throws before
                // the dataset is created.
                if(t.IsPrimitive)
                    ctd.AddField(t, col);
                else if(t == typeof(string))
                {
                    // A string field's width is the length in characters of the longest non-empty
                    // value in that column. A column of only null or empty strings gets width
                    // zero.
                    int maxLen = 0;

                    for(int ri = 0; ri < _rows.Count; ++ri)
                    {
                        string val = _rows[ri][ci] as string;

                        if (!string.IsNullOrEmpty(val))
                            maxLen = Math.Max(maxLen, val.Length);
                    }

                    ctd.AddStringField(col, maxLen);
                }
                else
                    throw new NotSupportedException("Column type must be a primitive or string. Actual: " + t.FullName);
            }

            h5w.Create1DCompoundDataset(dset, 100, ctd);

            // Rows are appended in insertion order.
            for (int i = 0; i < _rows.Count; ++i)
                h5w.AddCompoundElement(dset, _rows[i]);
        }
    }
}
