/*
 * Checks that Sweeper2 fills missing entries by regression on the observed ones and counts the
 * pivots it skips.
 */
using System;
using System.Linq;
using Sweeper;
using Xunit;

public class Sweeper2Tests
{
    private static readonly double[] Covariances = { 4, 2, 3, 1, 0.5, 2 };
    private static readonly double[] Means = { 1, 2, 3 };
    private const double Missing = -999;

    [Fact]
    public void MakeCompleteImputesTheMissingEntriesByRegression()
    {
        var sweeper = new Sweeper2(3, Covariances, Means, Missing);
        double[] x = { 3, Missing, Missing };

        Assert.Equal(0, sweeper.MakeComplete(x));

        // Only x0 = 3 is observed, a deviation of 2. So x1 = 2 + (2/4)·2 = 3 and x2 = 3 + (1/4)·2
        // = 3.5, with residual variances 3 − 4/4 = 2 and 2 − 1/4 = 1.75.
        Assert.Equal(new[] { 3.0, 3.0, 3.5 }, x.Select(v => Math.Round(v, 12)));
        var rcov = new double[3];
        sweeper.ResidualCov(rcov);
        Assert.Equal(new[] { 2.0, 0.0, 1.75 }, rcov.Select(v => Math.Round(v, 12)));
        Assert.Equal(4.0, sweeper.GetDet(), 12);
    }

    [Fact]
    public void NearSingularPivotIsCountedAndSkipped()
    {
        var sweeper = new Sweeper2(3, Covariances, Means, Missing);
        sweeper.SetEps(5);
        double[] x = { 3, Missing, Missing };

        // The pivot 4 is below eps 5, so it is skipped and counted, and the determinant stays the
        // empty product 1.
        Assert.Equal(1, sweeper.MakeComplete(x));
        Assert.Equal(1.0, sweeper.GetDet());
    }
}
