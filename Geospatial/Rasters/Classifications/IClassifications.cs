/*
 * Declares a two-way map between integer class IDs and class names, and a resampler over integer
 * rasters that uses it.
 */
using System.Collections.Generic;
using Utility;
using Geospatial.Vectors;

namespace Geospatial.Rasters.Classifications
{
    public interface IClassification
    {
        int Count { get; }
        IReadOnlyCollection<int> IDs { get; }
        IReadOnlyCollection<string> Classes { get; }
        string GetName(int value);
        int GetID(string className);
        void Add(int id, string className);
        Dictionary<int, string> GetAllClassifications();
    }

    /// <summary>
    /// SampleClassifications returns a list of dictionaries keyed by class ID with double values,
    /// given a list of polygons.
    /// </summary>
    public interface IClassificationResampler : IResample<int>, ISurface<int>
    {
        IClassification Classifier { get; }
        List<Dictionary<int, double>> SampleClassifications(IList<Polygon> polygons);
    }
}
