// Stand-in for the DSS library (not to be had): the record types that the callers read.
using System;

namespace Garnemex.Dss
{
    public enum RecordType
    {
        Unknown,
        TimeSeries,
        RegularTimeSeries,
        PairedData,
        Grid
    }

    public enum DssDataType
    {
        PER_AVER,
        PER_CUM,
        INST_VAL,
        INST_CUM
    }

    /// <summary>
    /// A gridded record. Cell origins are cell indexes and rows are stored bottom-up.
    /// </summary>
    public class Grid
    {
        public float CellSize { get; set; }
        public int NumberOfCellsX { get; set; }
        public int NumberOfCellsY { get; set; }
        public int LowerLeftCellX { get; set; }
        public int LowerLeftCellY { get; set; }
        public DssDataType DataType { get; set; }
        public string DataUnits { get; set; } = "";
        public string Units { get; set; } = "";
        public float NullValue { get; set; } = -9999f;
        public float UndefinedValue { get; set; } = float.MinValue;
        public string SRSDefinition { get; set; } = "";
        /// <summary>Null when the grid was read without its data.</summary>
        public float[] Data { get; set; }
    }

    public class TimeSeries
    {
        public DateTime[] Times { get; set; } = Array.Empty<DateTime>();
        public double[] Values { get; set; } = Array.Empty<double>();
        public string Units { get; set; } = "";
        public string DataType { get; set; } = "";
    }

    public class PairedData
    {
        public double[] Ordinates { get; set; } = Array.Empty<double>();
        /// <summary>One array of values per curve, each as long as Ordinates.</summary>
        public double[][] Values { get; set; } = Array.Empty<double[]>();
        public string TypeIndependent { get; set; } = "";
        public string TypeDependent { get; set; } = "";
        public string UnitsIndependent { get; set; } = "";
        public string UnitsDependent { get; set; } = "";
    }

    public static class TimeWindow
    {
        public enum TimeWindowBehavior
        {
            /// <summary>Keeps the values after the start and before the end; DateTime.MinValue leaves a side open.</summary>
            StrictlyInside
        }

        public enum ConsecutiveValueCompression
        {
            None
        }
    }
}
