/*
 * Resamples two integer class rasters over the same request and combines each pair of values into
 * one MergedClassification ID. As a result, every output pixel or point encodes the class from
 * input A together with the class from input B. Values are converted in parallel chunks after both
 * inputs have been sampled. Area sampling is handed to ClassificationRasterOperations using a
 * definition from RasterSelector. Blame reports each input's own diagnostics before the merged
 * pair.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using Geospatial.PairedData;
using Geospatial.Vectors;
using Utility;
using Utility.Extensions;
using Utility.Progress;

namespace Geospatial.Rasters.Classifications
{
    public class MergedClassificationResampler : IClassificationResampler, IBlame
    {
        private readonly IResample<int> _res1;
        private readonly IResample<int> _res2;

        private readonly MergedClassification _mergedClassifier;
        
        public Extent ValidExtent => _res1.ValidExtent.Union(_res2.ValidExtent);
        /// <summary>
        /// 0 is the merged classification's NoData ID.
        /// </summary>
        public int? NoDataValue => 0;

        public MergedClassification MergedClassifier => _mergedClassifier;

        public IClassification Classifier => _mergedClassifier;

        public IRasterSelector RasterSelector { get; set; } = new EqualDefinitionRasterSelector(10000);

        public MergedClassificationResampler(IResample<int> res1, IResample<int> res2, MergedClassification mergedClassifier)
        {
            _res1 = res1;
            _res2 = res2;
            _mergedClassifier = mergedClassifier;
        }

        public MergedClassificationResampler(IClassificationResampler res1, IClassificationResampler res2)
        {
            _res1 = res1;
            _res2 = res2;
            // res1 supplies classification A and res2 supplies classification B; this order fixes
            // which name comes first in merged names.
            _mergedClassifier = new MergedClassification(res1.Classifier, res2.Classifier);
        }

        public void Resample(ResampleArgs args, ref int[] outData)
        {
            args.EnsureBuffer(ref outData, this.NoDataValue ?? default);

            // Cloned so the caller's args are left unchanged when InitializeBufferToNoData is
            // turned off for the two inner resamples.
            ResampleArgs newArg = args.Clone();
            newArg.InitializeBufferToNoData = false;

            int[] buf1 = _res1.Resample(newArg);
            int[] buf2 = _res2.Resample(newArg);

            // Element i of the output combines element i of both input buffers.
            ConvertValues(buf1, buf2, outData);
        }

        public int[] SamplePoints(IList<Point> points)
        {
            var output = new int[points.Count];
            int[] input1 = _res1.SamplePoints(points);
            int[] input2 = _res2.SamplePoints(points);

            ConvertValues(input1, input2, output);
            return output;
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
                items.Add(this.SampleClassifications(pgon));
            }

            return items;
        }

        /// <summary>
        /// The length comes from v1, so v2 and output must hold at least as many elements; the loop
        /// treats fin as an inclusive end.
        /// </summary>
        private void ConvertValues(int[] v1, int[] v2, int[] output)
        {
            Utility.Parallel.SmartFor(v1.Length,
                (int start, int fin) =>
                {
                    for (int i = start; i <= fin; i++)
                    {
                        output[i] = _mergedClassifier.GetOutputID(v1[i], v2[i]);
                    }
                }, 4000);
        }

        public void Blame(Point pt, ProgressReporter reporter)
        {
            reporter.ReportMessage("MergedClassificationResampler: Querying " + pt, MessageType.Diagnostic);
            if (_res1 is IBlame b1)
            {
                b1.Blame(pt, reporter.WithMessageModifier("   (Input A) ", ""));
            }
            if (_res2 is IBlame b2)
            {
                b2.Blame(pt, reporter.WithMessageModifier("   (Input B) ", ""));
            }

            // Sampled again here because the nested Blame calls only report and return no values.
            var val1 = _res1.SamplePoint(pt);
            var val2 = _res2.SamplePoint(pt);

            var class1 = _mergedClassifier.ClassificationA.GetName(val1);
            var class2 = _mergedClassifier.ClassificationB.GetName(val2);


            reporter.ReportMessage($"Merged Classifier sampled: A = {class1} {val1.ToString().InParentheses()}, B = {class2} {val2.ToString().InParentheses()}", MessageType.Diagnostic);
        }
    }
}
