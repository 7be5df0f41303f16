/*
 * Checks CZenraraRanGen with values worked out by hand: the seeded integer stream follows MT19937,
 * normals come in cached pairs that reseeding clears, and the packed-triangle routines give
 * determinants, solves, whitened residuals and products.
 */
using System;
using ZenvoNix;
using Xunit;

public class CZenraraRanGenTests
{
    [Fact]
    public void SeededStreamGivesTheStandardMersenneTwisterSequence()
    {
        var generator = new CZenraraRanGen();
        // Seed 5489 is MT19937's default seed, and the expected uniform is the third integer
        // divided by 2^32.
        generator.Initialize(5489);
        Assert.Equal(3499211612u, generator.NextInt32());
        Assert.Equal(581869302u, generator.NextInt32());
        Assert.Equal(3890346734u / 4294967296.0, generator.NextUniform());

        generator.Initialize(5489);
        // Discarding 9999 draws makes the next integer the 10000th output of the seed-5489 stream.
        generator.TimingTest(9999);
        Assert.Equal(4123659995u, generator.NextInt32());
    }

    [Fact]
    public void NormalsCacheTheSecondDeviateUntilReseeded()
    {
        var generator = new CZenraraRanGen();
        generator.Initialize(17);
        double first = generator.NextNormal();
        Assert.True(generator.BoxMuellerLeftOver());
        double second = generator.NextNormal();
        Assert.False(generator.BoxMuellerLeftOver());
        Assert.NotEqual(first, second);

        generator.NextNormal();
        // The third draw leaves a spare. Reseeding must drop it, or the replay would not start
        // again from the first value.
        generator.Initialize(17);
        Assert.False(generator.BoxMuellerLeftOver());
        Assert.Equal(first, generator.NextNormal());
        Assert.Equal(second, generator.NextNormal());
    }

    [Fact]
    public void PopulationGivesTheSquareRootOfItsDeterminant()
    {
        var generator = new CZenraraRanGen();
        // [[4,2],[2,3]] has determinant 12 − 4 = 8, and the diagonal of its factor gives 2·√2 =
        // √8.
        Assert.Equal(0, generator.SpecifyPopulation(new double[] { 4, 2, 3 }));
        Assert.Equal(Math.Sqrt(8), generator.SqrDeterminant(), 12);

        Assert.Equal(0, generator.SpecifyPopulation(new double[] { 4, 2, 3, 1, 0.5, 2 }, new double[] { 1, 2, 3 }));
        Assert.Equal(Math.Sqrt(14), generator.SqrDeterminant(), 12);

        // A first pivot below eps is skipped; the last diagonal still gets its square root.
        Assert.Equal(0, generator.SpecifyPopulation(new double[] { 1e-16, 0, 4 }));
        // 2e-16 is the unrooted 1e-16 times √4 = 2.
        Assert.Equal(2e-16, generator.SqrDeterminant());

        // Four entries cannot form a packed triangle, whose lengths run 1, 3, 6 and so on.
        Assert.NotEqual(0, generator.SpecifyPopulation(new double[] { 4, 2, 3, 1 }));
    }

    [Fact]
    public void InstantSolveSubstitutesForwardAndFlagsAZeroDiagonal()
    {
        var generator = new CZenraraRanGen();
        int errorflag = 0;
        double[] x = { 4, 10 };
        // With the factor [[2,0],[1,4]]: x0 = 4/2 = 2, then x1 = (10 − 1·2)/4 = 2, written over x.
        generator.InstantSolve(2, new double[] { 2, 1, 4 }, x, ref errorflag);
        Assert.Equal(0, errorflag);
        Assert.Equal(new double[] { 2, 2 }, x);

        generator.InstantSolve(2, new double[] { 2, 1, 0 }, new double[] { 4, 10 }, ref errorflag);
        Assert.Equal(1, errorflag);
    }

    [Fact]
    public void MahalanobisD2IsTheSquaredLengthOfTheWhitenedResidual()
    {
        var generator = new CZenraraRanGen();
        double d2 = 0;
        int errorflag = 0;
        double[] x = { 5, 4 };
        // The residual (4,3), divided by the diagonal (2,1), gives (2,3), which stays in x; then 4
        // + 9 = 13.
        generator.MahalanobisD2(2, new double[] { 2, 0, 1 }, new double[] { 1, 1 }, x, ref d2, ref errorflag);
        Assert.Equal(0, errorflag);
        Assert.Equal(new double[] { 2, 3 }, x);
        Assert.Equal(13.0, d2);
    }

    [Fact]
    public void SVMultMultipliesByAPackedSymmetricMatrix()
    {
        var generator = new CZenraraRanGen();
        var result = new double[3];
        // These are the row sums of [[4,2,1],[2,3,0.5],[1,0.5,2]].
        generator.SVMult(3, new double[] { 4, 2, 3, 1, 0.5, 2 }, new double[] { 1, 1, 1 }, result);
        Assert.Equal(new double[] { 7, 5.5, 3.5 }, result);
    }
}
