using GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability;

namespace PlottingTests;

public class ProbabilityAxisTests
{
    [Fact]
    public void NormalCdfAndItsInverseMatchTheTable()
    {
        var standard = new Computations(0.0, 1.0);

        Assert.Equal(0.8413, standard.GetCdf(1.0), 4);
        Assert.Equal(0.1587, standard.GetCdf(-1.0), 4);
        Assert.Equal(1.6449, standard.InvCdf(0.95), 4);
        Assert.Equal(double.NegativeInfinity, standard.InvCdf(0.0));
    }

    [Fact]
    public void PlacesProbabilitiesOnTheNormalScale()
    {
        // 0.01 to 0.99 over 200 pixels: the median sits in the middle, the ends at the edges, and
        // 0.1 lies nearer the middle than a linear scale would put it.
        var calculator = new ProbabilityNumericCoordinateCalculator(200, 0.01, 0.99, true, true, false);
        var flipped = new ProbabilityNumericCoordinateCalculator(200, 0.01, 0.99, true, true, true);

        Assert.Equal(100, calculator.GetCoordinate(0.5), 6);
        Assert.Equal(0, calculator.GetCoordinate(0.01), 6);
        Assert.Equal(200, calculator.GetCoordinate(0.99), 6);
        Assert.Equal(200 * (1 - 1.2816 / 2.3263) / 2, calculator.GetCoordinate(0.1), 1);
        Assert.Equal(200 - calculator.GetCoordinate(0.1), flipped.GetCoordinate(0.1), 6);
    }

    [Fact]
    public void ProbabilitiesPastTheStartOfTheViewportAreNotWrapped()
    {
        // After zooming in to 0.1 .. 0.9, a point at 0.05 lies before the start of the viewport
        // rather than near its far end; flipped, a point at 0.95 does.
        var calculator = new ProbabilityNumericCoordinateCalculator(200, 0.1, 0.9, true, true, false);
        var flipped = new ProbabilityNumericCoordinateCalculator(200, 0.1, 0.9, true, true, true);

        Assert.True(calculator.GetCoordinate(0.05) < 0);
        Assert.True(flipped.GetCoordinate(0.95) < 0);
    }
}
