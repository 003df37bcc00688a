using Geospatial.Rasters;
using Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Buffers;
using System.Diagnostics;
using System.Linq;
using System.Runtime.InteropServices;
using System.Runtime.Versioning;
using Geospatial.Rendering.Layers;
using Geospatial.Rendering.Systems;
using Utility.Memory;
using Utility.Progress;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Represents a plotting requst for a given map region.  Based on the LayeredBitmapControl.
    /// </summary>
    public class PlotRequest : IDisposable
    {
        /// <summary>
        /// The grid for this request. The colour buffer and both scratch pools are sized to its
        /// CellCount.
        /// </summary>
        public RasterDefinition RasterQuery { get; private set; }

        /// <summary>
        /// A buffer of integers corresponding to the <see cref="RasterQuery"/>.
        /// </summary>
        public Memory<int> ColorBufferARGB => _argb;

        private int[] _argb;

        public BufferPool<int> IntegerScratchSpace { get; private set; }

        public BufferPool<float> DataScratchSpace { get; private set; }

        /// <summary>
        /// Carries cancellation from the tile system to the layers while they render.
        /// </summary>
        public ProgressReporter Reporter { get; set; } = new ProgressReporter();

        /// <summary>
        /// Data that layers rendering into the same request share.
        /// </summary>
        public CommonData CommonData { get; set; }

        /// <summary>
        /// Labels the layers asked to show with this render; null until the first is added.
        /// </summary>
        public List<ILabelDefinition> Labels { get; set; }

        /// <summary>
        /// Held while <see cref="RasterData"/> is changed or read across threads.
        /// </summary>
        public readonly object RasterDataLock = new object();

        public bool IsDisposed { get; private set; }

        public string DebugLabel;

        /// <summary>
        /// Provides the number of times this has been splatted upon.
        /// </summary>
        public int SplatCount { get; private set; }

        private PlotRequest()
        {
        }

        /// <summary>
        /// A request with no region yet; <see cref="Reset"/> gives it one before use.
        /// </summary>
        public static PlotRequest CreateUninitialized() => new PlotRequest();

        /// <summary>
        /// Create a new request for the given region and provide no buffer.
        /// </summary>
        /// <param name="query"></param>
        public PlotRequest(RasterDefinition query) : this(query, new int[query.CellCount])
        {
        }

        /// <summary>
        /// Keyed by layer reference, so a layer that sets its data again replaces its earlier
        /// entry.
        /// </summary>
        public Dictionary<IRenderLayer, IMemoryOwner<float>> RasterData = new Dictionary<IRenderLayer, IMemoryOwner<float>>();

        /// <summary>
        /// Create a new request for the given region and buffer.
        /// </summary>
        /// <param name="query">Region.</param>
        /// <param name="buffer">Color buffer (ARGB).</param>
        public PlotRequest(RasterDefinition query, int[] buffer)
        {
            // A null for either argument throws one ArgumentNullException that names both.
            if (query == null || buffer == null)
                throw new ArgumentNullException($"{nameof(query)}|{nameof(buffer)}");
            // The buffer must match the grid cell for cell, so each entry is one cell of the
            // query.
            if (query.CellCount != buffer.Length)
                throw new ArgumentException("Raster query does not match the input buffer length.");

            RasterQuery = query;
            // Held by reference, so splats land in the caller's array without a copy.
            _argb = buffer;
            IntegerScratchSpace = BufferPool<int>.GetBufferPool(query.CellCount, 0); // must be manually allocated due to its potential use in derived classes
            // The float pool is requested with -9999, the value the fills pass as no-data when
            // estimating ramps.
            DataScratchSpace = BufferPool<float>.GetBufferPool(query.CellCount, -9999f);
        }
        
        /// <summary>
        /// Splat additively.
        /// </summary>
        /// <param name="bufARGB">New buffer to splat.</param>
        public void Splat(int[] bufARGB)
        {
            ImageOperations.MergeColorBuffers(bufARGB, _argb);
            // Counts calls, whatever the splatted buffer contains.
            SplatCount++;
        }

        /// <summary>
        /// Splat additively.
        /// </summary>
        /// <param name="bufRGB">New buffer to splat.</param>
        public void Splat(byte[,] bufRGB)
        {
            int n = _argb.Length;
            var r = new byte[n];
            var g = new byte[n];
            var b = new byte[n];
            for (int i = 0; i < n; i++)
            {
                r[i] = bufRGB[0, i];
                g[i] = bufRGB[1, i];
                b[i] = bufRGB[2, i];
            }
            if (bufRGB.GetLength(0) > 3)
            {
                var a = new byte[n];
                for (int i = 0; i < n; i++)
                    a[i] = bufRGB[3, i];
                ImageOperations.MergeColorBuffers(r, g, b, a, _argb);
            }
            else
                ImageOperations.MergeColorBuffers(r, g, b, _argb);
            SplatCount++;
        }

        /// <summary>
        /// Splat additively a buffer of one ARGB value per cell.
        /// </summary>
        public void Splat(Memory<int> bufARGB)
        {
            // The merge works on whole arrays, so a pooled slice is copied to one of its own.
            if (!MemoryMarshal.TryGetArray<int>(bufARGB, out var seg) || seg.Offset != 0 || seg.Count != seg.Array.Length)
                Splat(bufARGB.ToArray());
            else
                Splat(seg.Array);
        }

        /// <summary>
        /// Drops what the request held from an earlier render (see <see cref="Clear"/>) and
        /// splats the buffer onto it.
        /// </summary>
        public void ClearAndSplat(Memory<int> bufARGB)
        {
            Clear();
            Splat(bufARGB);
        }

        public void AddLabel(ILabelDefinition label)
        {
            Labels ??= new List<ILabelDefinition>();
            Labels.Add(label);
        }

        /// <summary>
        /// Points the request at a new region: the colour buffer and scratch pools follow its size,
        /// and what was drawn, labelled or stored for the old region is dropped.
        /// </summary>
        public void Reset(RasterDefinition query)
        {
            if (IsDisposed)
                throw new ObjectDisposedException(nameof(PlotRequest));
            RasterQuery = query;
            if (_argb == null || _argb.Length != query.CellCount)
                _argb = new int[query.CellCount];
            IntegerScratchSpace = BufferPool<int>.GetBufferPool(query.CellCount, 0);
            DataScratchSpace = BufferPool<float>.GetBufferPool(query.CellCount, -9999f);
            Clear();
        }

        /// <summary>
        /// Empties the colour buffer, labels, common data and stored raster data for a new render of
        /// the same region.
        /// </summary>
        public void Clear()
        {
            if (_argb != null)
                Array.Clear(_argb);
            SplatCount = 0;
            Labels = null;
            CommonData = null;
            ClearRasterData();
        }

        private void ClearRasterData()
        {
            lock (RasterDataLock)
            {
                foreach (var owner in RasterData.Values)
                    owner.Dispose();
                RasterData.Clear();
            }
        }

        /// <summary>
        /// Shows the colour buffer in the program that opens PNG files; for looking at a render
        /// while debugging.
        /// </summary>
        [SupportedOSPlatform("windows")]
        public void DebugView()
        {
            using var bmp = new System.Drawing.Bitmap(RasterQuery.Cols, RasterQuery.Rows, System.Drawing.Imaging.PixelFormat.Format32bppArgb);
            var data = bmp.LockBits(new System.Drawing.Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.WriteOnly, bmp.PixelFormat);
            for (int row = 0; row < bmp.Height; row++)
                Marshal.Copy(_argb, row * bmp.Width, data.Scan0 + row * data.Stride, bmp.Width);
            bmp.UnlockBits(data);
            var path = Path.Combine(Path.GetTempPath(), $"PlotRequest_{Guid.NewGuid():N}.png");
            bmp.Save(path, System.Drawing.Imaging.ImageFormat.Png);
            Process.Start(new ProcessStartInfo(path) { UseShellExecute = true });
        }

        public void Dispose()
        {
            if (IsDisposed)
                return;
            ClearRasterData();
            IsDisposed = true;
        }

        /// <summary>
        /// Optional
        /// Allow a RenderLayer to store a reference to the data we used in its plotting request
        /// So it can be displayed somewhere on the front-end
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="data"></param>
        public void SetRasterData(IRenderLayer sender, float[] data)
        {
            // Stores a copy, so later writes by the layer to its own array do not change what is
            // shown. Null data throws here.
            var owner = SharedMemoryPool<float>.RentNoFill(data.Length, out var copy);
            data.CopyTo(copy);
            SetRasterData_TransferOwnership(sender, owner);
        }

        /// <summary>
        /// Stores the layer's data buffer; the request disposes it when it is replaced or cleared.
        /// </summary>
        public void SetRasterData_TransferOwnership(IRenderLayer sender, IMemoryOwner<float> data)
        {
            lock (RasterDataLock)
            {
                if (RasterData.TryGetValue(sender, out var old) && !ReferenceEquals(old, data))
                    old.Dispose();
                RasterData[sender] = data;
            }
        }
    }
}
