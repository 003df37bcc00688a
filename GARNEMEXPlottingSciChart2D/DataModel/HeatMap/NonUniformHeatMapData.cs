/*
 * Heat-map data whose cell coordinates come from functions that map an index to an X value and to
 * a Y value, rather than from a fixed start and step.
 */
using System;
using System.Xml.Serialization;
namespace GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap
{
    public class NonUniformHeatMapData<X, Y, Z> : GenericHeatMapData<X, Y, Z> where X : IComparable where Y : IComparable where Z : IComparable
    {
        /// <summary>
        /// Getter-only delegates, so XmlSerializer neither writes nor restores them, and an
        /// instance created by the parameterless constructor has null mappings.
        /// </summary>
        public Func<int,X> XMapping { get; }
        public Func<int,Y> YMapping { get; }

        public override bool IsUniform { get; } = false;

        [Obsolete("Used for XML Serialization")]
        protected NonUniformHeatMapData() :base() {}

        public NonUniformHeatMapData(string chartName, string seriesName, string xAxisName, string yAxisName, ColorPalette palette, Func<int, X> xMapping, Func<int, Y> yMapping) : base (chartName, seriesName, xAxisName, yAxisName, palette)
        {
            XMapping = xMapping;
            YMapping = yMapping;
        }
        protected NonUniformHeatMapData (NonUniformHeatMapData<X, Y, Z> lineData) : base (lineData)
        {
            // The copy shares the same delegate instances as the source.
            XMapping = lineData.XMapping;
            YMapping = lineData.YMapping;
        }
    }
}
