/*
 * Maps each SymbolType value to a new provider that supplies that symbol's vertex points. Several
 * names differ between enum and provider: Cross maps to XPointProvider, Plus to
 * CrossPointProvider, and DiamondWithPoint, FourDiamonds, TwoRectangles and UpArrow map to the
 * diamond and arrow providers.
 */
using GARNEMEX.Plotting.SciChart2D.DataModel;
using System;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.PointMarkers.Providers
{
    public static class SymbolPointProviderConverter
    {
        /// <summary>
        /// Each call creates a new instance; no provider is cached or shared between callers.
        /// </summary>
        public static SymbolPointProvider ConvertFrom(SymbolType type)
        {
            // Every branch, default included, assigns this, so the method never returns null.
            SymbolPointProvider provider = null;
            switch (type)
            {
                // Circle shares the empty provider with None, so it yields no points from here.
                case SymbolType.None:
                case SymbolType.Circle:
                    provider = new NoPointProvider();
                    break;
                case SymbolType.Asterisk:
                    provider = new AsteriskPointProvider();
                    break;
                case SymbolType.Cross:
                    provider = new XPointProvider();
                    break;
                case SymbolType.DiamondWithPoint:
                    provider = new DiamondWithCirclePointProvider();
                    break;
                case SymbolType.FourDiamonds:
                    provider = new DiamondsInADiamondPointProvider();
                    break;
                case SymbolType.FourTriangles:
                    provider = new FourTriangleQuadPointProvider();
                    break;
                case SymbolType.HorizontalQuad:
                    provider = new HorizontalQuadPointProvider();
                    break;
                case SymbolType.Hourglass:
                    provider = new HourglassPointProvider();
                    break;
                case SymbolType.InverseTriangle:
                    provider = new InverseTrianglePointProvider();
                    break;
                case SymbolType.Plus:
                    provider = new CrossPointProvider();
                    break;
                case SymbolType.Square:
                    provider = new SquarePointProvider();
                    break;
                case SymbolType.Star:
                    provider = new StarPointProvider();
                    break;
                case SymbolType.Triangle:
                    provider = new TrianglePointProvider();
                    break;
                case SymbolType.TriangleWithThreeLines:
                    provider = new TriangleWithThreeLinesPointProvider();
                    break;
                case SymbolType.TwoRectanglesBackward:
                    provider = new BackwardDiamondRectanglePointProvider();
                    break;
                case SymbolType.TwoRectanglesForward:
                    provider = new ForwardDiamondRectanglePointProvider();
                    break;
                case SymbolType.UpArrow:
                    provider = new ArrowPointProvider();
                    break;
                case SymbolType.VerticalQuad:
                    provider = new VerticalQuadPointProvider();
                    break;
                // Values without a case are written to the console and fall back to the empty
                // provider instead of throwing.
                default:
                    Console.WriteLine("Unsupported Point Provider: " + type.ToString());
                    provider = new NoPointProvider();
                    break;
            }

            return provider;
        }

    }
}
