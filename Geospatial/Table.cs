using System;
using System.Collections.Generic;
using System.Linq;

namespace Geospatial
{
    /// <summary>
    /// A named, typed column of a Table.
    /// </summary>
    public class TableColumn
    {
        public string Name { get; }
        public Type Type { get; internal set; }
        /// <summary>A read-only column is not filled when a file's attributes are read into the table.</summary>
        public bool IsReadOnly { get; set; }

        public TableColumn(string name, Type type)
        {
            Name = name;
            Type = type;
        }

        public override string ToString() { return Name + " (" + Type?.Name + ")"; }
    }

    /// <summary>
    /// One row of a Table. ItemArray is the row's own storage, one value per column, so writing into
    /// it changes the row.
    /// </summary>
    public class TableRow
    {
        public Table Table { get; }
        public object[] ItemArray { get; internal set; }

        internal TableRow(Table table, object[] values)
        {
            Table = table;
            ItemArray = values;
        }

        public object this[int columnIndex]
        {
            get { return ItemArray[columnIndex]; }
            set { ItemArray[columnIndex] = value; }
        }

        /// <summary>Reading or writing a column that does not exist throws.</summary>
        public object this[string columnName]
        {
            get { return ItemArray[Table.GetExistingColumnIndex(columnName)]; }
            set { ItemArray[Table.GetExistingColumnIndex(columnName)] = value; }
        }

        /// <summary>What the table's IsDefault test says about this row; false when the table has none.</summary>
        public bool IsDefault => Table.IsDefault != null && Table.IsDefault(this);

        /// <summary>
        /// Copies this row's values into the columns of the same name of another row (which may
        /// belong to another table). Null values are copied only when copyNulls is true.
        /// </summary>
        public void CopyTo(TableRow other, bool copyNulls)
        {
            for (int i = 0; i < ItemArray.Length; i++)
            {
                var value = ItemArray[i];
                if (value == null && !copyNulls) continue;
                if (other.Table.TryGetColumnIndex(Table.Columns[i].Name, out int oi))
                    other.ItemArray[oi] = value;
            }
        }
    }

    /// <summary>
    /// An in-memory table of typed columns and rows, used for the attributes of features and of the
    /// topology's nodes, arcs and control points. New rows are filled with default values for value
    /// type columns when InitValueTypesToDefault is set (nulls otherwise), then handed to OnNewRow.
    /// </summary>
    public class Table
    {
        private readonly List<TableColumn> _columns = new List<TableColumn>();
        private readonly List<TableRow> _rows = new List<TableRow>();

        public IReadOnlyList<TableColumn> Columns => _columns;
        public IReadOnlyList<TableRow> Rows => _rows;
        public int ColumnCount => _columns.Count;
        public int RowCount => _rows.Count;

        public bool InitValueTypesToDefault { get; set; }
        public Action<TableRow> OnNewRow { get; set; }
        public Func<TableRow, bool> IsDefault { get; set; }

        public TableRow this[int rowIndex] => _rows[rowIndex];

        #region Columns
        /// <summary>Adds a column; existing rows get null in it. Returns the column index.</summary>
        public int AddColumn(string name, Type type)
        {
            if (GetColumnIndex(name) >= 0)
                throw new ArgumentException("Column '" + name + "' already exists.", nameof(name));
            _columns.Add(new TableColumn(name, type));
            foreach (var row in _rows)
            {
                var values = row.ItemArray;
                Array.Resize(ref values, _columns.Count);
                row.ItemArray = values;
            }
            return _columns.Count - 1;
        }

        public int AddColumnIfNotExists(string name, Type type)
        {
            int idx = GetColumnIndex(name);
            return idx >= 0 ? idx : AddColumn(name, type);
        }

        /// <summary>The index of the named column, or -1.</summary>
        public int GetColumnIndex(string name)
        {
            for (int i = 0; i < _columns.Count; i++)
                if (_columns[i].Name == name) return i;
            return -1;
        }

        public bool TryGetColumnIndex(string name, out int index)
        {
            index = GetColumnIndex(name);
            return index >= 0;
        }

        internal int GetExistingColumnIndex(string name)
        {
            int idx = GetColumnIndex(name);
            if (idx < 0) throw new ArgumentException("No column named '" + name + "'.", nameof(name));
            return idx;
        }

        /// <summary>Turns an int column into a column of the enum TEnum, converting every stored value.</summary>
        public void ChangeIntColumnToEnum<TEnum>(string name) where TEnum : struct, Enum
        {
            int idx = GetExistingColumnIndex(name);
            foreach (var row in _rows)
                if (row.ItemArray[idx] != null)
                    row.ItemArray[idx] = Enum.ToObject(typeof(TEnum), Convert.ToInt32(row.ItemArray[idx]));
            _columns[idx].Type = typeof(TEnum);
        }
        #endregion

        #region Rows
        private TableRow CreateRow()
        {
            var values = new object[_columns.Count];
            if (InitValueTypesToDefault)
                for (int i = 0; i < values.Length; i++)
                {
                    var type = _columns[i].Type;
                    if (type != null && type.IsValueType && Nullable.GetUnderlyingType(type) == null)
                        values[i] = Activator.CreateInstance(type);
                }
            var row = new TableRow(this, values);
            OnNewRow?.Invoke(row);
            return row;
        }

        public TableRow AddNewRow() { return AddNewRow(out _); }

        /// <summary>Appends a new row; fid is its index.</summary>
        public TableRow AddNewRow(out int fid)
        {
            var row = CreateRow();
            fid = _rows.Count;
            _rows.Add(row);
            return row;
        }

        public TableRow InsertRow(int index)
        {
            var row = CreateRow();
            _rows.Insert(index, row);
            return row;
        }

        /// <summary>Replaces the values of a row; values must hold one value per column.</summary>
        public void SetRow(int index, object[] values)
        {
            if (values.Length != _columns.Count)
                throw new ArgumentException("Expected " + _columns.Count + " values, got " + values.Length + ".", nameof(values));
            _rows[index].ItemArray = values;
        }

        /// <summary>Appends rows of nulls (no defaults, no OnNewRow) until there are count, for SetRow to fill.</summary>
        public void PresizeNull(int count)
        {
            while (_rows.Count < count)
                _rows.Add(new TableRow(this, new object[_columns.Count]));
        }

        public void RemoveRow(int index) { _rows.RemoveAt(index); }
        public void RemoveRowRange(int index, int count) { _rows.RemoveRange(index, count); }
        public void ClearRows() { _rows.Clear(); }
        #endregion

        /// <summary>
        /// A table with the same columns and no rows. With copyRowHandlers, it also takes
        /// InitValueTypesToDefault, OnNewRow and IsDefault.
        /// </summary>
        public Table CloneStructure(bool copyRowHandlers)
        {
            var retn = new Table();
            foreach (var col in _columns) retn._columns.Add(new TableColumn(col.Name, col.Type));
            if (copyRowHandlers)
            {
                retn.InitValueTypesToDefault = InitValueTypesToDefault;
                retn.OnNewRow = OnNewRow;
                retn.IsDefault = IsDefault;
            }
            return retn;
        }
    }
}
