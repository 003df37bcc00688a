/*
 * Holds TIN and pyramid-raster height sources and indexes them spatially for fast lookup. Each
 * source gets a priority equal to the number of sources added before it, so TINs and rasters share
 * one numbering: adding a TIN, then a raster, then a TIN gives 0, 1 and 2. Every Add rebuilds the
 * whole index from scratch over the union of all source extents. For each TIN, each index bin the
 * TIN touches receives a Layer that carries the TIN's priority and its coverage of that bin. For
 * rasters, the code walks every tile of every pyramid level.
 */
namespace Geospatial.Vectors;
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.DataStructures;
using Geospatial.Rasters;

/// <summary>
/// Used to accelerate lookups of Surface height 
/// </summary>
public class SurfaceQuery
{
    /// <summary>
    /// 4*1024 gives a target of 4096 bins.
    /// </summary>
    public int TargetSpatialIndexBinCount() => 4*1024;
    public SpatialIndex<Layer> SpatialIndex => _spIdx;
    private SpatialIndex<Layer> _spIdx = null!;
    public struct Layer
    {
        public FilePyramidTileIndex Element;
        public SpatialCoverage Coverage;

        /// <summary>
        /// TIN layers pass the priority as the element index, with pyramid level and tile both set
        /// to 0.
        /// </summary>
        public Layer(int elementIdx, int pyramidLvl, int tileIdx, SpatialCoverage cov)
        {
            Element = new FilePyramidTileIndex(elementIdx, pyramidLvl, tileIdx);
            Coverage = cov;
        }
    }

    /// <summary>
    /// Read before each insert, this is the new source's priority.
    /// </summary>
    private int Count => _tins.Count + _rasters.Count;
    private readonly List<TinWrapper> _tins = new();
    private readonly List<RasterWrapper> _rasters = new();
    public SurfaceQuery(Extent? seedExtent = null)
    {

    }

    public void Add(ComplexPolygon cpg)
    {
        // The TIN is triangulated from the polygon's perimeter, and its stored extent comes from
        // the polygon, not from the resulting TIN.
        var tf = new DelaunayTinFactory(null);
        tf.AddPerimeter(cpg);
        var tin = tf.ComputeTIN(null);
        var ext = cpg.Extent; 
        _tins.Add(new TinWrapper(tin, ext, Count));
        Rebuild();
    }

    public void Add(Tin tin)
    {
        _tins.Add(new TinWrapper(tin, tin.Extent, Count));
        Rebuild();
    }

    public void Add<T>(IPyramidTileProvider<T> raster, Func<PyramidTileIndex, SpatialCoverage> tileDataCoverage) where T:unmanaged, IEquatable<T>
    {
        _rasters.Add(new RasterWrapper(raster.PyramidLevel.Select(pl =>pl.TiledRasterDefinition).ToArray(),
                                       tileDataCoverage, Count));
        Rebuild();
    }

    private void Rebuild()
    {
        var seedExt = Extent.Union(_tins.Select(t => t.Extent));
        seedExt = Extent.Union(seedExt, Extent.Union(_rasters.Select(r => r.Extent)));

        // A 1.01 ratio about the center enlarges the extent slightly so that source edges lie
        // inside the index rather than on its border.
        seedExt = seedExt.RatioAroundCenter(1.01);

        _spIdx = new SpatialIndex<Layer>(seedExt, TargetSpatialIndexBinCount());
        var sRat = _spIdx.Raster;

        for (int i=0;i<_tins.Count;i++)
        {
            var tw = _tins[i];
            var ext = tw.Extent;
            var tin = tw.Tin;
            var pri = tw.Priority;

            // The partial-coverage option includes every bin that the TIN extent touches, even
            // slightly.
            var pr = sRat.GetPixelRange(ext, PixelRangeOptions.PartialPixelCovered);
            for (int r = pr.MinRow; r <= pr.MaxRow; r++)
            {
                for (int c = pr.MinCol; c <= pr.MaxCol; c++)
                {
                    var idx = sRat.CellIndex(r, c);
                    var ex = sRat.CellExtent(r, c);

                    // The TIN is asked how much of this bin's extent it covers, and bins where it
                    // has no data get no Layer.
                    var cov = tin.ExtentCoverage(ex);
                    if (cov != SpatialCoverage.None)
                    {
                        _spIdx.Bins[idx].Add(new Layer(pri, 0, 0, cov));
                    }
                }
            }
        }

        for (int i=0;i<_rasters.Count;i++)
        {
            var rw = _rasters[i];
            var pyramidTileDefs = rw.PyramidTileDefs;
            var pri = rw.Priority;

            // Each pyramid level has its own tile grid, and tiles are numbered from 0 up to that
            // level's CellCount.
            for (int pyrLvl = 0; pyrLvl < pyramidTileDefs.Count; pyrLvl++)
            {
                var lvl = pyramidTileDefs[pyrLvl];
                for (int tileIdx = 0; tileIdx < lvl.CellCount; tileIdx++)
                {
                    var tileEx = lvl.CellExtent(tileIdx);
                    var tileDataCov = rw.TileDataCoverage(new PyramidTileIndex(pyrLvl, tileIdx));

                    var completeRngInQueryBin = _spIdx.Raster.GetPixelRange(tileEx, PixelRangeOptions.CompletePixelCovered);
                    var partialRngInQueryBin = _spIdx.Raster.GetPixelRange(tileEx, PixelRangeOptions.PartialPixelCovered);
                }
            }
        }
    }

    struct TinWrapper
    {
        public Tin Tin;
        public int Priority;
        public Extent Extent;

        public TinWrapper(Tin tin, Extent ext, int priority)
        {
            Tin = tin;
            Extent = ext;
            Priority = priority;
        }
    }

    struct RasterWrapper
    {
        public IList<RasterDefinition> PyramidTileDefs;
        public Func<PyramidTileIndex, SpatialCoverage> TileDataCoverage;
        public int Priority;
        public Extent Extent;

        public RasterWrapper(IList<RasterDefinition> pyramidTileDefs, Func<PyramidTileIndex, SpatialCoverage> tileDataCoverage, int priority)
        {
            PyramidTileDefs = pyramidTileDefs;
            // The extent is taken from the first pyramid level, so an empty level list makes
            // First() throw.
            Extent = pyramidTileDefs.First().Extent;
            TileDataCoverage = tileDataCoverage;
            Priority = priority;
        }
    }
}
