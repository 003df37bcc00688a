/*
 * Overlays a list of class-assigning polygons on an integer class raster, so that any pixel or
 * point inside a polygon takes that polygon's class instead of the raster's value. The polygon
 * list is kept highest priority first. Point queries scan it in that order and stop at the first
 * hit, while Resample and SamplePoints write from lowest to highest so that higher-priority
 * polygons overwrite lower ones. Each polygon carries a lazily built triangulation for exact
 * containment tests, with its bounding extent as a cheap prefilter. Area sampling is handed to
 * ClassificationRasterOperations, using a raster definition picked by RasterSelector.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using Geospatial.DataStructures;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility;
using Utility.DataStructures;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.Rasters.Classifications
{
    public class ClassificationResampler : IClassificationResampler, IBlame
    {
        private readonly IResample<int> _resampler;
        private readonly IClassification _classifier;
        /// <summary>
        /// Index 0 is the highest-priority polygon; PolygonsLowestToHighest walks the same list
        /// from the end.
        /// </summary>
        private readonly List<PriorityPolygon> _classifierPolygons;
        private readonly Extent _pgonExtents;

        private readonly Lazy<SpatialIndex<int>> _pgonSpIdx;

        public IClassification Classifier => _classifier;

        public IRasterSelector RasterSelector { get; set; } = new EqualDefinitionRasterSelector(10000);

        private IList<PriorityPolygon> PolygonsHighestToLowest => _classifierPolygons;
        private IList<PriorityPolygon> PolygonsLowestToHighest => _classifierPolygons.ReverseIndexing();
        /// <summary>
        /// Union of the polygons' extents and the wrapped resampler's extent, since polygon classes
        /// can reach beyond the raster's own data.
        /// </summary>
        public Extent ValidExtent { get; private set; }

        public int? NoDataValue => _resampler.NoDataValue;

        public ClassificationResampler(IResample<int> raster, IClassification classifier)
        {
            _resampler = raster ?? throw new ArgumentNullException(nameof(raster));
            _classifier = classifier ?? throw new ArgumentNullException(nameof(classifier));

            // With no polygons every overlay step below is skipped, and classes come only from the
            // raster.
            _classifierPolygons = new List<PriorityPolygon>();
            _pgonExtents = Extent.Union(_classifierPolygons.Select(a => a.Polygon));

            ValidExtent = Extent.Union(_pgonExtents, _resampler.ValidExtent);

            _pgonSpIdx = new Lazy<SpatialIndex<int>>(() =>
                SpatialIndex.FromPolygons(_classifierPolygons.Select(a => a.Polygon).ToList()));
        }

        public ClassificationResampler(IResample<int> raster, IList<Tuple<Polygon, int>> classifierPolygons, IClassification classifier)
        {
            _resampler = raster ?? throw new ArgumentNullException(nameof(raster));
            _classifier = classifier ?? throw new ArgumentNullException(nameof(classifier));
            // Each tuple becomes a PriorityPolygon in list order, so the first tuple has the
            // highest priority; a null list is treated as no polygons.
            _classifierPolygons = classifierPolygons?.Select(tup => new PriorityPolygon(tup.Item1, tup.Item2)).ToList()
                                  ?? new List<PriorityPolygon>();
            _pgonExtents = Extent.Union(_classifierPolygons.Select(a => a.Polygon));

            ValidExtent = Extent.Union(_pgonExtents, _resampler.ValidExtent);
            
            _pgonSpIdx = new Lazy<SpatialIndex<int>>(() =>
                SpatialIndex.FromPolygons(_classifierPolygons.Select(a => a.Polygon).ToList()));
        }

        public virtual HashSet<int> UniqueClassifications(Extent ext)
        {
            // Outside ValidExtent neither the raster nor any polygon can contribute, so the result
            // is empty.
            if (!ValidExtent.Overlaps(ext)) return new HashSet<int>();

            // Each thread gets its own set, so tile callbacks running on different threads never
            // add to the same HashSet; trackAllValues is true so the sets can be merged through
            // tlHS.Values afterwards.
            var tlHS = new ThreadLocal<HashSet<int>>(() => new HashSet<int>(), true);

            // A real raster is read tile by tile as stored; any other resampler is first resampled
            // onto a definition chosen by RasterSelector for this extent.
            if (_resampler is IRaster<int> raster)
            {
                TileOperations.ProcessTiled(raster, ext, true, (tileRD, tileData) =>
                {
                    var hash = tlHS.Value;
                    var unique = HashHelpers.ComputeHashSet(tileData);
                    hash.AddRange(unique);
                });
            }
            else
            {
                var mem = RasterSelector.GetAppropriateResampleRaster(ext);
                TileOperations.ProcessTiled(_resampler.AsRaster(mem), ext, true, (tileRD, tileData) =>
                {
                    var hash = tlHS.Value;
                    var unique = HashHelpers.ComputeHashSet(tileData);
                    hash.AddRange(unique);
                });
            }

            var total = new HashSet<int>();
            foreach (var hs in tlHS.Values)
            {
                total.AddRange(hs);
            }

            // Polygon classes are added only when the query extent reaches the polygons' combined
            // extent and, per polygon, its area actually intersects ext; classes already found
            // skip the intersection test.
            if (!ext.Overlaps(_pgonExtents)) return total;

            foreach (var prio in _classifierPolygons)
            {
                if (total.Contains(prio.Classifier)) continue;

                if (prio.Polygon.AreaIntersects(ext))
                {
                    total.Add(prio.Classifier);
                }
            }

            return total;
        }

        public Dictionary<int, double> SampleClassifications(Extent ext)
        {
            return SampleClassifications(Polygon.FromExtent(ext));
        }

        public Dictionary<int, double> SampleClassifications(Polygon polygon)
        {
            return ClassificationRasterOperations.SampleClassifications(this, polygon, RasterSelector.GetAppropriateResampleRaster(polygon));
        }

        public List<Dictionary<int, double>> SampleClassifications(IList<Polygon> polygons)
        {
            var items = new List<Dictionary<int, double>>(polygons.Count);
            foreach (var pgon in polygons)
            {
                items.Add(SampleClassifications(pgon));
            }

            return items;
        }

        public void Resample(ResampleArgs args, ref int[] outData)
        {
            // Class IDs are categorical, so the raster is always resampled with nearest neighbour;
            // interpolating between IDs would give values that belong to no class.
            _resampler.Resample(Sanitize(args), ref outData);

            if (_classifierPolygons.Count == 0) return;

            // A lambda can't capture a ref parameter, so the buffer is aliased into a local for
            // the rasterizer callback.
            var tmpBuf = outData;
            var rasterizer = new Rasterizers.PolygonRasterizer(args.Raster);
            // Lowest priority first, so where polygons overlap the highest-priority one writes
            // last and wins; e.g. with the list [P0 class 7, P1 class 3], a pixel inside both ends
            // as 7.
            foreach (var prio in PolygonsLowestToHighest)
            {
                rasterizer.Rasterize(prio.Polygon, px => tmpBuf[px] = prio.Classifier);
            }

            return;
        }

        public int SamplePoint(Point query)
        {
            // Returns the first containing polygon in priority order, which matches the overwrite
            // order of Resample and SamplePoints; each triangulation is built on first use.
            foreach (var prio in PolygonsHighestToLowest)
            {
                if (prio.DevTin.Value.ContainsPoint(query))
                {
                    return prio.Classifier;
                }
            }

            return _resampler.SamplePoint(query);
        }

        public int[] SamplePoints(IList<Point> points)
        {
            // Starts from the raster's values and overwrites them polygon by polygon, lowest
            // priority first, so the class of the highest-priority containing polygon is what
            // remains.
            var output = _resampler.SamplePoints(points);

            foreach (var prio in PolygonsLowestToHighest)
            {
                var ext = prio.Extent;
                var tin = prio.DevTin;
                for (int i = 0; i < points.Count; i++)
                {
                    var point = points[i];
                    // The extent check is a cheap bounding-box filter, and a polygon's
                    // triangulation is only built once some point falls inside its extent.
                    if (ext.Contains(point))
                    {
                        if (tin.Value.ContainsPoint(point))
                        {
                            output[i] = prio.Classifier;
                        }
                    }
                }
            }

            return output;
        }

        private static ResampleArgs Sanitize(ResampleArgs args)
        {
            // Any other mode is replaced by new args that hold only the raster definition and
            // Nearest mode.
            if (args.Mode == InterpolationMode.Nearest) return args;
            
            return new ResampleArgs(args.Raster, InterpolationMode.Nearest);
        }

        public void Blame(Point pt, ProgressReporter reporter)
        {
            reporter.ReportMessage("ClassificationResampler: Querying " + pt, MessageType.Diagnostic);
            // i becomes the 1-based rank in priority order, so the highest-priority polygon is
            // reported as #1.
            int i = 0;
            foreach (var prio in PolygonsHighestToLowest)
            {
                i++;
                if (prio.DevTin.Value.ContainsPoint(pt))
                {
                    var val = prio.Classifier;
                    reporter.ReportMessage(
                        $"The #{i} priority polygon contains this point. Class set to {val}, which maps to {Classifier.GetName(val).InSingleQuotes()}", MessageType.Diagnostic);
                    return;
                }
            }

            var rasterVal = _resampler.SamplePoint(pt);
            reporter.ReportMessage($"No classification polygon contains this point. Raster value is {rasterVal}, which maps to {Classifier.GetName(rasterVal).InSingleQuotes()}", MessageType.Diagnostic);
            return;
        }

        /// <summary>
        /// Holds a polygon with its class and cached extent. DevTin is a Lazy reference, so copies
        /// of the struct made by foreach share one triangulation, and it is computed at most once.
        /// </summary>
        private struct PriorityPolygon
        {
            public readonly Polygon Polygon;
            public readonly Extent Extent;
            public readonly int Classifier;
            public readonly Lazy<Tin> DevTin;
            
            public PriorityPolygon(Polygon poly, int classifier)
            {
                Polygon = poly;
                Extent = poly.Extent;
                Classifier = classifier;

                DevTin = new Lazy<Tin>(() => poly.ComputeTin());
            }
        }
    }
}
