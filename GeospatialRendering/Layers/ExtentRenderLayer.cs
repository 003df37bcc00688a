/*
 * Draws a list of rectangles as outlines and answers hit tests against them. Rendering skips the
 * request when the union of all rectangles misses the view. Otherwise it rasterizes the four walls
 * of each rectangle into the integer scratch buffer in the pen colour, and splats that buffer only
 * if some cell was painted. Thin pens draw each wall as a line, and wider pens fill a quad around
 * it. The spatial index is built from the same list, and hit tests read positions in that list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.Rasterizers;
using Geospatial.Vectors;
using Utility.Extensions;

namespace Geospatial.Rendering.Layers
{
    public class ExtentRenderLayer : VectorRenderLayer
    {
        /// <summary>
        /// Private copy of the constructor's list; hit-test candidate numbers are used directly as
        /// positions in it.
        /// </summary>
        private IList<Extent> _extents;

        /// <summary>
        /// Recomputed as the union of every extent on each access, not cached.
        /// </summary>
        public override Extent ValidExtent => Extent.Union(_extents);

        public ExtentRenderLayer(IList<Extent> extents)
        {
            _extents = extents.ToList();
        }

        protected override bool RenderInternal(PlotRequest request)
        {
            if (!ValidExtent.Overlaps(request.RasterQuery.Extent))
                return false;

            var keys = Enumerable.Range(0, _extents.Count);

            using var arrHandle = request.IntegerScratchSpace.Acquire();
            var clr = VectorSymbology.PenColor.ToARGB();
            var arr = arrHandle.Buffer;
            var anyPaint = false;

            if (VectorSymbology.PenWidth <= 1)
            {
                foreach (var k in keys)
                {
                    var env = _extents[k];

                    var topWall = env.TopWall;
                    topWall.Rasterize(request.RasterQuery, idx => { anyPaint = true; arr[idx] = clr; });

                    var bottomWall = env.BottomWall;
                    bottomWall.Rasterize(request.RasterQuery, idx => { anyPaint = true; arr[idx] = clr; });

                    var leftWall = env.LeftWall;
                    leftWall.Rasterize(request.RasterQuery, idx => { anyPaint = true; arr[idx] = clr; });

                    var rightWall = env.RightWall;
                    rightWall.Rasterize(request.RasterQuery, idx => { anyPaint = true; arr[idx] = clr; });
                }
            }
            else
            {
                var ph = new PolygonRasterizer(request.RasterQuery);
                // Half the pen width in map units, applied to each side of a wall: pen width 3
                // with cell size 2 gives 3 units per side, a band 6 units or three cells wide.
                var offset = VectorSymbology.PenWidth * request.RasterQuery.CellSize / 2;
                foreach (var k in keys)
                {
                    var env = _extents[k];

                    foreach (var baseSeg in new[] { env.TopWall, env.BottomWall, env.LeftWall, env.RightWall })
                    {
                        var segPlus = baseSeg.Offset(offset);
                        var segMinus = baseSeg.Offset(-offset);
                        // The corners run along one offset side and back along the other, so the
                        // quad's outline does not cross itself.
                        var lineStr = new Polygon(new[] { segPlus.A, segPlus.B, segMinus.B, segMinus.A });
                        ph.Rasterize(lineStr, idx => { anyPaint = true; arr[idx] = clr; });
                    }
                }
            }

            if (anyPaint)
            {
                request.Splat(arrHandle.Buffer);
                return true;
            }
            
            return false;
        }

        public override bool HitTest(int candidateIdx, HitTestArgs args)
        {
            // True anywhere inside the rectangle, not only on its drawn outline.
            return _extents[candidateIdx].Contains(args.QueryPoint);
        }

        protected override DataStructures.SpatialIndex<int> ComputeSpatialIndex()
        {
            return DataStructures.SpatialIndex.FromExtents(_extents);
        }

        public override bool Highlight(int idx, PlotRequest req)
        { return false; }
    }
}
