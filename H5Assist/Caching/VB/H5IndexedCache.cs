using H5Assist.VB;
using System.Collections.Concurrent;
using System.Runtime.InteropServices;

namespace H5Assist.Caching.VB
{
    /// <summary>
    /// <para>
    /// A cache mechanism that's particulary suited for grouping indexed items and loading them into cache item chunks.
    /// </para>
    /// <para>
    /// Here's an example:
    /// </para>
    /// <para>
    /// Consider pairs of datasets: /mapping, where each row gives an item's base index and number of values that item has, and /values,
    /// a 1D dataset containing all of the item values that are being referenced from the /mapping dataset. This can be the case when you
    /// have say, 50 items that each have 500 values.
    /// </para>
    /// <para>
    /// Here's how to bundle this into 2 wrappers and retrieve the first mapped row:
    /// </para>
    /// <code>
    /// var cache = new H5IndexedCache1D&lt;nint&gt;(filename);
    ///     
    /// cache.AddDataset("/mapping", "/values");
    ///      
    /// int index0 = cache.GetInfoIndex("/mapping");
    /// 
    /// int index1 = cache.GetValuesIndex("/values");
    ///     
    /// // retrieve the first item
    /// int[] infoRow = Array.Empty&lt;int&gt;();
    /// var data = cache.Item(index0, index1, 0, ref infoRow);
    /// </code>
    /// <para>
    /// Notes:
    /// </para>
    /// <list type="number">
    /// <item>
    /// The dataset being indexed has a 1D storage arrangement, but the indexing can be 2+D.
    /// </item>
    /// <item>
    /// The current design assumes that the information (index and count datasets) can fit in memory on the client when reading each row
    /// of information needed to seek and sort out the actual values from the /values dataset.
    /// </item>
    /// </list>
    /// </summary>
    /// <typeparam name="T">The kind of data being accessed in the true storage dataset /values.</typeparam>
    public class H5IndexedCache1D<T> : IH5Cache where T : struct
    {
        #region Fields

        protected string _filename;
        protected DateTime _filedate;
        readonly H5RowCache<int> _info;
        readonly H5Cache1D<T> _values;
        ConcurrentDictionary<string, string> _infoValueMap; // infodataset = key, valuesdataset = value. many info to one values
        #endregion Fields

        #region Constructors

        /// <summary>
        /// Initializes the H5IndexedCache1D class with the file specified.
        /// </summary>
        /// <param name="filename"></param>
        public H5IndexedCache1D(string filename)
        {
            _filename = filename;
            _info = new H5RowCache<int>(filename);
            _values = new H5Cache1D<T>(filename);
            _infoValueMap = new ConcurrentDictionary<string,string>();
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Clears the entire cache.
        /// </summary>
        public void Clear()
        {
            _infoValueMap.Clear();
            _info.Clear();
            _values.Clear();
            // Clearing also resets the child caches, so dataset indices obtained earlier are no
            // longer valid.
            _filedate = File.GetLastWriteTime(_filename);
        }

        /// <summary>
        /// If the file has been changed since the last time the cache was used, clear the cache first.
        /// </summary>

        public void VerifyFileDate()
        {
            DateTime CurrentDate = File.GetLastWriteTime(_filename);
            if (CurrentDate != _filedate)
            {
                Clear();
                _filedate = CurrentDate;
            }
        }
        /// <summary>
        /// Adds an indexed dataset (<paramref name="valueDataset"/>) to be cached where the index dataset (<paramref name="infoDataset"/>)
        /// contains as many rows as the number of indexed items there are. Each row of the info dataset will be 2 integer values:
        /// the base index of the value and the number of values it contains.
        /// </summary>
        /// <param name="infoDataset">The name of the dataset that will contain index and count values for indexed items.</param>
        /// <param name="valueDataset">The name of the dataset that contains the actual values of each item.</param>
        public void AddDataset(string infoDataset, string valueDataset)
        {
            _info.EnsureDataset(infoDataset);
            _values.EnsureDataset(valueDataset);
            // TryAdd keeps the first values dataset mapped to a given info dataset, and ignores a
            // later duplicate.
            _infoValueMap.TryAdd(infoDataset, valueDataset);
        }

        /// <summary>
        /// Retrieve the index for a given info dataset that belongs to this cache, identified by its name.
        /// </summary>
        /// <param name="dataset">The info dataset name.</param>
        public int GetInfoIndex(string dataset)
        {
            return _info.GetIndex(dataset);
        }

        /// <summary>
        /// Retrieves the dataset index of a value dataset that belongs to this cache, identified by its name.
        /// </summary>
        /// <param name="dataset"></param>
        /// <returns></returns>
        public int GetValuesIndex(string dataset)
        {
            return _values.GetIndex(dataset);
        }

        /// <summary>
        /// <para>
        /// Retrieves an item using the info index (<paramref name="infoDatasetIndex"/>) and values index (<paramref name="valuesDatasetIndex"/>), and the item position
        /// within it's storage (<paramref name="itemIndex"/>).
        /// </para>
        /// <para>
        /// The paired dataset's cross-referencing column indices will be returned in <paramref name="infoRow"/>.
        /// </para>
        /// </summary>
        /// <param name="infoDatasetIndex">The index of the dataset mapping the storage of <paramref name="valuesDatasetIndex"/>.</param>
        /// <param name="valuesDatasetIndex">The index of the true values dataset.</param>
        /// <param name="itemIndex">An index into <paramref name="infoDatasetIndex"/>.</param>
        /// <param name="infoRow">A storage object that is the return value of <paramref name="infoDatasetIndex"/> at it's <paramref name="itemIndex"/> row.</param>
        public T[] Item(int infoDatasetIndex, int valuesDatasetIndex, int itemIndex, ref int[] infoRow)
        {
            infoRow = _info.Item(infoDatasetIndex, itemIndex);

            // Each info row holds the start offset into the values dataset, followed by the number
            // of values.
            int offset = infoRow[0];
            int numVals = infoRow[1];
            if (numVals == 0)
                return Array.Empty<T>();
            // This is the last value index, inclusive. For example, offset 10 with 5 values gives
            // 14.
            int finedge = offset + numVals - 1;

            // get the values
            int lidx0 = _values.GetLineIndex(valuesDatasetIndex, offset);
            int lidx1 = _values.GetLineIndex(valuesDatasetIndex, finedge);

            // now get all the lines and combine
            var lvals = new List<int>();
            var rows = new List<T[]>();
            // This collects every line from the first to the last one that the item spans. lval
            // receives each line's starting value index.
            for (int i = lidx0; i <= lidx1; i++)
            {
                int lval = default;
                var data = _values.GetLineContaining(valuesDatasetIndex, i, ref lval);
                lvals.Add(lval);
                rows.Add(data);
            }

            // finally, construct the item needed and return it
            var itemVals = new T[numVals];
            var szT = Marshal.SizeOf(new T());
            if (lidx0 == lidx1)
            {
                var row = rows[0];
                // Buffer.BlockCopy uses byte offsets, so element positions are multiplied by szT.
                int rowstart = offset - lvals[0];

                Buffer.BlockCopy(row, rowstart * szT,
                                 itemVals, 0,
                                 numVals * szT);
            }
            else
            {
                var first = rows[0];
                int firststart = offset - lvals[0];
                // The first line contributes from the item's start to the end of that line.
                int numitemsfirst = first.Length - firststart;

                int destidx = 0;
                int destcount = numitemsfirst * szT;
                Buffer.BlockCopy(first, firststart * szT,
                                 itemVals, destidx,
                                 destcount);
                destidx += destcount;

                for (int i = lidx0 + 1; i <= lidx1 - 1; i++)
                {
                    var middle = rows[i - lidx0];
                    destcount = middle.Length * szT;
                    Buffer.BlockCopy(middle, 0,
                                     itemVals, destidx,
                                     destcount);
                    destidx += destcount;
                }

                var last = rows.Last();
                // The last line contributes up to finedge, inclusive. For example, finedge 14 on a
                // line starting at 12 gives 3 values.
                destcount = (finedge - lvals[^1] + 1) * szT;
                Buffer.BlockCopy(last, 0,
                                 itemVals, destidx,
                                 destcount);
            }
            return itemVals;
        }

        #endregion Methods

        #region Properties

        public string Filename { get { return _filename; } }

        public List<string> ValuesDatasets { get { return _infoValueMap.Values.ToList(); } }

        public List<string> InfoDatasets { get { return _infoValueMap.Keys.ToList(); } }

        #endregion Properties
    }

    public class H5IndexedCache2D<T> : IH5Cache where T : struct
    {
        #region Fields

        protected string _filename;
        protected DateTime _filedate;
        H5RowCache<int>? _info;
        H5RowCache<T>? _values;
        Dictionary<string, string> _infoValueMap; // infodataset = key, valuesdataset = value. many info to one values
        #endregion Fields

        #region Constructors

        /// <summary>
        /// Initializes the H5IndexedCache2D class with the file specified.
        /// </summary>
        /// <param name="filename"></param>
        public H5IndexedCache2D(string filename)
        {
            _filename = filename;
            _info = new H5RowCache<int>(filename);
            _values = new H5RowCache<T>(filename);
            _infoValueMap = new Dictionary<string, string>();
        }

        #endregion Constructors

        #region Methods

        /// <summary>
        /// Clears the entire cache.
        /// </summary>
        public void Clear()
        {
            _infoValueMap.Clear();
            _info.Clear();
            _values.Clear();
            _filedate = File.GetLastWriteTime(_filename);
        }

        /// <summary>
        /// If the file has been changed since the last time the cache was used, clear the cache first.
        /// </summary>

        public void VerifyFileDate()
        {
            DateTime CurrentDate = File.GetLastWriteTime(_filename);
            if (CurrentDate != _filedate)
            {
                Clear();
                _filedate = CurrentDate;
            }
        }
        /// <summary>
        /// Adds an indexed dataset (<paramref name="valueDataset"/>) to be cached where the index dataset (<paramref name="infoDataset"/>)
        /// contains as many rows as the number of indexed items there are. Each row of the info dataset will be 2 integer values:
        /// the base index of the value and the number of values it contains.
        /// </summary>
        /// <param name="infoDataset">The name of the dataset that will contain index and count values for indexed items.</param>
        /// <param name="valueDataset">The name of the dataset that contains the actual values of each item.</param>
        public void AddDataset(string infoDataset, string valueDataset)
        {
            _info.EnsureDataset(infoDataset);
            _values.EnsureDataset(valueDataset);
            // Dictionary.Add throws on a duplicate info dataset, after both caches have already
            // registered it.
            _infoValueMap.Add(infoDataset, valueDataset);
        }

        /// <summary>
        /// Retrieve the index for a given info dataset that belongs to this cache, identified by its name.
        /// </summary>
        /// <param name="dataset">The info dataset name.</param>
        public int GetInfoIndex(string dataset)
        {
            return _info.GetIndex(dataset);
        }

        /// <summary>
        /// Retrieves the dataset index of a values dataset that belongs to this cache, identified by its name.
        /// </summary>
        /// <param name="dataset"></param>
        /// <returns></returns>
        public int GetValuesIndex(string dataset)
        {
            return _values.GetIndex(dataset);
        }

        #endregion Methods

        #region Properties

        public string Filename { get { return _filename; } }

        public List<string> ValuesDatasets { get { return _infoValueMap.Values.ToList(); } }

        public List<string> InfoDatasets { get { return _infoValueMap.Keys.ToList(); } }

        #endregion Properties
    }
}
