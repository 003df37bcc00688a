/*
 * Holds how a vector feature is drawn: pen colour and width, fill colour, point marker and size,
 * plus dash, offset, halo, shadow and text settings. The core style setters raise PropertyChanged
 * only when the value changes; the dash, offset and text properties are plain auto-properties with
 * no notification. Static factories return the default style or random colours, built through an
 * HSV to RGB conversion on a per-thread Random. CloneDesaturated and GetHighlightSymbology derive
 * variant styles from an existing one and leave it unaltered.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading;
using System.Windows.Media;

namespace Geospatial.Rendering
{
    public class VectorSymbology : INotifyPropertyChanged
    {
        #region Notifications
        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void NotifyPropertyChanged([CallerMemberName] string propertyName = "")
        {
            PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
        }

        [System.Diagnostics.Conditional("DEBUG")]
        [System.Diagnostics.DebuggerStepThrough]
        public void VerifyPropertyName(string propertyName)
        {
            // Verify that the property name matches a real, public, instance property on this object.
            if (TypeDescriptor.GetProperties(this)[propertyName] == null)
                throw new Exception("Invalid property name: " + propertyName);
        }
        #endregion

        /// <summary>
        /// Convenience static method to return VectorSymbology with HSV randomized colors.
        /// </summary>
        public static VectorSymbology RandomizeColors()
        {
            return RandomizeColorsHSV();
        }

        #region Default symbology

        public static readonly Color DefaultPenColor = Colors.Black;
        public static readonly Color DefaultFillColor = Colors.Blue;

        public const double DefaultPenWidth = 1;
        #endregion

        #region Random Color Handling
        /// <summary>
        /// NOTICE: We need a thread local random to prevent excessive locking, and thread safety issues
        /// </summary>
        private static ThreadLocal<Random> RNGG = new ThreadLocal<Random>(() => new Random());

        /// <summary>
        /// Hue uses a golden ratio offset to provide better color spacing from previously selected colors.
        /// This is a HSV approach, which is arguably better than RGB, and parallels the use of HSV in the legend control.
        ///
        /// HSV/RGB conversions from: http://www.wikihow.com/Convert-from-RGB-to-HSV
        /// </summary>
        private static VectorSymbology RandomizeColorsHSV()
        {
            var random = RNGG.Value;

            // The hue is the random fraction shifted by 0.618... and wrapped to [0, 1) before
            // scaling to degrees. For example, NextDouble 0.5 gives 1.118 % 1 = 0.118, a hue of
            // about 42.5 degrees. Saturation 0.7 and value 0.85 are fixed, and the two hues are
            // drawn independently.
            var penColor = ConvertHsvToRgb((random.NextDouble() + 0.618033988749895) % 1 * 360, 0.7, 0.85);
            var fillColor = ConvertHsvToRgb((random.NextDouble() + 0.618033988749895) % 1 * 360, 0.7, 0.85);

            // Pen width is fixed at 1, with the default circle marker.
            return new VectorSymbology(penColor, 1, fillColor, PointSymbol.DefaultCircle);
        }

        private static VectorSymbology RandomizeColorsRGB()
        {
            var random = RNGG.Value;

            var r = (byte)random.Next(0, 256);
            var g = (byte)random.Next(0, 256);
            var b = (byte)random.Next(0, 256);

            //ensure at least one color is bright
            if ((r < 150) && (g < 150) && (b < 150))
            {
                var whichCol = random.Next(0, 3);

                if (whichCol == 0) r = (byte)random.Next(150, 256);
                else if (whichCol == 1) g = (byte)random.Next(150, 256);
                else b = (byte)random.Next(150, 256);
            }

            var penColor = Color.FromRgb(r, g, b);
            // The fill is the pen colour halved per channel, for example (200, 80, 40) gives (100,
            // 40, 20); FromRgb makes both colours opaque.
            var fillColor = Color.FromRgb((byte)(penColor.R * 0.5), (byte)(penColor.G * 0.5), (byte)(penColor.B * 0.5));

            return new VectorSymbology(penColor, 1, fillColor, PointSymbol.DefaultCircle);
        }

        /// <summary>
        /// Original conversion taken from:
        /// http://www.wikihow.com/Convert-from-RGB-to-HSV#RGB_to_HSV
        /// </summary>
        private static Color ConvertHsvToRgb(double h, double s, double v)
        {
            double r, g, b;

            // Zero saturation gives a grey with every channel equal to v.
            if (Math.Abs(s) < 1e-8)
            {
                r = g = b = v;
            }
            else
            {
                // h is in degrees; exactly 360 wraps to 0. Otherwise h becomes a sector number,
                // whose integer part selects the case below and whose fraction sets the blend
                // inside it.
                if (Math.Abs(h - 360) < 1e-8) h = 0;
                else h = h / 60;

                var i = (int)Math.Truncate(h);
                var frac = h - i;

                // x, y and z are the lowest, falling and rising channel levels in the sector.
                // Worked example: h 42.5, s 0.7, v 0.85 gives sector 0, frac 0.708, x 0.255 and z
                // 0.676, which scales to RGB (216, 172, 65).
                var x = v * (1 - s);
                var y = v * (1 - s * frac);
                var z = v * (1 - s * (1 - frac));

                switch (i)
                {
                    case 0:
                        r = v; g = z; b = x;
                        break;

                    case 1:
                        r = y; g = v; b = x;
                        break;

                    case 2:
                        r = x; g = v; b = z;
                        break;

                    case 3:
                        r = x; g = y; b = v;
                        break;

                    case 4:
                        r = z; g = x; b = v;
                        break;

                    // Sector 5 lands here, as does any value outside 0 to 4.
                    default:
                        r = v; g = x; b = y;
                        break;
                }
            }

            // Channels are truncated, not rounded, when scaled to bytes, and alpha is 255.
            return Color.FromRgb((byte)(r * 255), (byte)(g * 255), (byte)(b * 255));
        }

        /// <summary>
        /// Takes channels from 0 to 255 in r, b, g parameter order. Returns H in degrees [0, 360),
        /// S in [0, 1] and V as max / 255.
        /// </summary>
        private static HsvColor ConvertRgbToHsv(int r, int b, int g)
        {
            var min = (double)Math.Min(Math.Min(r, g), b);
            var max = (double)Math.Max(Math.Max(r, g), b);

            var delta = max - min;

            double s;
            if (Math.Abs(max) < 1e-8)
                s = 0;
            else
                s = delta / max;

            double h = 0;
            if (Math.Abs(s - 0) < 1e-8)
                h = 0;
            else
            {
                // delta is a double, so these divisions are not integer divisions. Worked example:
                // (200, 100, 50) gives max 200, delta 150, S 0.75 and H = (100 - 50) / 150 * 60 =
                // 20 degrees.
                if (Math.Abs(r - max) < 1e-8)
                    h = (g - b) / delta;
                else if (Math.Abs(g - max) < 1e-8)
                    h = 2 + (b - r) / delta;
                else if (Math.Abs(b - max) < 1e-8)
                    h = 4 + (r - g) / delta ;

                h = h * 60;
                if (h < 0) h += 360;
            }

            return new HsvColor()
            {
                H = h,
                S = s,
                V = max / 255
            };
        }

        struct HsvColor
        {
            public double H;
            public double S;
            public double V;

            public HsvColor(double h, double s, double v)
            {
                H = h;
                S = s;
                V = v;
            }
        }
        #endregion

        /// <summary>
        /// This is independent of PointSymbol.Size; nothing here keeps the two in step.
        /// </summary>
        private int _pointSize = 3;
        private Color _penColor;
        private double _penWidth;
        private Color _fillColor;
        private PointSymbol _pointSymbol;

        public VectorSymbology(Color penColor, double penWidth, Color fillColor, PointSymbol pointsymbol)
        {
            PenColor = penColor;
            PenWidth = penWidth;
            FillColor = fillColor;
            PointSymbol = pointsymbol;
        }

        /// <summary>
        /// Pen, width and fill with the default circle point symbol.
        /// </summary>
        public VectorSymbology(Color edgeColor, double edgeWeight, Color fillColor = default)
            : this(edgeColor, edgeWeight, fillColor, PointSymbol.DefaultCircle)
        {
        }

        public static VectorSymbology DefaultSymbology()
        {
            return new VectorSymbology(DefaultPenColor, DefaultPenWidth, DefaultFillColor, PointSymbol.DefaultCircle);
        }

        public Color PenColor
        {
            get { return _penColor; }
            set
            {
                if (_penColor == value) return;

                _penColor = value;

                NotifyPropertyChanged();
            }
        }

        public double PenWidth
        {
            get { return _penWidth; }
            set
            {
                if (_penWidth == value) return;
                _penWidth = value;

                NotifyPropertyChanged();
            }
        }

        public Color FillColor
        {
            get { return _fillColor; }
            set
            {
                if (_fillColor == value) return;

                _fillColor = value;

                NotifyPropertyChanged();
            }
        }

        public PointSymbol PointSymbol
        {
            get { return _pointSymbol; }
            set
            {
                if (_pointSymbol == value) return;

                _pointSymbol = value;

                NotifyPropertyChanged();
            }
        }

        public int PointSize
        {
            get { return _pointSize; }
            set
            {
                if (_pointSize == value) return;
                _pointSize = value;

                NotifyPropertyChanged();
            }
        }

        /// <summary>
        /// The text emphasis kinds, as the integers that the canvases take.
        /// </summary>
        public static class TextEmphasisType
        {
            public const int None = 0;
            public const int Halo = 1;
            public const int Shadow = 2;
        }

        public bool IsDotted { get; set; }

        /// <summary>
        /// Dash and gap lengths; used only while IsDotted is true.
        /// </summary>
        public float[] DottedStrokeStyle { get; set; }

        public bool IsTranslated { get; set; }

        /// <summary>
        /// Offset of the drawing; used only while IsTranslated is true.
        /// </summary>
        public float[] Translation { get; set; }

        public Color HaloColor { get; set; }

        public float HaloThickness { get; set; }

        public bool HasShadow { get; set; }

        public string Font { get; set; }

        public int TextEmphasis { get; set; }

        public int TextMaxWidth { get; set; }

        /// <summary>
        /// A copy whose pen and fill colours are turned to grey of the same brightness; alpha and
        /// every other setting are kept.
        /// </summary>
        public VectorSymbology CloneDesaturated()
        {
            // MemberwiseClone is shallow, so the PointSymbol and the dash and translation arrays
            // are shared with the original. Clearing PropertyChanged stops the copy from notifying
            // the original's subscribers. The colour fields are written directly, so no event is
            // raised.
            var clone = (VectorSymbology)MemberwiseClone();
            clone.PropertyChanged = null;
            clone._penColor = Desaturate(PenColor);
            clone._fillColor = Desaturate(FillColor);
            return clone;
        }

        private static Color Desaturate(Color c)
        {
            // The arguments follow the r, b, g parameter order. With saturation forced to 0, every
            // channel becomes the largest input channel, so (200, 100, 50) becomes a grey near
            // (200, 200, 200).
            var hsv = ConvertRgbToHsv(c.R, c.B, c.G);
            var grey = ConvertHsvToRgb(hsv.H, 0, hsv.V);
            // The conversion always returns alpha 255, so the input's alpha is copied back onto
            // the local struct.
            grey.A = c.A;
            return grey;
        }

        public VectorSymbology GetHighlightSymbology()
        {
            var highlightPenColor = PenColor;
            // Color is a struct, so setting alpha on this copy leaves PenColor unchanged.
            highlightPenColor.A = 128;

            var highlightFillColor = FillColor;
            highlightFillColor.A = 128;

            // PointSymbol must be set. The marker is rebuilt at three times its size with the same
            // colours.
            var highlightPoint = PointSymbol.GetModified(PointSymbol.Size * 3);

            double highlightPenWidth;

            // Widths up to 1 are tripled; wider pens grow by 1.5 for each unit over 1. So 0.5
            // gives 1.5, 1 gives 3 and 3 gives 6, and the two branches meet at width 1.
            if (PenWidth <= 1) highlightPenWidth = PenWidth * 3;
            else
            {
                highlightPenWidth = 3 + ((PenWidth - 1) * 1.5);
            }

            return new VectorSymbology(highlightPenColor, highlightPenWidth, highlightFillColor, highlightPoint);
        }

    }
}
