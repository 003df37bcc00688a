using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Windows.Media;
using Geospatial.Rasters;
using Utility;
using Parallel = Utility.Parallel;
using Utility.Extensions;

namespace Geospatial.Rendering
{
    /// <summary>
    /// Wrapper to hold value-color dictionary.  This is thread-safe across seemingly all operations.  
    /// </summary>
    /// <typeparam name="T">The value you wish to color by.</typeparam>
    public class ColorMap<T> where T : struct, IEquatable<T>
    {
        /// <summary>
        /// One generator serves every key that has no colour yet, whether it is drawn here or on
        /// the fly in GetColorInternal.
        /// </summary>
        private readonly Random _r;
        /// <summary>
        /// Entries keep the alpha they were stored with. Reads replace it with _alpha, so changing
        /// Alpha recolours every key without rewriting any entries.
        /// </summary>
        private readonly ConcurrentDictionary<T, Color> _colorMap;

        /// <summary>
        /// How many distinct colors are we tracking?
        /// </summary>
        public int Count
        {
            get { return _colorMap.Count; }
        }

        protected byte _alpha = 255;

        /// <summary>
        /// Gets/sets a value indicating whether colors should be displayed (on this map) at what alpha?
        /// </summary>
        public byte Alpha
        {
            get { return _alpha; }
            set { _alpha = value; }
        }

        /// <summary>
        /// Event indicating that the given underlying colors in this have changed.
        /// </summary>
        public event EventHandler ColorValuesChanged;

        /// Create a blank instance.
        public ColorMap()
        {
            _r = new Random();
            _colorMap = new ConcurrentDictionary<T, Color>();
        }

        /// <summary>
        /// Create new color map.
        /// </summary>
        /// <param name="alpha">Transparent-to-opaque color scaling.</param>
        public ColorMap(byte alpha)
        {
            _r = new Random();
            _alpha = alpha;
            _colorMap = new ConcurrentDictionary<T, Color>();
        }

        /// <summary>
        /// Create a new color map from an existing set of values.
        /// </summary>
        /// <param name="alpha">Transparent-to-opaque color scaling.</param>
        /// <param name="values">Existing colors</param>
        public ColorMap(byte alpha, T[] values)
        {
            _r = new Random();
            _alpha = alpha;
            _colorMap = new ConcurrentDictionary<T, Color>();
            // Create a collection of random colors for the values.
            foreach (T val in values)
                _colorMap[val] = Color.FromArgb(255, (byte) _r.Next(0, 256), (byte) _r.Next(0, 256), (byte) _r.Next(0, 256));
        }

        /// <summary>
        /// Create a new color map from an existing values and colors arrays of the same length.
        /// Value[0] is assigned Color[0]
        /// </summary>
        /// <param name="values">Values to be assigned each color.</param>
        /// <param name="colors">Accompanying colors to each value.</param>
        public ColorMap(T[] values, Color[] colors)
        {
            if (colors == null || values == null || colors.Length != values.Length)
                throw new ArgumentException("colors/values");

            _r = new Random();
            _alpha = Alpha;
            _colorMap = new ConcurrentDictionary<T, Color>();
            for(int i=0; i<values.Length; ++i)
            {
                // TryAdd keeps the first colour for a key that repeats in values. Later pairs for
                // that key are dropped.
                _colorMap.TryAdd(values[i], colors[i]);
            }
        }

        /// <summary>
        /// Get the unique color for the given value if it exists, otherwise create a new one on-the-fly.
        /// </summary>
        /// <param name="value">Color key</param>
        /// <returns>See: summary</returns>
        public Color GetColor(T value)
        {
            bool colorsChanged;
            return GetColorInternal(value, out colorsChanged);
        }

        /// <summary>
        /// Plot the given values for the given color buffer.
        /// Noting that in the context of transparency, this could lead to some odd behaviors when values are equal.
        /// </summary>
        /// <param name="noData">No data.</param>
        /// <param name="values">Unique values corresponding to colors.</param>
        /// <param name="outputColorBuf">Color output</param>
        public void ParallelPaint(T noData, T[] values, int[] outputColorBuf)
        {
            // optimization/heuristic - a basic piece of knowledge is that in most systems neighboring points are related, and therefore will 
            // be identical, so we only need to test if the pixel is the same as it's most recent neighbor, as to avoid dictionary lookup.  
            Parallel.SmartFor(values.Length, (start, finish) =>
            {
                // Each chunk starts with an empty cache. The i != start check stops the default(T)
                // placeholder from matching a real value equal to default(T) before any lookup has
                // happened.
                T lastValue = default(T);
                int lastColor = 0;
                for (int i = start; i <= finish; ++i)
                {
                    var value = values[i];
                    // No-data cells leave outputColorBuf as the caller filled it, and they do not
                    // update the cached neighbour.
                    if (value.Equals(noData)) continue;

                    // Most points are contiguous, so first attempt to use last color before hitting the dictionary is worth it in cases of noisy data.  
                    if (value.Equals(lastValue) && i != start)
                    {
                        outputColorBuf[i] = lastColor;
                        continue;
                    }

                    bool colorsChanged;
                    var colorARGB = GetColorInternal(value, out colorsChanged).ToARGB(); // We don't want to invalidate paints everytime a new color is needed.  
                    outputColorBuf[i] = colorARGB;

                    // Record last color.
                    lastValue = value;
                    lastColor = colorARGB;
                }
            }, 4000);
        }

        /// <summary>
        /// colorsChanged is true only when this lookup found no entry for the key.
        /// </summary>
        private Color GetColorInternal(T key, out bool colorsChanged)
        {
            Color colorValue;
            if (_colorMap.TryGetValue(key, out colorValue) == false)
            {
                // Create a color for the key if it was not available.
                colorsChanged = true;
                Color newColor;
                lock (_r)
                    newColor = Color.FromArgb(255, (byte) _r.Next(0, 256), (byte) _r.Next(0, 256), (byte) _r.Next(0, 256));
                // If another thread added the key after the TryGetValue miss, GetOrAdd returns
                // that thread's colour and newColor is discarded. Each key therefore keeps one
                // colour.
                colorValue = _colorMap.GetOrAdd(key, newColor);
            }
            else
                colorsChanged = false;

            // Color is a struct, so this changes only the returned copy. The stored entry is
            // untouched.
            colorValue.A = _alpha;
            return colorValue;
        }

        /// <summary>
        /// Change a color map color.
        /// </summary>
        /// <param name="value">Key</param>
        /// <param name="color">New value to set key</param>
        public void SetColor(T value, Color color)
        {
            // Overwrites any existing entry. The alpha of color is ignored on reads, because
            // GetColor applies Alpha.
            _colorMap[value] = color;
            // Fires on every call, even when the colour is unchanged, and handlers get null event
            // args.
            ColorValuesChanged?.Invoke(this, null);
        }

        /// <summary>
        /// Gets the underlying color values, sorted by key and least to greatest value.
        /// </summary>
        /// <returns></returns>
        public T[] GetSortedValues()
        {
            // Sorts with the default comparer for T, and takes a snapshot of the keys present at
            // enumeration.
            return _colorMap.OrderBy(ks => ks.Key).Select(ks => ks.Key).ToArray();
        }

        #region from legacy code - untested / unknown usefulness

        /// <summary>
        /// Key i gets values[i]. Null or empty input returns null rather than an empty map.
        /// </summary>
        private static ColorMap<int> FromValues(byte alpha, Tuple<byte, byte, byte>[] values)
        {
            if (values.IsNullOrEmpty())
                return null;

            var newRamp = new ColorMap<int>(alpha);
            for (int i = 0; i < values.Length; ++i)
            {
                var val = values[i];
                newRamp.SetColor(i, Color.FromRgb(val.Item1, val.Item2, val.Item3));
            }

            return newRamp;
        }

        private static ColorMap<int> FromValues(byte alpha, Tuple<byte, byte, byte, byte>[] values)
        {
            if (values.IsNullOrEmpty())
                return null;

            var newRamp = new ColorMap<int>(alpha);
            for (int i = 0; i < values.Length; ++i)
            {
                var val = values[i];
                newRamp.SetColor(i, Color.FromRgb(val.Item1, val.Item2, val.Item3));
            }

            return newRamp;
        }

        #endregion 
    }

    /// <summary>
    /// Color extension methods.
    /// </summary>
    public static class Extensions
    {
        /// <summary>
        /// Sure, some of this is pointless (because we assume/enforce byte-types), but some of it is generic, so leave it.
        /// </summary>
        /// <param name="clr">Color to bit shift</param>
        /// <returns>(interpreted) 4-byte integer</returns>
        public static int ToARGB(this Color clr)
        {
            // Packs the colour as 0xAARRGGBB. For example A=255, R=16, G=32, B=48 gives
            // 0xFF102030, which is negative as an int because the top bit is set.
            return ((clr.A << 24) |
                    (clr.R << 16) |
                    (clr.G << 8) |
                    clr.B);
        }
    }
}
