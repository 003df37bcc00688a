/*
 * Base for particle renderers. On construction it samples the velocity field once into a grid
 * sized to the view window's pixel dimensions, then lists each cell holding a non-null velocity so
 * subclasses can place particles there. A subclass supplies Update, which returns the frame
 * bitmap, and Dispose. UpdateHeatMap paints the base bitmap by velocity magnitude. The GetVelocity
 * overloads read the grid and return the null velocity for out-of-range lookups. Static tail
 * colour and spacing tables are shared by every instance and built by the static constructor.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Imaging;
using System.Linq;
using System.Threading.Tasks;
using Geospatial.Rasters;
using Geospatial.Vectors;
using Geospatial.VelocityFields;
using Point = Geospatial.Vectors.Point;

namespace Geospatial.Rendering.ParticleTracking
{
    /// <summary>
    /// Abstract class to handle the baseline functionality for handling particle bitmaps. Base renderer class.
    /// 
    /// At the bare minimum, can render particle bitmaps from a StaticVelocityField.
    /// </summary>
    public abstract class ParticleField : IDisposable
    {
        #region variables
        /// <summary>
        /// Filled by the constructor from GetValidVelocityCells; each entry's X is the column and Y
        /// the row of a usable cell.
        /// </summary>
        protected List<Pixel> ValidCells;
        /// <summary>
        /// A subclass must set this before UpdateHeatMap runs. Its layout must be four bytes per
        /// pixel in B, G, R, A order with rows packed back to back, because the heat map writes at
        /// 4 * (row * Width + col).
        /// </summary>
        protected Bitmap _baseBmp;

        /// <summary>
        /// Indexed [row, col], with Height rows and Width columns, as returned by Rasterize.
        /// </summary>
        protected Vector[,] Velocities;

        private const int NUM_COLOR_DIVS = 25;
        public const byte TAIL_START_ALPHA = 155;
        /// <summary>
        /// The tail RGB values are read only by ReinitializeStaticTrackingVariables, so changing
        /// them has no effect until that method runs again.
        /// </summary>
        public static int TAIL_R = 255;
        public static int TAIL_G = 255;
        public static int TAIL_B = 255;

        /// <summary>
        /// All three tables hold NUM_COLOR_DIVS entries and are shared by every instance.
        /// </summary>
        protected static int[] TailColors;
        protected static float[] VertDivValues;
        protected static float[] DiagDivValues;
        #endregion

        public int Width { get; private set; } // w results in [0 ... w)
        public int Height { get; private set; } // h results in [0 ... h)
        public IStaticVelocityField Field { get; protected set; }
        public Extent ViewWindow { get; private set; }
        public float TimeStep { get; protected set; }

        #region constructors
        static ParticleField()
        {
            ReinitializeStaticTrackingVariables();
        }

        public static void ReinitializeStaticTrackingVariables()
        {
            TailColors = new int[NUM_COLOR_DIVS];
            VertDivValues = new float[NUM_COLOR_DIVS];
            DiagDivValues = new float[NUM_COLOR_DIVS];

            //Calculate a standard color distribution for the "tail" of the virtual particle.
            float alphaStep = 6.2f;
            alphaStep /= 2f;
            float gMin = -0.5f;
            float diagMin = -0.707f;
            float gHop = 1f / (NUM_COLOR_DIVS - 1);
            float diagHop = 0.05891667f;

            // Worked values: alpha falls by 3.1 per step, from 155 at index 0 to 80 at index 24
            // after truncation to byte. VertDivValues runs evenly from -0.5 to 0.5 in steps of
            // 1/24, and DiagDivValues runs from -0.707 to about 0.707.
            for (var i = 0; i < TailColors.Length; i++)
            {
                var a = (byte)Math.Max(0f, 155f - i * alphaStep);
                var color = Color.FromArgb((int)a, TAIL_R, TAIL_G, TAIL_B);
                TailColors[i] = color.ToArgb();
                VertDivValues[i] = gMin + i * gHop;
                DiagDivValues[i] = diagMin + i * diagHop;
            }
        }

        protected ParticleField(IStaticVelocityField field, Extent viewWindow, int pxWidth, int pxHeight, float timestep)
        {
            Width = pxWidth;
            Height = pxHeight;
            ViewWindow = viewWindow;
            Field = field;
            ViewWindow = viewWindow;
            TimeStep = timestep;

            // Velocities must be assigned before GetValidVelocityCells runs, because the scan
            // reads this grid.
            Velocities = field.Rasterize(viewWindow, pxWidth, pxHeight);
            ValidCells = GetValidVelocityCells();
        }
        #endregion

        public abstract Bitmap Update();

        public abstract void Dispose();

        /// <summary>
        /// Precalculated list of valid velocity cells, based on Nulls
        /// </summary>
        protected List<Pixel> GetValidVelocityCells()
        {
            var cells = new List<Pixel>();

            for (int row = 0; row < Height; row++)
            {
                for (int col = 0; col < Width; col++)
                {
                    // Null cells are skipped, so an all-null field yields an empty list.
                    if (Velocities[row, col] == Vector.NullVelocity) continue;

                    cells.Add(new Pixel(col, row));
                }
            }
            return cells;
        }

        protected unsafe void UpdateHeatMap()
        {
            Rectangle rect = new Rectangle(0, 0, Width, Height);
            BitmapData bmpData = _baseBmp.LockBits(rect, ImageLockMode.ReadWrite, _baseBmp.PixelFormat);
            Byte* texturePtr = (Byte*)bmpData.Scan0;

            //NOTE: mag writes should be okay from 0,0 to height,width because of Parallel row threading
            var mag = new float[Height, Width];

            //NOTE: max_arr and min_arr writes should be okay from 0 to height because of Parallel row threading & one read
            var max_arr = new float[Height];
            var min_arr = new float[Height];

            Parallel.For(0, Height, (int row) =>
            {
                // Velocities are read from the mirrored row, so bitmap row 0 shows the last grid
                // row, while mag and the output bytes use the unmirrored row.
                var adjustedRow = Height - row - 1;
                var max_m = Single.MinValue;
                var min_m = Single.MaxValue;

                for (var col = 0; col < Width; col++)
                {
                    var currVelocity = GetVelocity(col, adjustedRow);
                    if (currVelocity == Vector.NullVelocity)
                    {
                        // float.MaxValue marks a null cell for the second pass and keeps it out of
                        // this row's minimum and maximum.
                        mag[row, col] = float.MaxValue;
                    }
                    else
                    {
                        var m = (float)currVelocity.Length;
                        mag[row, col] = m;
                        max_m = Math.Max(max_m, m);
                        min_m = Math.Min(min_m, m);
                    }
                }
                // Each task writes only its own row slot, so no locking is needed; the overall
                // extremes are reduced once the loop is done.
                max_arr[row] = max_m;
                min_arr[row] = min_m;
            });

            var max_velocity = max_arr.Max();
            var min_velocity = min_arr.Min();

            var range = max_velocity - min_velocity;

            //Color definitions
            byte min_r = 50;
            byte min_g = 50;
            byte min_b = 200;
            byte max_r = 200;
            byte max_g = 20;
            byte max_b = 20;

            Parallel.For(0, Height, (int row) =>
            {
                for (var col = 0; col < Width; col++)
                {
                    var i = 4 * (row * Width + col);
                    if (mag[row, col] == float.MaxValue)
                    {
                        // Null cells are painted opaque black.
                        texturePtr[i] = 0; // B
                        texturePtr[i + 1] = 0; // G
                        texturePtr[i + 2] = 0; // R
                        texturePtr[i + 3] = 255;
                    }
                    else
                    {
                        var mvalue = mag[row, col];
                        // This is a linear blend from the bluish minimum colour to the reddish
                        // maximum. For example, a magnitude halfway through the range gives
                        // mpercent 0.5 and channels R 125, G 35, B 110.
                        var mpercent = (mvalue - min_velocity) / range;

                        var usedR = (byte)Math.Min(255, Math.Max(0, mpercent * max_r + (1 - mpercent) * min_r));
                        var usedG = (byte)Math.Min(255, Math.Max(0, mpercent * max_g + (1 - mpercent) * min_g));
                        var usedB = (byte)Math.Min(255, Math.Max(0, mpercent * max_b + (1 - mpercent) * min_b));

                        texturePtr[i] = usedB; // B
                        texturePtr[i + 1] = usedG; // G
                        texturePtr[i + 2] = usedR; // R
                        texturePtr[i + 3] = 255;
                    }
                }
            });

            // unlock heatMap bitmap
            _baseBmp.UnlockBits(bmpData);
        }

        protected bool IsOOB(Pixel point) => IsOOB(point.X, point.Y);

        protected bool IsOOB(int x, int y) => !(x < Width && x >= 0 && y < Height && y >= 0);

        #region velocity data handling

        protected Vector GetVelocity(Point input)
        {
            // Casting truncates toward zero, so coordinates between -1 and 0 land on index 0
            // rather than being rejected.
            var x = (int)input.X;
            var y = (int)input.Y;

            if (x < 0 || x >= Velocities.GetLength(1)) return Vector.NullVelocity;
            if (y < 0 || y >= Velocities.GetLength(0)) return Vector.NullVelocity;

            return Velocities[y, x];
        }

        protected Vector GetVelocity(Pixel input)
        {
            return IsOOB(input) ? Vector.NullVelocity : Velocities[input.Y, input.X];
        }

        protected Vector GetVelocity(int x, int y)
        {
            return IsOOB(x, y) ? Vector.NullVelocity : Velocities[y, x];
        }
        #endregion
    }
}
