using H5Assist.Identifiers;
using H5Assist.Native;

namespace H5Assist.VB
{
    /// <summary>The reader under the name the Visual Basic callers use.</summary>
    public class H5Reader : H5Assist.H5Reader
    {
        public H5Reader(string filename) : base(filename) { }
        protected H5Reader(string filename, bool writable) : base(filename, writable) { }
    }

    /// <summary>
    /// Reads and writes an HDF5 file: the file is created when it does not exist. Datasets written as a whole
    /// replace an existing dataset of the same name; missing parent groups are created.
    /// </summary>
    public unsafe partial class H5Writer : H5Reader
    {
        /// <summary>Datasets at least this large in bytes are stored chunked and gzip-compressed.</summary>
        const long CompressAboveBytes = 64 * 1024;
        const uint GzipLevel = 1;

        public H5Writer(string filename) : base(filename, true) { }

        #region Groups and links

        long LinkCreatePlist()
        {
            long lcpl = H5.H5Pcreate(H5.P_LINK_CREATE);
            H5.H5Pset_create_intermediate_group(lcpl, 1);
            return lcpl;
        }

        /// <summary>Creates a group and any missing parents; an existing group is left as it is.</summary>
        public void CreateGroup(string path)
        {
            CheckOpen();
            path = Norm(path);
            if (path == "/" || ExistsAsGroup(path)) return;
            long lcpl = LinkCreatePlist();
            try { H5.H5Gclose(H5.Check(H5.H5Gcreate2(_fid, path, lcpl, H5.P_DEFAULT, H5.P_DEFAULT), "create group " + path)); }
            finally { H5.H5Pclose(lcpl); }
        }

        /// <summary>Removes a group (with all below it) or a dataset; nothing happens when the path does not exist.</summary>
        public void Delete(string path)
        {
            CheckOpen();
            path = Norm(path);
            if (path == "/" || !LinkExists(path)) return;
            H5.H5Ldelete(_fid, path, H5.P_DEFAULT);
        }

        /// <summary>Moves a group or dataset to a new path (missing parents of the new path are created).</summary>
        public void Rename(string oldPath, string newPath)
        {
            CheckOpen();
            long lcpl = LinkCreatePlist();
            try { H5.Check(H5.H5Lmove(_fid, Norm(oldPath), _fid, Norm(newPath), lcpl, H5.P_DEFAULT), "rename " + oldPath); }
            finally { H5.H5Pclose(lcpl); }
        }

        public void RenameGroup(string oldPath, string newPath) => Rename(oldPath, newPath);

        /// <summary>Writes buffered data to disk.</summary>
        public void Flush()
        {
            CheckOpen();
            H5.H5Fflush(_fid, 0);
        }

        /// <summary>
        /// Rewrites a file without the space left by deleted objects: every object, link and the root attributes
        /// are copied to a new file, which then replaces the original.
        /// </summary>
        public static void Squeeze(string filename)
        {
            if (!IsValid(filename)) return;
            string tmp = filename + ".squeeze.tmp";
            if (File.Exists(tmp)) File.Delete(tmp);
            using (var src = new H5Assist.H5Reader(filename))
            using (var dst = new H5Writer(tmp))
            {
                foreach (var c in src.ChildNames("/")) src.CopyRootLinkTo(dst, c);
                src.CopyAttributesTo(dst, "/", "/");
            }
            File.Copy(tmp, filename, true);
            File.Delete(tmp);
        }

        #endregion

        #region Attributes

        void WriteAttributeCore(string objectName, string attributeName, Array values, bool scalar)
        {
            long obj = OpenObject(objectName);
            try
            {
                if (H5.H5Aexists(obj, attributeName) > 0) H5.H5Adelete(obj, attributeName);
                Type et = values.GetType().GetElementType();
                long ft = H5Types.FileType(et, values);
                long space = scalar ? H5.H5Screate(H5.S_SCALAR)
                    : values.Length == 0 ? H5.H5Screate(H5.S_NULL)
                    : H5.H5Screate_simple(1, new[] { (ulong)values.Length }, null);
                try
                {
                    long a = H5.Check(H5.H5Acreate2(obj, attributeName, ft, space, H5.P_DEFAULT, H5.P_DEFAULT), "create attribute " + attributeName);
                    try { if (values.Length > 0) H5Types.Write(a, true, H5.S_ALL, H5.S_ALL, values); }
                    finally { H5.H5Aclose(a); }
                }
                finally { H5.H5Sclose(space); H5.H5Tclose(ft); }
            }
            finally { H5.H5Oclose(obj); }
        }

        static Array Normalize<T>(T[] values)
        {
            if (typeof(T).IsEnum) return values.Select(v => v.ToString()).ToArray();
            if (typeof(T) == typeof(DateTime)) return values.Select(v => ((DateTime)(object)v).ToString("s")).ToArray();
            if (typeof(T) == typeof(object)) return values.Select(v => Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
            return values;
        }

        /// <summary>Writes (or replaces) a scalar attribute; strings are stored fixed-length.</summary>
        public void WriteAttribute<T>(string objectName, string attributeName, T value) =>
            WriteAttributeCore(objectName, attributeName, Normalize(new[] { value }), true);

        /// <summary>Writes (or replaces) a one-dimensional attribute.</summary>
        public void WriteAttribute<T>(string objectName, string attributeName, T[] values) =>
            WriteAttributeCore(objectName, attributeName, Normalize(values ?? Array.Empty<T>()), false);

        public void WriteAttribute<T>(string objectName, string attributeName, List<T> values) =>
            WriteAttribute(objectName, attributeName, values.ToArray());

        /// <summary>Stores an enum value as its name.</summary>
        public void WriteEnum<TEnum>(string objectName, string attributeName, TEnum value) where TEnum : struct, Enum =>
            WriteAttribute(objectName, attributeName, value.ToString());

        public void DeleteAttribute(string objectName, string attributeName)
        {
            if (!ExistsAsAttribute(objectName, attributeName)) return;
            long obj = OpenObject(objectName);
            try { H5.H5Adelete(obj, attributeName); } finally { H5.H5Oclose(obj); }
        }

        #endregion

        #region Whole datasets

        /// <summary>
        /// Creates a dataset. chunk null: contiguous (or chunked and compressed when large); maxDims with
        /// ulong.MaxValue entries make it extendible.
        /// </summary>
        internal unsafe long CreateDataset(string name, long fileType, ulong[] dims, ulong[] maxDims, ulong[] chunk, bool compress,
            long fillType = -1, void* fillValue = null)
        {
            CheckOpen();
            name = Norm(name);
            Delete(name);
            long space = H5.H5Screate_simple(dims.Length, dims, maxDims);
            long dcpl = H5.H5Pcreate(H5.P_DATASET_CREATE);
            long lcpl = LinkCreatePlist();
            try
            {
                if (fillValue != null) H5.Check(H5.H5Pset_fill_value(dcpl, fillType, fillValue), "fill value " + name);
                if (chunk != null)
                {
                    H5.Check(H5.H5Pset_chunk(dcpl, chunk.Length, chunk.Select(c => Math.Max(1UL, c)).ToArray()), "chunk " + name);
                    if (compress) H5.H5Pset_deflate(dcpl, GzipLevel);
                }
                return H5.Check(H5.H5Dcreate2(_fid, name, fileType, space, lcpl, dcpl, H5.P_DEFAULT), "create dataset " + name);
            }
            finally { H5.H5Pclose(lcpl); H5.H5Pclose(dcpl); H5.H5Sclose(space); }
        }

        /// <summary>Row chunks of about 256 KB for a dataset of these dimensions.</summary>
        static ulong[] DefaultChunk(ulong[] dims, int elementSize)
        {
            var chunk = (ulong[])dims.Clone();
            ulong rowBytes = (ulong)elementSize;
            for (int i = 1; i < dims.Length; i++) rowBytes *= Math.Max(1UL, dims[i]);
            chunk[0] = Math.Max(1UL, Math.Min(Math.Max(1UL, dims[0]), 256UL * 1024 / Math.Max(1UL, rowBytes)));
            for (int i = 0; i < chunk.Length; i++) chunk[i] = Math.Max(1UL, chunk[i]);
            return chunk;
        }

        void WriteWhole(string name, Array data)
        {
            var dims = Enumerable.Range(0, data.Rank).Select(i => (ulong)data.GetLength(i)).ToArray();
            Type et = data.GetType().GetElementType();
            if (et == typeof(object) || et.IsEnum || et == typeof(DateTime))
            {
                var strs = new string[data.Length];
                int k = 0;
                foreach (var v in data) strs[k++] = v is DateTime dt ? dt.ToString("s") : Convert.ToString(v, System.Globalization.CultureInfo.InvariantCulture);
                if (et.IsEnum) { var n = Array.CreateInstance(Enum.GetUnderlyingType(et), data.Length); k = 0; foreach (var v in data) n.SetValue(Convert.ChangeType(v, Enum.GetUnderlyingType(et)), k++); data = n; }
                else data = strs;
                et = data.GetType().GetElementType();
                if (dims.Length > 1) { var d = Array.CreateInstance(et, dims.Select(x => (int)x).ToArray()); H5Types.CopyFlat(data, d); data = d; }
            }
            long ft = H5Types.FileType(et, data);
            try
            {
                int size = (int)H5.H5Tget_size(ft);
                bool big = data.LongLength * size >= CompressAboveBytes;
                long d = CreateDataset(name, ft, dims, null, big ? DefaultChunk(dims, size) : null, big);
                try { H5Types.Write(d, false, H5.S_ALL, H5.S_ALL, data); }
                finally { H5.H5Dclose(d); }
            }
            finally { H5.H5Tclose(ft); }
        }

        /// <summary>Writes a 1-D dataset, replacing any dataset of that name.</summary>
        public void WriteArray<T>(string name, T[] data) => WriteWhole(name, data ?? Array.Empty<T>());
        public void WriteArray<T>(string name, T[,] data) => WriteWhole(name, data);
        public void WriteArray<T>(string name, T[,,] data) => WriteWhole(name, data);
        public void WriteArray<T>(string name, List<T> data) => WriteWhole(name, data.ToArray());

        public void WriteDataset<T>(string name, T[] data) => WriteArray(name, data);
        public void WriteDataset<T>(string name, T[,] data) => WriteArray(name, data);

        #endregion

        #region Extendible datasets

        static long FileTypeOf(Type t)
        {
            if (t == typeof(string)) throw new ArgumentException("Extendible datasets hold numbers.");
            return H5Types.FileType(t, Array.CreateInstance(t, 0));
        }

        /// <summary>Creates an empty 1-D dataset that grows by AddElements, in chunks of chunkSize values.</summary>
        public void Create1dExtendibleDataset(string name, Type type, int chunkSize)
        {
            long ft = FileTypeOf(type);
            try { H5.H5Dclose(CreateDataset(name, ft, new ulong[] { 0 }, new[] { H5.S_UNLIMITED }, new[] { (ulong)chunkSize }, true)); }
            finally { H5.H5Tclose(ft); }
        }

        public void Create1dExtendibleDataset<T>(string name, int chunkSize) => Create1dExtendibleDataset(name, typeof(T), chunkSize);

        /// <summary>
        /// Creates an empty 2-D dataset (0 x 0) that grows by rows or columns, chunked rowsPerChunk x colsPerChunk.
        /// </summary>
        public void Create2dExtendibleDataset(string name, Type type, int rowsPerChunk, int colsPerChunk)
        {
            long ft = FileTypeOf(type);
            try
            {
                H5.H5Dclose(CreateDataset(name, ft, new ulong[] { 0, 0 }, new[] { H5.S_UNLIMITED, H5.S_UNLIMITED },
                    new[] { (ulong)rowsPerChunk, (ulong)colsPerChunk }, true));
            }
            finally { H5.H5Tclose(ft); }
        }

        public void Create2dExtendibleDataset<T>(string name, int rowsPerChunk, int colsPerChunk) => Create2dExtendibleDataset(name, typeof(T), rowsPerChunk, colsPerChunk);

        /// <summary>As Create2dExtendibleDataset, with the value that unwritten cells read as.</summary>
        public unsafe void Create2dExtendibleDataset<T>(string name, int rowsPerChunk, int colsPerChunk, T fillValue) where T : struct
        {
            long ft = FileTypeOf(typeof(T));
            try
            {
                var fill = new[] { fillValue };
                fixed (byte* p = &System.Runtime.InteropServices.MemoryMarshal.GetArrayDataReference((Array)fill))
                    H5.H5Dclose(CreateDataset(name, ft, new ulong[] { 0, 0 }, new[] { H5.S_UNLIMITED, H5.S_UNLIMITED },
                        new[] { (ulong)rowsPerChunk, (ulong)colsPerChunk }, true, H5Types.Native(typeof(T)), p));
            }
            finally { H5.H5Tclose(ft); }
        }

        /// <summary>Creates a 2-D extendible dataset with nColumns columns and 0 rows, and keeps it open.</summary>
        public H5DatasetID CreateAndOpen2dExtendibleDataset<T>(string name, int rowsPerChunk, int nColumns) where T : struct
        {
            long ft = FileTypeOf(typeof(T));
            try
            {
                long d = CreateDataset(name, ft, new ulong[] { 0, (ulong)nColumns }, new[] { H5.S_UNLIMITED, H5.S_UNLIMITED },
                    new[] { (ulong)rowsPerChunk, (ulong)nColumns }, true);
                return new H5DatasetID(d, Norm(name));
            }
            finally { H5.H5Tclose(ft); }
        }

        /// <summary>
        /// Chunk dimensions (rows, columns) for a rows x cols dataset of T: whole rows, about 1 MB per chunk.
        /// </summary>
        public static long[] OptimalChunking<T>(long rows, long cols) where T : struct
        {
            int size = typeof(T) == typeof(bool) ? 1 : System.Runtime.InteropServices.Marshal.SizeOf<T>();
            long colChunk = Math.Max(1, Math.Min(cols, 1024 * 1024 / size));
            long rowChunk = Math.Max(1, Math.Min(rows, 1024 * 1024 / (size * colChunk)));
            return new[] { rowChunk, colChunk };
        }

        /// <summary>Sets the extent of an open dataset.</summary>
        public void SetExtent(H5DatasetID dset, params long[] dims) => SetExtent(dset, dims.Select(v => (ulong)v).ToArray());

        public void SetExtent(H5DatasetID dset, params ulong[] dims)
        {
            CheckOpen();
            H5.Check(H5.H5Dset_extent(dset.ID, dims), "set extent " + dset.DatasetName);
        }

        void WriteBlock(long d, ulong[] start, ulong[] count, Array data)
        {
            if (count.Any(c => c == 0)) return;
            long fs = H5.H5Dget_space(d);
            long ms = H5.H5Screate_simple(count.Length, count, null);
            try
            {
                H5.Check(H5.H5Sselect_hyperslab(fs, 0, start, null, count, null), "select");
                H5Types.Write(d, false, ms, fs, data);
            }
            finally { H5.H5Sclose(ms); H5.H5Sclose(fs); }
        }

        long OpenForAppend(string name) => OpenDatasetId(name);

        /// <summary>Writes numRows rows of data (row after row) at startRow, growing the dataset as needed.</summary>
        void WriteRowsAt(long d, Array data, long numRows, long startRow)
        {
            if (numRows <= 0) return;
            var dims = DatasetDims(d);
            if (dims.Length == 1)
            {
                ulong end1 = (ulong)(startRow + data.Length);
                if (end1 > dims[0]) H5.Check(H5.H5Dset_extent(d, new[] { end1 }), "extend");
                WriteBlock(d, new[] { (ulong)startRow }, new[] { (ulong)data.Length }, data);
                return;
            }
            ulong cols = (ulong)(data.Length / numRows);
            ulong end = (ulong)(startRow + numRows);
            if (end > dims[0] || cols > dims[1])
                H5.Check(H5.H5Dset_extent(d, new[] { Math.Max(end, dims[0]), Math.Max(cols, dims[1]) }), "extend");
            WriteBlock(d, new[] { (ulong)startRow, 0UL }, new[] { (ulong)numRows, cols }, data);
        }

        /// <summary>Appends one row to a 2-D extendible dataset.</summary>
        public void AddRow<T>(string name, T[] row)
        {
            long d = OpenForAppend(name);
            try { WriteRowsAt(d, row, 1, (long)DatasetDims(d)[0]); } finally { H5.H5Dclose(d); }
        }

        /// <summary>Writes one row of a 2-D extendible dataset at row index rowIndex, growing it when needed.</summary>
        public void AddRow<T>(string name, T[] row, int rowIndex)
        {
            long d = OpenForAppend(name);
            try { WriteRowsAt(d, row, 1, rowIndex); } finally { H5.H5Dclose(d); }
        }

        /// <summary>Appends one row to an open 2-D extendible dataset.</summary>
        public void AddRow<T>(H5DatasetID dset, T[] row)
        {
            CheckOpen();
            WriteRowsAt(dset.ID, row, 1, (long)DatasetDims(dset.ID)[0]);
        }

        /// <summary>Appends rows to a 2-D extendible dataset.</summary>
        public void AddRows<T>(string name, T[,] rows)
        {
            long d = OpenForAppend(name);
            try { WriteRowsAt(d, rows, rows.GetLength(0), (long)DatasetDims(d)[0]); } finally { H5.H5Dclose(d); }
        }

        /// <summary>Writes numRows rows (given row after row) at startRow, growing the dataset when needed.</summary>
        public void AddRows<T>(string name, T[] data, int numRows, long startRow)
        {
            long d = OpenForAppend(name);
            try { WriteRowsAt(d, data, numRows, startRow); } finally { H5.H5Dclose(d); }
        }

        public void AddRows<T>(H5DatasetID dset, T[] data, int numRows, long startRow)
        {
            CheckOpen();
            WriteRowsAt(dset.ID, data, numRows, startRow);
        }

        /// <summary>Writes data (all of its values, row-major) as numRows rows at startRow, growing the dataset when needed.</summary>
        public void AddRows<T>(string name, T[,] data, int numRows, long startRow)
        {
            long d = OpenForAppend(name);
            try { WriteRowsAt(d, data, numRows, startRow); } finally { H5.H5Dclose(d); }
        }

        public void AddRows<T>(H5DatasetID dset, T[,] data, int numRows, long startRow)
        {
            CheckOpen();
            WriteRowsAt(dset.ID, data, numRows, startRow);
        }

        /// <summary>Appends one column to a 2-D extendible dataset.</summary>
        public void AddColumn<T>(string name, T[] column)
        {
            var c = new T[column.Length, 1];
            for (int i = 0; i < column.Length; i++) c[i, 0] = column[i];
            AddColumns(name, c);
        }

        /// <summary>Appends columns to a 2-D extendible dataset.</summary>
        public void AddColumns<T>(string name, T[,] columns)
        {
            long d = OpenForAppend(name);
            try
            {
                var dims = DatasetDims(d);
                ulong rows = (ulong)columns.GetLength(0), n = (ulong)columns.GetLength(1);
                H5.Check(H5.H5Dset_extent(d, new[] { Math.Max(rows, dims[0]), dims[1] + n }), "extend");
                WriteBlock(d, new[] { 0UL, dims[1] }, new[] { rows, n }, columns);
            }
            finally { H5.H5Dclose(d); }
        }

        /// <summary>Appends values to a 1-D extendible dataset, or writes them at startIndex when it is not negative.</summary>
        public void AddElements<T>(string name, T[] values, int startIndex = int.MinValue)
        {
            long d = OpenForAppend(name);
            try { WriteRowsAt(d, values, values.Length, startIndex < 0 ? (long)DatasetDims(d)[0] : startIndex); }
            finally { H5.H5Dclose(d); }
        }

        /// <summary>
        /// Writes one whole chunk (chunk coordinates, not element offsets) of an open chunked dataset, storing it
        /// directly (compressed here when the dataset is gzipped); other filters, or another element type, go
        /// through the dataset.
        /// </summary>
        public unsafe void WriteChunkDirect<T>(H5DatasetID dset, int[] chunkIdx, Memory<T> data) where T : struct
        {
            CheckOpen();
            var chunk = ChunkDims(dset.ID) ?? throw new InvalidOperationException(dset.DatasetName + " is not chunked.");
            var offset = new ulong[chunk.Length];
            for (int i = 0; i < chunk.Length; i++) offset[i] = (ulong)chunkIdx[i] * chunk[i];
            long n = chunk.Aggregate(1L, (a, b) => a * (long)b);
            long dcpl = H5.H5Dget_create_plist(dset.ID);
            var filters = H5.Filters(dcpl);
            H5.H5Pclose(dcpl);
            long ft = H5.H5Dget_type(dset.ID);
            bool same = (int)H5.H5Tget_size(ft) == System.Runtime.CompilerServices.Unsafe.SizeOf<T>() && H5Types.ToClr(ft) == typeof(T);
            H5.H5Tclose(ft);
            using var pin = data.Pin();
            if (same && data.Length >= n && filters.All(f => f == H5.Z_FILTER_DEFLATE))
            {
                // The chunk is stored as the filter pipeline would store it: zlib-compressed when the dataset is gzipped.
                var raw = new ReadOnlySpan<byte>(pin.Pointer, (int)(n * System.Runtime.CompilerServices.Unsafe.SizeOf<T>()));
                if (filters.Length == 0)
                {
                    H5.Check(H5.H5Dwrite_chunk(dset.ID, H5.P_DEFAULT, 0, offset, (nuint)raw.Length, pin.Pointer), "write chunk");
                    return;
                }
                byte[] packed = raw.ToArray();
                foreach (var _ in filters) packed = Zlib(packed);
                fixed (byte* p = packed)
                    H5.Check(H5.H5Dwrite_chunk(dset.ID, H5.P_DEFAULT, 0, offset, (nuint)packed.Length, p), "write chunk");
                return;
            }
            // Otherwise write the part of the chunk that lies inside the dataset through a hyperslab.
            var dims = DatasetDims(dset.ID);
            var count = new ulong[chunk.Length];
            for (int i = 0; i < chunk.Length; i++) { if (offset[i] >= dims[i]) return; count[i] = Math.Min(chunk[i], dims[i] - offset[i]); }
            long fs = H5.H5Dget_space(dset.ID);
            long ms = H5.H5Screate_simple(chunk.Length, chunk, null);
            try
            {
                H5.H5Sselect_hyperslab(fs, 0, offset, null, count, null);
                H5.H5Sselect_hyperslab(ms, 0, new ulong[chunk.Length], null, count, null);
                H5.Check(H5.H5Dwrite(dset.ID, H5Types.Native(typeof(T)), ms, fs, H5.P_DEFAULT, pin.Pointer), "write chunk");
            }
            finally { H5.H5Sclose(ms); H5.H5Sclose(fs); }
        }

        static byte[] Zlib(byte[] data)
        {
            using var ms = new MemoryStream();
            using (var z = new System.IO.Compression.ZLibStream(ms, System.IO.Compression.CompressionLevel.Fastest, true)) z.Write(data);
            return ms.ToArray();
        }

        public void WriteChunkDirect<T>(H5DatasetID dset, int[] chunkIdx, T[] data) where T : struct => WriteChunkDirect(dset, chunkIdx, data.AsMemory());

        /// <summary>
        /// Fills the rows of an open 2-D dataset (its extent already set): the rows are produced in parallel by
        /// getRow and written in row order.
        /// </summary>
        public void WriteParallelByRow<T>(H5DatasetID dset, Func<int, T[]> getRow, IProgress<int> prog = null)
        {
            CheckOpen();
            var dims = DatasetDims(dset.ID);
            int rows = (int)dims[0];
            int batch = Math.Max(1, Environment.ProcessorCount);
            for (int start = 0; start < rows; start += batch)
            {
                int n = Math.Min(batch, rows - start);
                var produced = new T[n][];
                Parallel.For(0, n, i => produced[i] = (T[])getRow(start + i).Clone());
                for (int i = 0; i < n; i++)
                    WriteBlock(dset.ID, new[] { (ulong)(start + i), 0UL }, new[] { 1UL, (ulong)produced[i].Length }, produced[i]);
                prog?.Report((int)(100L * (start + n) / Math.Max(1, rows)));
            }
        }

        /// <summary>Rewrites a 2-D dataset with chunks of rowsPerChunk whole rows, gzip-compressed, keeping its attributes.</summary>
        public void Rechunk2D<T>(string name, int rowsPerChunk)
        {
            T[,] data = null;
            ReadDataset(name, ref data);
            string tmp = Norm(name) + " (rechunk)";
            Rename(name, tmp);
            long ft = FileTypeOf(typeof(T));
            try
            {
                var dims = new[] { (ulong)data.GetLength(0), (ulong)data.GetLength(1) };
                long d = CreateDataset(name, ft, dims, null, new[] { (ulong)Math.Max(1, Math.Min(rowsPerChunk, data.GetLength(0))), dims[1] }, true);
                try { H5Types.Write(d, false, H5.S_ALL, H5.S_ALL, data); } finally { H5.H5Dclose(d); }
            }
            finally { H5.H5Tclose(ft); }
            CopyAttributesTo(this, tmp, name);
            Delete(tmp);
        }

        #endregion

        /// <summary>
        /// Writes a jagged set as an info dataset (per item: start row and row count in the values dataset) and a
        /// values dataset of cols columns; fill puts the values of one row of an item into its buffer.
        /// </summary>
        public void WriteJagged<TItem>(string infoDataset, string valuesDataset, IList<TItem> items, int cols,
            Func<TItem, int> count, Action<TItem, int, double[]> fill)
        {
            var info = new int[items.Count, 2];
            int total = 0;
            for (int i = 0; i < items.Count; i++)
            {
                info[i, 0] = total;
                info[i, 1] = count(items[i]);
                total += info[i, 1];
            }
            var values = new double[total, cols];
            var buf = new double[cols];
            int row = 0;
            for (int i = 0; i < items.Count; i++)
                for (int k = 0; k < info[i, 1]; k++, row++)
                {
                    Array.Clear(buf);
                    fill(items[i], k, buf);
                    for (int c = 0; c < cols; c++) values[row, c] = buf[c];
                }
            WriteArray(infoDataset, info);
            WriteArray(valuesDataset, values);
        }

        #region Compound datasets

        /// <summary>Creates an empty 1-D compound dataset of the given fields that grows by AddCompoundElement.</summary>
        public void Create1DCompoundDataset(string name, int chunkSize, CompoundTypeDefinition def)
        {
            long t = def.CreateType();
            try { H5.H5Dclose(CreateDataset(name, t, new ulong[] { 0 }, new[] { H5.S_UNLIMITED }, new[] { (ulong)Math.Max(1, chunkSize) }, true)); }
            finally { H5.H5Tclose(t); }
        }

        /// <summary>Writes records (row after row) at startRow of a compound dataset, growing it as needed.</summary>
        internal unsafe void WriteCompoundRecords(string name, CompoundTypeDefinition def, byte[] records, int count, long startRow)
        {
            long d = OpenDatasetId(name);
            long mt = def.CreateType();
            try
            {
                var dims = DatasetDims(d);
                ulong end = (ulong)(startRow + count);
                if (end > dims[0]) H5.Check(H5.H5Dset_extent(d, new[] { end }), "extend " + name);
                if (count == 0) return;
                long fs = H5.H5Dget_space(d);
                long ms = H5.H5Screate_simple(1, new[] { (ulong)count }, null);
                try
                {
                    H5.H5Sselect_hyperslab(fs, 0, new[] { (ulong)startRow }, null, new[] { (ulong)count }, null);
                    fixed (byte* p = records) H5.Check(H5.H5Dwrite(d, mt, ms, fs, H5.P_DEFAULT, p), "write " + name);
                }
                finally { H5.H5Sclose(ms); H5.H5Sclose(fs); }
            }
            finally { H5.H5Tclose(mt); H5.H5Dclose(d); }
        }

        /// <summary>Appends one record to a compound dataset; values are given in field order.</summary>
        public void AddCompoundElement(string name, params object[] values)
        {
            var def = GetCompoundType(name);
            var rec = new byte[def.Size];
            for (int i = 0; i < def.Fields.Count && i < values.Length; i++) CompoundTypeDefinition.Put(def.Fields[i], rec, 0, values[i]);
            WriteCompoundRecords(name, def, rec, 1, GetDatasetDimensions(name)[0]);
        }

        public void AddCompoundElement(string name, IList<object> values) => AddCompoundElement(name, values.ToArray());

        #endregion
    }
}

namespace H5Assist
{
    /// <summary>The writer under the name the C# callers use.</summary>
    public class H5Writer : VB.H5Writer
    {
        public H5Writer(string filename) : base(filename) { }
    }
}

namespace H5Assist.VB
{
    public unsafe partial class H5Writer
    {
        /// <summary>Writes attribute values of a run-time element type (used when copying attributes).</summary>
        internal void WriteAttribute(string objectName, string attributeName, object[] values, Type elementType, bool scalar = false)
        {
            var arr = Array.CreateInstance(elementType, values.Length);
            for (int i = 0; i < values.Length; i++) arr.SetValue(values[i], i);
            WriteAttributeCore(objectName, attributeName, arr, scalar);
        }

        internal long OpenDatasetIdInternal(string name) => OpenDatasetId(name);

        /// <summary>Writes a 1-D dataset of null-terminated strings at least length bytes long.</summary>
        internal void WriteFixedStrings(string name, IList<string> values, int length)
        {
            long ft = H5.H5Tcopy(H5.T_C_S1);
            int bytes = values.Count == 0 ? 0 : values.Max(v => System.Text.Encoding.UTF8.GetByteCount(v ?? ""));
            H5.H5Tset_size(ft, (nuint)(Math.Max(length, bytes) + 1));
            H5.H5Tset_strpad(ft, H5.T_STR_NULLTERM);
            try
            {
                long d = CreateDataset(name, ft, new[] { (ulong)values.Count }, null, null, false);
                try { H5Types.Write(d, false, H5.S_ALL, H5.S_ALL, values.ToArray()); } finally { H5.H5Dclose(d); }
            }
            finally { H5.H5Tclose(ft); }
        }

        /// <summary>Copies the attributes of one object of this file to another.</summary>
        public void CopyAttributesTo(string sourceObject, string destinationObject) => CopyAttributesTo(this, sourceObject, destinationObject);

        /// <summary>Creates a chunked, compressed dataset of fixed dimensions (replacing one of the same name).</summary>
        internal void CreateChunked<T>(string name, ulong[] dims, ulong[] chunk)
        {
            long ft = FileTypeOf(typeof(T));
            try { H5.H5Dclose(CreateDataset(name, ft, dims, null, chunk, true)); }
            finally { H5.H5Tclose(ft); }
        }

        /// <summary>Writes a rows x n block at column startCol of an existing 2-D dataset.</summary>
        internal void WriteColumnsAt<T>(string name, int startCol, T[,] block)
        {
            long d = OpenDatasetId(name);
            try { WriteBlock(d, new[] { 0UL, (ulong)startCol }, new[] { (ulong)block.GetLength(0), (ulong)block.GetLength(1) }, block); }
            finally { H5.H5Dclose(d); }
        }
    }
}
