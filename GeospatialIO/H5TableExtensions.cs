using System.Linq;
using System.Text;
using H5Assist;
using H5Assist.Identifiers;

namespace Geospatial.IO
{
    /// <summary>
    /// A Geospatial.Table as a 1-D HDF5 compound dataset: one field per column, one element per row
    /// (the attribute tables of a topology). Enum columns are stored as their integer values and read
    /// back as integers.
    /// </summary>
    public static class H5TableExtensions
    {
        public static Geospatial.Table ReadCompoundElementsAsTable(this H5Reader hr, string dataset)
        {
            var columns = hr.ReadCompoundElements(dataset);
            var table = new Geospatial.Table();
            foreach (var field in columns.Keys)
                table.AddColumn(field.Name, field.Type);
            table.PresizeNull(columns.Count == 0 ? 0 : columns.Values.First().Length);
            int col = 0;
            foreach (var values in columns.Values)
            {
                for (int row = 0; row < values.Length; row++)
                    table[row][col] = values.GetValue(row);
                col++;
            }
            return table;
        }

        /// <summary>
        /// Replaces the dataset with the table. A string column takes the length of its longest value.
        /// A table without rows is written (as an empty dataset) only when writeIfEmpty.
        /// </summary>
        public static void WriteCompoundTable(this H5Writer hw, string dataset, Geospatial.Table table, bool writeIfEmpty)
        {
            hw.Delete(dataset);
            if (table.RowCount == 0 && !writeIfEmpty)
                return;

            var def = new CompoundTypeDefinition();
            for (int col = 0; col < table.ColumnCount; col++)
            {
                var column = table.Columns[col];
                if (column.Type == typeof(string))
                    def.AddStringField(column.Name, table.Rows.Select(r => Encoding.UTF8.GetByteCount((r[col] as string) ?? "")).DefaultIfEmpty().Max());
                else
                    def.AddField(column.Type, column.Name);
            }
            hw.Create1DCompoundDataset(dataset, 100, def);
            using (var writer = new H5Assist.VB.CompoundWriter(hw, dataset, table.RowCount))
                for (int col = 0; col < table.ColumnCount; col++)
                    writer.WriteColumn(col, table.Rows.Select(r => r[col]).ToArray());
        }
    }
}
