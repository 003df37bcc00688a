/*
 * Maps each location to per-variable float values by classifying it with a base resampler and
 * looking the integer class up in each parameter's class-to-value dictionary. Override polygons
 * carry their own parameter sets: for a given variable, a polygon replaces the base value where it
 * covers the location and its lookup has a value other than -9999 for that class. Point sampling
 * scans polygons through PolygonsHighestToLowest and takes the first hit. Raster resampling first
 * writes base values, then paints polygons through PolygonsLowestToHighest so that a later-painted
 * polygon overwrites an earlier one. Class lookups and polygon-to-variable index grids are built
 * on first use and cached, and -9999 marks NoData throughout.
 */
using Geospatial.Rasters;
using Utility;
using Utility.Extensions;
using Geospatial.Vectors;
using Geospatial.PairedData;
using Geospatial.Rasterizers;
using System;
using System.Collections.Generic;
using System.Linq;
using Utility.Progress;

namespace Geospatial.Rasters.Classifications
{

    public class ParameterResampler : IBandedResampler<float>, IBlame
    {
        /// <summary>
        /// Pairs one override polygon with its sanitized parameters; both derived members are Lazy,
        /// so polygons never sampled cost no TIN or lookup construction.
        /// </summary>
        private struct PriorityPolygon
        {
            public readonly Polygon Polygon;

            public readonly ParameterSet Variables;

            /// <summary>
            /// Triangulated form of the polygon, used only for the point-in-polygon tests in
            /// SamplePoints and Blame; raster paths rasterize Polygon directly.
            /// </summary>
            public readonly Lazy<Tin> DevTin;

            /// <summary>
            /// One class-to-value dictionary per entry of Variables, in the same order, so an index
            /// taken from the polygon-variable map selects the matching lookup.
            /// </summary>
            public readonly Lazy<List<Dictionary<Int32, float>>> VariableIntMap;

            public PriorityPolygon(Polygon poly, ParameterSet variables, IClassification classification)
            {
                this.Polygon = poly;
                this.Variables = variables;
                this.DevTin = new Lazy<Tin>(() => poly.ComputeTin());
                this.VariableIntMap = new Lazy<List<Dictionary<Int32, Single>>>(() =>
                {
                    var map = new List<Dictionary<Int32, float>>(variables.Count);
                    for (int i = 0; i < variables.Count; i++)
                    {
                        map.Add(variables[i].GetIntegerLookup(classification));
                    }

                    return map;
                });
            }
        }

        /// <summary>
        /// Supplies the integer class for each point or cell, and the classifier that every lookup
        /// is keyed against.
        /// </summary>
        private readonly IClassificationResampler _baseRasterizer;

        private readonly ParameterSet _baseVariables;

        /// <summary>
        /// Entry p is the class lookup for _baseVariables[p]; GetIntegerLookup runs on the first
        /// read of Value.
        /// </summary>
        private readonly Lazy<List<Dictionary<Int32, Single>>> _baseVariableIntMap;

        /// <summary>
        /// Order is priority order as read by PolygonsHighestToLowest, which returns this list
        /// unchanged.
        /// </summary>
        private readonly List<PriorityPolygon> _priorityPolygons;

        /// <summary>
        /// Grid [base variable, polygon] holding the index of the same-named variable in that
        /// polygon's Variables, or -1 when the polygon lacks it; null until
        /// GetPolygonVariableMap(true) first runs.
        /// </summary>
        private Int32[,] _polyVarMapHL;

        /// <summary>
        /// Same grid as _polyVarMapHL but with columns in PolygonsLowestToHighest order, filled by
        /// GetPolygonVariableMap(false).
        /// </summary>
        private Int32[,] _polyVarMapLH;

        public Extent ValidExtent => _baseRasterizer.ValidExtent;

        /// <summary>
        /// Matches the -9999 literal the sampling and resampling code compares against directly.
        /// </summary>
        public Single? NoDataValue => -9999;

        public Int32 ProfileCount => _baseVariables.Count;

        public ParameterSet BaseVariables => _baseVariables;

        public List<String> ProfileNames => _baseVariables.Select(bv => bv.VariableName).ToList();

        private IList<PriorityPolygon> PolygonsHighestToLowest => _priorityPolygons;

        private IList<PriorityPolygon> PolygonsLowestToHighest => this._priorityPolygons.ReverseIndexing();

        public IClassification Classifier => _baseRasterizer.Classifier;

        public Boolean CanResampleInParallel => false;

        public ParameterResampler(IClassificationResampler baseRasterizer, Parameter baseVariable)
        {
            if(baseRasterizer == null)
            {
                throw new ArgumentNullException();
            }

            _baseRasterizer = baseRasterizer;

            if (baseVariable == null)
            {
                throw new ArgumentNullException();
            }

            // StripNoData is applied to the clone, not to the passed instance.
            var newParam = baseVariable.Clone();
            newParam.StripNoData();

            _baseVariables = new ParameterSet()
            {
                newParam,
            };

            _baseVariableIntMap = MakeBaseVariableIntMap(_baseVariables, baseRasterizer.Classifier);

            _priorityPolygons = new List<PriorityPolygon>();
        }

        public ParameterResampler(IClassificationResampler baseRasterizer, ParameterSet baseVariables)
        {
            if (baseRasterizer == null)
            {
                throw new ArgumentNullException();
            }

            _baseRasterizer = baseRasterizer;

            if (baseVariables == null)
            {
                throw new ArgumentNullException(nameof(baseVariables));
            }

            // GetSanitized yields a new set of cloned parameters with StripNoData applied to each.
            _baseVariables = baseVariables.GetSanitized();
            _baseVariableIntMap = MakeBaseVariableIntMap(_baseVariables, baseRasterizer.Classifier);

            _priorityPolygons = new List<PriorityPolygon>();
        }

        public ParameterResampler(IClassificationResampler baseRasterizer, ParameterSet baseVariables, List<ParameterizedPolygon> polygonOverrides)
        {
            if (baseRasterizer == null)
            {
                throw new ArgumentNullException();
            }
            _baseRasterizer = baseRasterizer;

            if (baseVariables == null)
            {
                throw new ArgumentNullException(nameof(baseVariables));
            }

            _baseVariables = baseVariables.GetSanitized();
            _baseVariableIntMap = MakeBaseVariableIntMap(_baseVariables, baseRasterizer.Classifier);

            _priorityPolygons = new List<PriorityPolygon>();

            // Overrides are stored in the order given, and that order is the priority order used
            // when sampling.
            for (int i = 0; i < polygonOverrides.Count; i++)
            {
                var polygonOverride = polygonOverrides[i];
                _priorityPolygons.Add(new PriorityPolygon(polygonOverride.Polygon, polygonOverride.ParameterSet.GetSanitized(), baseRasterizer.Classifier));
            }
        }

        /// <summary>
        /// Returned unevaluated so lookups are built on first use; the constructors call this
        /// before any sampling.
        /// </summary>
        private static Lazy<List<Dictionary<Int32, Single>>> MakeBaseVariableIntMap(ParameterSet variables, IClassification classification)
        {
            return new Lazy<List<Dictionary<Int32, float>>>(() =>
            {
                var map = new List<Dictionary<Int32, float>>(variables.Count);
                for (int i = 0; i < variables.Count; i++)
                {
                    map.Add(variables[i].GetIntegerLookup(classification));
                }

                return map;
            });
        }

        public Single[,] SamplePoints(IList<Point> points)
        {
            return SamplePoints(points, out _);
        }

        /// <summary>
        /// Result is [profile, point]; the base classes are also handed back so callers can see
        /// which class produced each value.
        /// </summary>
        public Single[,] SamplePoints(IList<Point> points, out Int32[] classifications)
        {
            var arrOut = new Single[ProfileCount, points.Count];

            classifications = _baseRasterizer.SamplePoints(points);

            var polyOverrides = PolygonsHighestToLowest;

            // Columns of this grid line up with polyOverrides, so index po refers to the same
            // polygon in both.
            var polyVarMap = GetPolygonVariableMap(true);

            for (int i = 0; i < points.Count; i++)
            {
                var pt = points[i];
                var cls = classifications[i];
                for (int p = 0; p < ProfileCount; p++)
                {
                    var didFind = false;
                    for (int po = 0; po < polyOverrides.Count; po++)
                    {
                        var varRef = polyVarMap[p, po];
                        // A -1 entry means this polygon has no variable of that name, so it cannot
                        // override this profile.
                        if (varRef == -1) continue;

                        var priorityPoly = polyOverrides[po];
                        // The class lookup is checked before the TIN containment test; a -9999
                        // override value is treated as absent, letting a lower-priority polygon or
                        // the base value supply the cell.
                        if (priorityPoly.VariableIntMap.Value[varRef].TryGetValue(cls, out Single val) && val != -9999 && priorityPoly.DevTin.Value.Contains(pt, 0.0))
                        {
                            arrOut[p, i] = val;
                            didFind = true;
                            break;
                        }
                    }

                    if (!didFind)
                    {
                        // Reached when no polygon both covers the point and has a usable value; a
                        // class missing from the base lookup yields -9999.
                        if (_baseVariableIntMap.Value[p].TryGetValue(cls, out Single baseValue))
                        {
                            arrOut[p, i] = baseValue;
                        }
                        else
                        {
                            arrOut[p, i] = -9999;
                        }
                    }
                }
            }

            return arrOut;
        }

        public void Blame(Point pt, ProgressReporter reporter)
        {
            // Reports step by step the same decision SamplePoints makes for one point, first
            // letting the base resampler report its own reasoning, indented, when it implements
            // IBlame; nothing is returned.
            reporter.ReportMessage($"{nameof(ParameterResampler)}: Querying {pt}");

            (_baseRasterizer as IBlame)?.Blame(pt, reporter.WithMessageModifier("   ", ""));

            var cls = _baseRasterizer.SamplePoint(pt);

            var polyOverrides = PolygonsHighestToLowest;
            
            var polyVarMap = GetPolygonVariableMap(true);

            reporter.ReportMessage($"Identified classification: {_baseRasterizer.Classifier.GetName(cls).InSingleQuotes()} ({cls}), Processing Variables...");
            for (int p = 0; p < ProfileCount; p++)
            {
                reporter.ReportMessage($"Processing {BaseVariables[p].VariableName}...");

                var didFind = false;
                for (int po = 0; po < polyOverrides.Count; po++)
                {
                    var varRef = polyVarMap[p, po];
                    if (varRef == -1)
                    {
                        reporter.ReportMessage($"Override Polygon{po.ToString().InSquareBrackets()} does not override this variable, skipping intersection check.");
                        continue;
                    }

                    var priorityPoly = polyOverrides[po];
                    var lookup = priorityPoly.VariableIntMap.Value[varRef];
                    var polygon = priorityPoly.DevTin.Value;

                    // Containment is tested before the lookup here so a covering polygon that
                    // lacks the class can be reported, yet the value chosen is the same as in
                    // SamplePoints.
                    if (polygon.Contains(pt, 0.0))
                    {
                        if (lookup.TryGetValue(cls, out Single val) && val != -9999)
                        {
                            reporter.ReportMessage($"Override Polygon{po.ToString().InSquareBrackets()} contains this point: {BaseVariables[p].VariableName}={val}");
                            didFind = true;
                            break;
                        }
                        else
                        {
                            reporter.ReportMessage($"Override Polygon{po.ToString().InSquareBrackets()} contains this point, but does not override this parameter. Continuing...");
                        }
                    }
                }

                if (!didFind)
                {
                    reporter.ReportMessage($"No override polygon found that has a value for this parameter.");
                    if (_baseVariableIntMap.Value[p].TryGetValue(cls, out Single baseValue))
                    {
                        reporter.ReportMessage($"Base Map: {BaseVariables[p].VariableName} = {baseValue}");
                    }
                    else
                    {
                        reporter.ReportMessage($"Base Map does not override this variable either, returning NoData.");
                    }
                }
            }
            reporter.ReportMessage(String.Empty);
            reporter.ReportMessage("* Please note that 'Base Map' could be a rollup/merging of several other Layers, but they've been merged for this sampler.");
        }

        public Dictionary<String, Single[]> SamplePointsMapped(IList<Point> points)
        {
            return SamplePointsMapped(points, out _);
        }

        public Dictionary<String, Single[]> SamplePointsMapped(IList<Point> points, out Int32[] classifications)
        {
            var samps = SamplePoints(points, out classifications);
            // Keys ignore case, so two profiles whose names differ only in case land on one key
            // and the later one wins.
            var outMap = new Dictionary<String, Single[]>(ProfileCount, StringComparer.OrdinalIgnoreCase);
            var profileNames = this.ProfileNames;
            for (int p = 0; p < ProfileCount; p++)
            {
                var outVals = new Single[points.Count];
                // Buffer.BlockCopy treats the 2D array as row-major bytes: with 3 points and p = 1
                // it starts at 1*3*4 = 12 bytes and copies 12 bytes, exactly row [1, 0..2].
                Buffer.BlockCopy(src: samps, srcOffset: p * points.Count * sizeof(Single), dst: outVals, dstOffset: 0, count: points.Count * sizeof(Single));
                outMap[profileNames[p]] = outVals;
            }
            return outMap;
        }

        public Single[] SamplePoints(IList<Point> points, Int32 profileIndex)
        {
            // All profiles are sampled, then only one row is kept.
            var fullTimeSeries = SamplePoints(points);
            var profile = new Single[points.Count];
            Buffer.BlockCopy(src: fullTimeSeries, srcOffset: profileIndex * points.Count * sizeof(Single), dst: profile, dstOffset: 0, count: points.Count * sizeof(Single));

            return profile;
        }

        public void Resample(ResampleArgs args, Int32 profileIndex, ref Single[] outData)
        {
            // -9999 is passed as the fill value for the buffer.
            args.EnsureBuffer(ref outData, this.NoDataValue.Value);

            var rasterCount = args.Raster.CellCount;

            var classes = new Int32[rasterCount];
            _baseRasterizer.Resample(args, ref classes);

            var lookup = _baseVariableIntMap.Value[profileIndex];
            // A ref parameter cannot be captured by a lambda, so the array is read into a local
            // that the delegates use.
            var outData2 = outData;
            Utility.Parallel.SmartFor(rasterCount, (start, end) =>
            {
                // The loop treats end as inclusive.
                for (int i = start; i <= end; i++)
                {
                    // Cells whose class has no base entry keep the fill value.
                    if (lookup.TryGetValue(classes[i], out Single val))
                    {
                        outData2[i] = val;
                    }
                }
            }, 4000);

            // Painting in this order makes each later polygon overwrite earlier ones where both
            // have a value.
            var polyOverrides = PolygonsLowestToHighest;
            var polyVarMap = GetPolygonVariableMap(false);

            var rasterizer = new PolygonRasterizer(args.Raster);
            for (int i = 0; i < polyOverrides.Count; i++)
            {
                var varRef = polyVarMap[profileIndex, i];
                if (varRef == -1) continue;

                var priorityPoly = polyOverrides[i];
                var classMap = priorityPoly.VariableIntMap.Value[varRef];

                // The callback receives the flat cell index of each covered cell; it writes only
                // where the polygon's lookup has a non -9999 value for that cell's class.
                rasterizer.Rasterize(priorityPoly.Polygon, idx =>
                {
                    var cls = classes[idx];
                    if (classMap.TryGetValue(cls, out Single val) && val != -9999)
                    {
                        outData2[idx] = val;
                    }
                });
            }
        }

        public void Resample(ResampleArgs args, ref Single[,] outData)
        {
            Resample(args, ref outData, out _);
        }

        /// <summary>
        /// Since ParameterSets contain Maybe fields, they can contain NoData values and targnulling can take place. However, you might want to identify what 
        /// overriding polygons overlap a particular region, and the size/extent of the polygon should be used in that determination, not the non-null values within 
        /// the polygon region. However, the ParameterResampler is not designed to produce values outside the polygon extent; and therefore the returned mean values contain
        /// implcit masking. You should shrink the rasterizer cell count to reduce the number of 'unknown/blank' cells that are used to make a determination on overlapping polygons.
        /// </summary>
        public bool SamplePolygon(Polygon pgon, Int32 rasterizerCellCount, out Dictionary<Int32, Single> classifierFractions, out Single[] perProfileWeightedAverage)
        {
            // The raster covers the polygon's extent with about rasterizerCellCount cells, and the
            // mask marks cells whose centre the polygon covers.
            var rastDef = RasterDefinition.ComputeRasterDefinition(pgon.ComputeExtent(), rasterizerCellCount);
            var mask = new Boolean[rastDef.CellCount];
            if (!pgon.Rasterize(rastDef, mask, rangeOption: PixelRangeOptions.CenterPixelCovered))
            {
                classifierFractions = null;
                perProfileWeightedAverage = null;
                return false;
            }

            var cellsCovered = 0;
            for (int i = 0; i < mask.Length; i++)
            {
                if (mask[i])
                {
                    ++cellsCovered;
                }
            }

            // A polygon too small to cover any cell centre yields false, which also keeps the
            // division below from running with zero.
            if (cellsCovered == 0)
            {
                classifierFractions = null;
                perProfileWeightedAverage = null;
                return false;
            }

            // Each covered cell gets equal weight; with 4 covered cells the weight is 0.25.
            var areaFraction = 1.0 / cellsCovered;

            Single[,] classResults = null;
            // The whole extent is resampled, and the mask then selects the cells inside the
            // polygon.
            this.Resample(new ResampleArgs(rastDef), ref classResults, out var classes);
            var sums = new Double[this.ProfileCount];
            var classMap = new Dictionary<Int32, Int32>();
            for (int i = 0; i < mask.Length; i++)
            {
                if (mask[i])
                {
                    for (int p = 0; p < this.ProfileCount; p++)
                    {
                        var val = classResults[p, i];
                        // A -9999 cell adds nothing but still counts in the divisor, so values 2,
                        // 4, NoData, NoData average to (2+4)/4 = 1.5.
                        if (val != -9999)
                        {
                            sums[p] += val * areaFraction;
                        }
                    }

                    var cls = classes[i];

                    // Counts covered cells per class, including classes that produced no values.
                    if (classMap.TryGetValue(cls, out var ct))
                    {
                        classMap[cls] = ct + 1;
                    }
                    else
                    {
                        classMap[cls] = 1;
                    }
                }
            }

            perProfileWeightedAverage = new Single[ProfileCount];
            for (int p = 0; p < ProfileCount; p++)
            {
                perProfileWeightedAverage[p] = (Single)sums[p];
            }

            classifierFractions = new Dictionary<Int32, Single>();

            foreach (var pair in classMap)
            {
                // Fraction of covered cells in each class; 3 of 4 cells in class 7 gives 0.75.
                classifierFractions.Add(pair.Key, 1.0f * pair.Value / cellsCovered);
            }

            return true;
        }

        public void Resample(ResampleArgs args, ref Single[,] outData, out Int32[] classes)
        {
            // Sets up the [profile, cell] buffer, passing ProfileCount and -9999 as the fill
            // value.
            args.EnsureTimeSeriesBuffer(ref outData, ProfileCount, NoDataValue.Value);
            
            var rasterCount = args.Raster.CellCount;

            classes = new Int32[rasterCount];
            // An out parameter cannot be captured by a lambda, so the delegates read the class
            // array through this local.
            var clsTmp = classes;
            _baseRasterizer.Resample(args, ref classes);

            var polyOverridesLH = PolygonsLowestToHighest;
            var polyVarMapLH = GetPolygonVariableMap(false);

            var rasterizer = new PolygonRasterizer(args.Raster);
            // For each profile, base values are written first, then polygons are painted over them
            // in the same order as the single-profile Resample.
            for (int pfIdx = 0; pfIdx < ProfileCount; pfIdx++)
            {
                var lookup = _baseVariableIntMap.Value[pfIdx];
                var outData2 = outData;
                Utility.Parallel.SmartFor(rasterCount, (start, end) =>
                {
                    for (int i = start; i <= end; i++)
                    {
                        if (lookup.TryGetValue(clsTmp[i], out Single val))
                        {
                            outData2[pfIdx, i] = val;
                        }
                    }
                }, 4000);

                for (int i = 0; i < polyOverridesLH.Count; i++)
                {
                    var varRef = polyVarMapLH[pfIdx, i];
                    if (varRef == -1) continue;

                    var priorityPoly = polyOverridesLH[i];
                    var classMap = priorityPoly.VariableIntMap.Value[varRef];

                    rasterizer.Rasterize(priorityPoly.Polygon, idx =>
                    {
                        var cls = clsTmp[idx];
                        if (classMap.TryGetValue(cls, out Single val) && val != -9999)
                        {
                            outData2[pfIdx, idx] = val;
                        }
                    });
                }
            }
        }

        /// <summary>
        /// Neither CutLines overload is supported; both throw.
        /// </summary>
        public IProfile<Single>[,] CutLines(IList<Polyline> lines)
        {
            throw new NotSupportedException();
        }

        public IProfile<Single>[] CutLines(IList<Polyline> lines, Int32 profileIndex)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Builds each direction's grid once and returns the cached array afterwards.
        /// </summary>
        private Int32[,] GetPolygonVariableMap(Boolean highToLow)
        {
            if (highToLow)
            {
                if (_polyVarMapHL == null)
                {
                    _polyVarMapHL = MakePolygonVariableMap(PolygonsHighestToLowest);
                }

                return _polyVarMapHL;
            }
            else
            {
                if (_polyVarMapLH == null)
                {
                    _polyVarMapLH = MakePolygonVariableMap(PolygonsLowestToHighest);
                }

                return _polyVarMapLH;
            }
        }

        /// <summary>
        /// Rows follow _baseVariables and columns follow the order of polys; names match ignoring
        /// case. For base [Roughness, Depth] and a polygon holding only [depth], the column reads
        /// -1 for Roughness and 0 for Depth.
        /// </summary>
        private Int32[,] MakePolygonVariableMap(IList<PriorityPolygon> polys)
        {
            // Sized with _priorityPolygons.Count, which equals polys.Count for both views callers
            // pass.
            var varMap = new Int32[_baseVariables.Count, _priorityPolygons.Count];

            for (int v = 0; v < _baseVariables.Count; v++)
            {
                var baseVar = _baseVariables[v];
                for (int p = 0; p < polys.Count; p++)
                {
                    varMap[v, p] = polys[p].Variables.FirstIndexOf(cv => cv.VariableName.Equals(baseVar.VariableName, StringComparison.OrdinalIgnoreCase));
                }
            }

            return varMap;
        }
    }
}
