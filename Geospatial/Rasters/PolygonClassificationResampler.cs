/*
 * Rasterizes a list of classified polygons into a grid of integer class IDs, or looks those IDs up
 * at points. The classification map turns each polygon's classification string into an ID, and 0
 * marks cells that no polygon covers. Polygons are applied in list order, so where they overlap
 * the later one wins. The version follows changes to the list, and the valid extent, the union of
 * all polygon extents, is taken from _extVer with that version.
 */
using Geospatial.Rasters.Classifications;
using Geospatial.Vectors;
using Geospatial.Vectors.Rasterizers;
using System.Collections.Generic;
using Utility;

namespace Geospatial.Rasters;

public class PolygonClassificationResampler : IResample<int>, ISpatialVersion
{
    private readonly List<PolygonClassifierMod> _mods;

    private CollectionVersionTracker _tracker;
    private Freezer _freezer;


    public IReadOnlyList<PolygonClassifierMod> Modifications => _mods;

    public int Count => _mods.Count;

    /// <summary>
    /// While frozen, returns the version captured by the freezer instead of the tracked one.
    /// </summary>
    public long VersionXY
    {
        get
        {
            if (_freezer.IsFrozen)
            {
                return _freezer.FrozenVersionXY;
            }
            return _tracker.GetVersion<PolygonClassifierMod>(Modifications);
        }
    }
    public void FreezeOne() => _freezer.FreezeOne(this);
    public void ThawOne() => _freezer.ThawOne();

    public Extent ValidExtent => _extVer.Get(VersionXY, ComputeExtent);


    /// <summary>
    /// Both constructors set this to 0, so class ID 0 is the unclassified value.
    /// </summary>
    public int? NoDataValue { get; }

    /// <summary>
    /// One rasterizer per thread, created on first use and reset to each new grid after that, so
    /// calls on different threads do not share one.
    /// </summary>
    private readonly ThreadLocal<PolygonRasterizer> _pgRasterizers = new();
    private readonly Versioned<Extent> _extVer = new();
    private readonly UniqueClassificationMap _classifier;

    public PolygonClassificationResampler(UniqueClassificationMap classifier)
    {
        NoDataValue = 0;
        _classifier = classifier;
        _mods = [];
    }
    public PolygonClassificationResampler(UniqueClassificationMap classifier, IEnumerable<PolygonClassifierMod> mods)
    {
        NoDataValue = 0;
        _classifier = classifier;
        _mods = [.. mods];
    }

    public void Add(Polygon pg, string classifier)
    {
        _mods.Add(new PolygonClassifierMod(pg, classifier));
    }
    public void Add(PolygonClassifierMod prm)
    {
        _mods.Add(prm);
    }

    public void Resample(ResampleArgs args, Memory<int> outData)
    {
        // Fill with new value (since the layer rasterizer may clear existing data)
        args.EnsureBuffer(outData, NoDataValue);

        // With no polygons, the buffer stays entirely filled with 0.
        if (Count == 0)
        {
            return;
        }

        var sampleExt = args.Raster.Extent;
        var validExt = ValidExtent;
        // Determine which polygons to include based on extent.

        var rasterDef = args.Raster;


        // Rasterizer for this thread
        var rasterizer = _pgRasterizers.Value;

        if (rasterizer is null)
        {
            rasterizer = new PolygonRasterizer(rasterDef);
            _pgRasterizers.Value = rasterizer;
        }
        else
        {
            rasterizer.Reset(rasterDef);
        }

        if (NoDataValue is null)
        {
            throw new Exception("Layer needs NoDataValue to resample correctly.");
        }
        var emptyVal = NoDataValue.Value;
        int sampleCols = rasterDef.Cols;

        {
            var classMapCount = Count;
            for (var i = 0; i < classMapCount; i++)
            {
                var mod = _mods[i];
                var classifier = mod.Classification;
                var idx = _classifier.GetBestID(classifier);


                var polygon = mod.Polygon;
                // Skips polygons whose extent misses the grid and those classified exactly
                // "NoData" (an ordinal, case-sensitive comparison), which leaves earlier values in
                // place.
                if (polygon.Extent.Overlaps(rasterDef.Extent) && !classifier.Equals("NoData"))
                {
                    var data = (args.Raster.Cols, idx, outData);
                    // The callback is static and gets its state as a tuple, so no closure is
                    // captured per polygon. It receives a row and an inclusive column span.
                    // Example: with 100 columns, row 3 and columns 10 to 14 fill cells 310 to 314.
                    rasterizer!.Rasterize(mod.Polygon, data, static (row, start, stop, data) =>
                    {
                        var cols = data.Cols;
                        int startIdx = row * cols + start;
                        var width = stop - start + 1;

                        Span<int> rowBuffer = data.outData.Span.Slice(startIdx, width);

                        rowBuffer.Fill(data.idx); // only touches changed area
                    });
                }
            }
        };

    }

    public void SamplePoints(Memory<Point> points, Memory<int> outData, SamplingParams sampleParams = default)
    {
        var modCount = Count;
        var ptCount = points.Length;

        var pointSpan = points.Span;
        var dataSpan = outData.Span;

        // Unlike Resample, outData is not pre-filled, so points inside no polygon keep the value
        // they came in with. Each point is tested against every polygon.
        for (var i = 0; i < modCount; i++)
        {
            var mod = Modifications[i];
            if (mod.Classification.Equals("NoData"))
            {
                continue;
            }

            var classMap = _classifier.GetBestID(mod.Classification);
            var pg = mod.Polygon;

            for (var j = 0; j < ptCount; j++)
            {
                if (pg.Contains(pointSpan[j]))
                {
                    dataSpan[j] = classMap;
                }
            }
        }
    }

    private Extent ComputeExtent()
    {
        return Extent.Union(_mods.Select(m => m.Extent));
    }

}
