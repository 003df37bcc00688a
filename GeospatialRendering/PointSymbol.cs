/*
 * Describes a point marker by shape, pixel size, outline colour and fill colour, and draws it. The
 * constructor renders the marker once into a square sprite of Size pixels. Plot stamps that sprite
 * centred on a point, and TryPlotMasked avoids overlaps by reading and marking a caller-owned byte
 * mask. Instances do not change after construction; the GetModified overloads return new symbols,
 * each with its own sprite.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Drawing.Drawing2D;

namespace Geospatial.Rendering
{
    public class PointSymbol
    {
        private const string PointSymbolTag = "PointSymbol";
        private const string TypeTag = "Type";
        private const string SizeTag = "Size";
        private const string OutlineATag = "pA";
        private const string OutlineRTag = "pR";
        private const string OutlineGTag = "pG";
        private const string OutlineBTag = "pB";
        private const string FillATag = "bA";
        private const string FillRTag = "bR";
        private const string FillGTag = "bG";
        private const string FillBTag = "bB";

        public static readonly PointSymbol DefaultCircle = new PointSymbol(PointSymbolType.Circle, 7, Color.Black, Color.Black);
        public static readonly PointSymbol DefaultXSIS = new PointSymbol(PointSymbolType.Circle, 6, Color.Black, Color.Aqua);
        public static readonly PointSymbol DefaultLeveePoints = new PointSymbol(PointSymbolType.Square, 6, Color.Black, Color.Purple);

        public static List<string> Names { get; } = new List<string> {
            "Square",
            "Circle",
            "Cross",
            "Diamond",
            "X",
            "Triangle"
        };

        /// <summary>
        /// Built by EnsureSprite in the constructor; Plot relies on it being set.
        /// </summary>
        private Bitmap _sprite;

        public PointSymbolType SymbolType { get; }

        public int Size { get; }

        public Color OutlineColor { get; }

        public Color FillColor { get; }

        public PointSymbol(PointSymbolType pointSymbolType, int ptSize, Color outlineColor, Color fillColor)
        {
            SymbolType = pointSymbolType;
            Size = ptSize;
            OutlineColor = outlineColor;
            FillColor = fillColor;

            EnsureSprite();
        }

        public PointSymbol GetModified(Color newOutlineColor, Color newFillColor) => new PointSymbol(SymbolType, Size, newOutlineColor, newFillColor);

        public PointSymbol GetModified(Color newColor) => new PointSymbol(SymbolType, Size, newColor, newColor);

        public PointSymbol GetModified(int newSize) => new PointSymbol(SymbolType, newSize, OutlineColor, FillColor);

        public void Plot(Graphics g, Rectangle rect)
        {
            // Integer division finds the centre: a rectangle at Left 20 with Width 10 gives x 25.
            var x = rect.Left + (rect.Width / 2);
            var y = rect.Top + (rect.Height / 2);

            Plot(g, x, y);
        }

        public void Plot(Graphics g, int x, int y)
        {
            // The half-size offset centres the sprite. For Size 7 the offset is 3, so the sprite
            // covers x-3 to x+3.
            g.DrawImageUnscaled(_sprite, x - (Size / 2), y - (Size / 2));
        }

        /// <summary>
        /// If the given cells in the mask are unfilled, then plot this point symbol and mark the cells as filled
        /// </summary>
        public void TryPlotMasked(Graphics g, int x, int y, byte[,] mask)
        {
            if (x < 0 || x >= mask.GetLength(1)) return;
            if (y < 0 || y >= mask.GetLength(0)) return;

            // Only the centre cell is tested, so a symbol whose edges overlap earlier marks is
            // still drawn.
            if (mask[y, x] > 0) return;

            Plot(g, x, y);

            // This marks a square of 2 * floor(Size / 2) + 1 cells per side, for example 7 by 7
            // for Size 6 or 7. The square is clipped to the mask edges, so points near the border
            // are still recorded.
            var sqrOffset = Convert.ToInt32(Math.Floor(Size / 2d));

            for (int ty = y - sqrOffset; ty <= y + sqrOffset; ty++)
            {
                for (int tx = x - sqrOffset; tx <= x + sqrOffset; tx++)
                {
                    if (ty < 0 || tx < 0) continue;
                    if (ty >= mask.GetLength(0)) continue;
                    if (tx >= mask.GetLength(1)) continue;

                    mask[ty, tx] = 1;
                }
            }
        }

        private void EnsureSprite()
        {
            if (_sprite == null)
            {
                var ptSize = Size;
                var halfPtSize = ptSize / 2;

                _sprite = new Bitmap(ptSize, ptSize);

                var pen = new Pen(OutlineColor);
                var brush = new SolidBrush(FillColor);

                using (var g = Graphics.FromImage(_sprite))
                {
                    // The transparent background lets only the shape show when the sprite is
                    // stamped onto a map.
                    g.Clear(Color.Transparent);

                    switch (SymbolType)
                    {
                        case PointSymbolType.Square:
                            // The shape is sized ptSize - 1 because a GDI+ rectangle or ellipse
                            // outline of that width covers ptSize pixels.
                            g.FillRectangle(brush, 0, 0, ptSize - 1, ptSize - 1);
                            g.DrawRectangle(pen, 0, 0, ptSize - 1, ptSize - 1);
                            break;
                        case PointSymbolType.Circle:
                            g.FillEllipse(brush, 0, 0, ptSize - 1, ptSize - 1);
                            g.DrawEllipse(pen, 0, 0, ptSize - 1, ptSize - 1);
                            break;
                        case PointSymbolType.Cross:
                            g.DrawLine(pen, halfPtSize, 0, halfPtSize, ptSize);
                            g.DrawLine(pen, 0, halfPtSize, ptSize, halfPtSize);
                            break;
                        case PointSymbolType.Diamond:
                            using (var path = new GraphicsPath())
                            {
                                // Consecutive AddLine calls join into one figure, and CloseFigure
                                // adds the edge back to the top, giving corners at top, right,
                                // bottom and left.
                                path.AddLine(halfPtSize, 0, halfPtSize * 2, halfPtSize);
                                path.AddLine(halfPtSize, halfPtSize * 2, 0, halfPtSize);
                                path.CloseFigure();

                                g.FillPath(brush, path);
                                g.DrawPath(pen, path);
                            }
                            break;
                        case PointSymbolType.X:
                            g.DrawLine(pen, 0, 0, ptSize - 1, ptSize - 1);
                            g.DrawLine(pen, 0, ptSize - 1, ptSize - 1, 0);
                            break;
                        case PointSymbolType.Triangle:
                            // The triangle, cross and X are outlines only and never use FillColor.
                            g.DrawLine(pen, halfPtSize, 0, ptSize - 1, ptSize - 1);
                            g.DrawLine(pen, ptSize - 1, ptSize - 1, 1, ptSize - 1);
                            g.DrawLine(pen, 1, ptSize - 1, halfPtSize, 0);
                            break;
                    }
                }
            }
        }

        public bool Matches(PointSymbol other)
        {
            // Only shape and size are compared, so two symbols that differ only in colour still
            // match.
            if (SymbolType != other.SymbolType) return false;

            if (Size != other.Size) return false;

            return true;
        }
    }
}
