// Plain stand-in for the commercial chart renderer's data model: value ranges.
namespace SciChart.Data.Model
{
    public interface IRange : ICloneable
    {
        IComparable Min { get; set; }
        IComparable Max { get; set; }
        DoubleRange AsDoubleRange();
        IRange GrowBy(double minFraction, double maxFraction);
        IRange SetMinMax(double min, double max);
    }

    public interface IRange<T> : IRange where T : IComparable
    {
        new T Min { get; set; }
        new T Max { get; set; }
    }

    /// <summary>A closed range of doubles.</summary>
    public class DoubleRange : IRange<double>
    {
        public DoubleRange() { }
        public DoubleRange(double min, double max) { Min = min; Max = max; }

        public double Min { get; set; }
        public double Max { get; set; }
        IComparable IRange.Min { get => Min; set => Min = Convert.ToDouble(value); }
        IComparable IRange.Max { get => Max; set => Max = Convert.ToDouble(value); }

        public double Diff => Max - Min;

        public DoubleRange AsDoubleRange() => new DoubleRange(Min, Max);

        public IRange GrowBy(double minFraction, double maxFraction)
        {
            double diff = Max - Min;
            Min -= diff * minFraction;
            Max += diff * maxFraction;
            return this;
        }

        public IRange SetMinMax(double min, double max)
        {
            Min = min;
            Max = max;
            return this;
        }

        public object Clone() => new DoubleRange(Min, Max);

        public override string ToString() => $"[{Min}, {Max}]";
    }
}
