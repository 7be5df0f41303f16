/*
 * Exercises Module1 against hand-worked or tabled values: distribution tails, a golden-section
 * search fed one trial at a time, checked file I/O and its error report, packed matrix algebra,
 * eigenvalues, a sort that carries companion arrays, and small random generators.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using AssMaster;
using Feb;
using PXMLPackager3;
using Xunit;

public unsafe class Module1DistributionTests
{
    [Fact]
    public void LogGamma()
    {
        // Γ(5) = 4! = 24.
        Assert.Equal(Math.Log(24), Module1.algamm(5), 7);
    }

    [Fact]
    public void IncompleteBetaAndBinomialTail()
    {
        var xo = new XmlOutputter();
        // I_0.4(2,3) = Σ over j = 2..4 of C(4,j)·0.4^j·0.6^(4−j) = 0.3456 + 0.1536 + 0.0256 =
        // 0.5248.
        Assert.Equal(0.5248, Module1.betai(2, 3, 0.4, xo), 7);
        // For ten fair trials, 1 − (1 + 10 + 45)/1024 = 0.9453125.
        Assert.Equal(0.9453125, Module1.binom(10, 3, 0.5, xo), 7);
        Assert.Equal(0.0, Module1.betai(2, 3, 0.0, xo));
        Assert.Equal(1.0, Module1.betai(2, 3, 1.0, xo));
        // Near the switch point the fraction needs about sqrt(a) terms and stops unconverged.
        Assert.Throws<QError>(() => Module1.betai(1e9, 1e9, 0.499999, xo));
    }

    [Fact]
    public void ChiSquareUpperTail()
    {
        // 3.841459 is the 95% point of chi-square on one degree of freedom.
        Assert.Equal(0.05, Module1.chi(3.841459, 1), 6);
        Assert.Equal(1.0, Module1.chi(0, 3));
        // On two degrees of freedom the upper tail is exp(−x/2), here exp(−15).
        Assert.Equal(Math.Exp(-15), Module1.chi(30, 2), 12);
    }

    [Fact]
    public void NoncentralChiSquare()
    {
        Assert.Equal(0.593405180083156, Module1.chinLeftTail(5, 3, 2), 5);
        Assert.Equal(1 - 0.593405180083156, Module1.chinRightTail(5, 3, 2), 5);
        // The third argument is the noncentrality. At 0 the left tail equals the central 1 − chi,
        // and the two tails always sum to 1.
        Assert.Equal(1 - Module1.chi(5, 3), Module1.chinLeftTail(5, 3, 0), 12);
        Assert.Equal(0.0, Module1.chinLeftTail(0, 3, 2));
        // The practical right tail equals the exact one for small arguments and equals
        // approx_chinonc for the large case.
        Assert.Equal(Module1.chinRightTail(5, 3, 2), Module1.practicalChinRightTail(5, 3, 2));
        Assert.Equal(0.288207183523045, Module1.approx_chinonc(10, 4, 4), 1);
        Assert.Equal(Module1.approx_chinonc(9000, 4, 6000), Module1.practicalChinRightTail(9000, 4, 6000));
    }

    [Fact]
    public void NormalDistributionAndItsInverse()
    {
        Assert.Equal(0.975, Module1.darea(1.959964), 6);
        Assert.Equal(0.025, Module1.darea(-1.959964), 6);
        // Nine decimals at z = 5 make sure the small upper tail of 2.87e-7 is not lost.
        Assert.Equal(1 - 2.866515718791939e-7, Module1.darea(5.0), 9);
        var xo = new XmlOutputter();
        Assert.Equal(1.959964, Module1.normdev1(0.975, xo), 6);
        Assert.Equal(-3.090232, Module1.normdev1(0.001, xo), 6);
        Assert.Equal(-7.941345326, Module1.normdev1(1e-15, xo), 8);

        // Probability 1 has no finite deviate, so a QError is raised, and its reason is also
        // written into xo.
        var error = Assert.Throws<QError>(() => Module1.normdev1(1.0, xo));
        var writer = new StringWriter();
        xo.Save(writer);
        Assert.Contains(error.ShowReason, writer.ToString());
        Assert.Contains("not between 0 and 1", error.ShowReason);
    }

    [Fact]
    public void GoldenSectionFindsTheMinimumOfAParabola()
    {
        Func<double, double> f = x => (x - 2) * (x - 2) + 1;
        var engine = new CEngine();
        double* a = stackalloc double[4];
        double* values = stackalloc double[4];
        double err;
        int low;
        double fc = f(0);
        // The first call, with trial 0 and f(0), starts the search and sets the engine's
        // constants. Each later call takes f at the trial it last returned and gives the next
        // trial, until err is at most 1e-8.
        Module1.golden(0, &fc, 0, a, values, &err, &low, 0, engine);
        double trial = 1.0;
        for (int i = 0; i < 200 && err > 1e-8; i++)
        {
            fc = f(trial);
            trial = Module1.golden(trial, &fc, 0, a, values, &err, &low, 0, engine);
        }
        Assert.True(err <= 1e-8);
        // a[low] must lie at the minimum x = 2, and golden_p1 must be 0.618…, the reciprocal of
        // the golden ratio.
        Assert.Equal(2.0, a[low], 6);
        Assert.Equal((Math.Sqrt(5) - 1) / 2, engine.golden_p1, 12);
    }
}

public unsafe class Module1FileTests
{
    [Fact]
    public void CheckedFileRoundTrip()
    {
        var xo = new XmlOutputter();
        char* message = Module1.CstrFromString("test");
        char* source = Module1.CstrFromString("Module1Tests.cs");
        string path = Path.GetTempFileName();
        var file = new JFILE();
        Module1.jfopen(&file, Module1.CstrFromString("w+b"), path, message, source, 1, xo);
        Assert.Equal(path, new string(file.name));

        double* data = stackalloc double[] { 1.5, 2.5, 3.5 };
        // Three doubles take 24 bytes. Seeking to byte 8 leaves two of them, so a read of three
        // returns 2, giving 2.5 and 3.5.
        Assert.Equal(3u, Module1.jfwrite(data, sizeof(double), 3, &file, message, source, 2, xo));
        Module1.jfseek(&file, sizeof(double), source, 3, xo);
        double* back = stackalloc double[3];
        Assert.Equal(2u, Module1.jfread(back, sizeof(double), 3, &file, message, source, 4, xo));
        Assert.Equal(2.5, back[0]);
        Assert.Equal(3.5, back[1]);
        // Closing sets the handle to 0, and closing the same JFILE a second time still returns 0.
        Assert.Equal(0, Module1.jfclose(&file, message, source, 5, xo));
        Assert.Equal(0, file.fp);
        Assert.Equal(0, Module1.jfclose(&file, message, source, 6, xo));
        Assert.Equal(24, new FileInfo(path).Length);
        File.Delete(path);
    }

    [Fact]
    public void OpeningAMissingFileReportsItsError()
    {
        var xo = new XmlOutputter();
        // The random directory name means the path cannot exist, so opening it for reading fails.
        string path = Path.Combine(Path.GetTempPath(), "missing-" + Guid.NewGuid(), "data.bin");
        JFILE* file = stackalloc JFILE[1];

        var error = Assert.Throws<QError>(() => Module1.jfopen(file, Module1.CstrFromString("rb"), path,
            Module1.CstrFromString("reading the data"), Module1.CstrFromString("source.c"), 7, xo));

        // The reason is the text of message 511 after its number, filled with the path, the source
        // file and the line. The caller's message also lands in the XML.
        Assert.StartsWith("An error occurred while attempting to open the file, " + path, error.ShowReason);
        Assert.Contains("at line 7", error.ShowReason);
        var writer = new StringWriter();
        xo.Save(writer);
        Assert.Contains("reading the data", writer.ToString());
    }
}

public unsafe class Module1AlgebraTests
{
    [Fact]
    public void PackedTriangularAlgebra()
    {
        double* lower = stackalloc double[] { 1, 2, 3 };
        double* x = stackalloc double[] { 1, 1 };
        // [[1,0],[2,3]]·(1,1) = (1,5), written over x.
        Module1.ltrivec(2, lower, x);
        Assert.Equal(new[] { 1.0, 5.0 }, new[] { x[0], x[1] });

        double* l = stackalloc double[] { 2, 1, 4 };
        // The inverse of [[2,0],[1,4]] is [[0.5,0],[−1/8,0.25]], packed the same way.
        Assert.Equal(0, Module1.ltrivers(2, l));
        Assert.Equal(new[] { 0.5, -0.125, 0.25 }, new[] { l[0], l[1], l[2] });

        double* v = stackalloc double[] { 1, 2, 3, 4, 5 };
        Module1.reverse_vector(v, 5);
        Assert.Equal(new[] { 5.0, 4, 3, 2, 1 }, new[] { v[0], v[1], v[2], v[3], v[4] });

        double* symmetric = stackalloc double[] { 1, 2, 3, 4, 5, 6 };
        // {1..6} packs [[1,2,4],[2,3,5],[4,5,6]]. Reversing both the row and the column order
        // gives the packed result {6,5,3,4,2,1}.
        Module1.flip_packed(symmetric, 3);
        Assert.Equal(new[] { 6.0, 5, 3, 4, 2, 1 }, new[] { symmetric[0], symmetric[1], symmetric[2], symmetric[3], symmetric[4], symmetric[5] });
    }

    [Fact]
    public void ReflectorsStoredBelowTheSubdiagonalAreScaledAndApplied()
    {
        // Columns 0 and 1 of a packed 4 by 4 matrix hold reflectors from their subdiagonal down.
        double* p = stackalloc double[10];
        double* tau = stackalloc double[] { 0, 2, 2.0 / 3, 0 };
        p[1] = 7; p[3] = 1; p[6] = 1;   // column 0, rows 1 to 3: (s, 1, 1) scaled by s = sqrt(2/3)
        p[4] = 7; p[7] = 0;             // column 1, rows 2 to 3: (s, 0) with s = sqrt(2)
        // The 7s in the subdiagonal slots are overwritten. The results show that each leading
        // entry is taken as 1, so (1,1,1) and (1,0) are the vectors that get scaled.
        Module1.scale_reflectors(4, p, null, tau);
        Assert.Equal(Math.Sqrt(2.0 / 3), p[1], 12);
        Assert.Equal(Math.Sqrt(2.0 / 3), p[3], 12);
        Assert.Equal(Math.Sqrt(2.0 / 3), p[6], 12);
        Assert.Equal(Math.Sqrt(2.0), p[4], 12);
        Assert.Equal(0.0, p[7]);

        // Each scaled reflector has u'u = 2, so I - u u' is orthogonal: pvec undoes pvecp.
        double* x = stackalloc double[] { 1, 2, 3, 4 };
        Module1.pvecp(x, p, 4);
        Assert.Equal(1.0, x[0]);
        // (2, 3, 4) - u (u . x) = (2, 3, 4) - (2/3) 9 (1, 1, 1), then row 2 minus sqrt(2) sqrt(2) (-3).
        Assert.Equal(-4.0, x[1], 12);
        Assert.Equal(3.0, x[2], 12);
        Assert.Equal(-2.0, x[3], 12);
        // These two reflections do not commute, so pvec must apply them in the reverse order to
        // get back (1,2,3,4).
        Module1.pvec(x, p, 4);
        Assert.Equal(new[] { 1.0, 2, 3, 4 }, new[] { Math.Round(x[0], 12), Math.Round(x[1], 12), Math.Round(x[2], 12), Math.Round(x[3], 12) });
    }

    [Fact]
    public void TridiagonalizationKeepsTheEigenvalues()
    {
        double* a = stackalloc double[] { 4, 1, 3, 2, 0, 5, 0.5, 1, 1.5, 2 };
        double* diagonal = stackalloc double[4];
        double* offDiagonal = stackalloc double[4];
        double* wu = stackalloc double[4];
        double* wp = stackalloc double[4];
        // The reduction is a similarity transform, so the trace 4 + 3 + 5 + 2 = 14 survives on the
        // diagonal.
        Module1.tridiagonalize(4, a, diagonal, offDiagonal, wu, wp);
        Assert.Equal(0.0, offDiagonal[0]);
        Assert.Equal(14.0, diagonal[0] + diagonal[1] + diagonal[2] + diagonal[3], 12);

        double* squares = stackalloc double[4];
        for (int i = 0; i < 4; i++) squares[i] = offDiagonal[i] * offDiagonal[i];
        double eig;
        int pdef;
        // smallestEigenvalue takes the squared off-diagonals, and pdef is 1 because 0.7779 is
        // positive.
        Module1.smallestEigenvalue(diagonal, squares, 4, &eig, &pdef, 0);
        Assert.Equal(1, pdef);
        Assert.Equal(0.777913735874622, eig, 9);
        // 0.77 and 0.78 fall on the two sides of the smallest eigenvalue.
        Assert.Equal(1, Module1.echeck(diagonal, squares, 4, 0.77));
        Assert.Equal(0, Module1.echeck(diagonal, squares, 4, 0.78));

        // The Cholesky factor of the tridiagonal matrix gives it back: T = C C'.
        double* c = stackalloc double[4];
        double* d = stackalloc double[4];
        int ierr;
        Module1.trich(diagonal, offDiagonal, c, d, 4, 1e-12, &ierr);
        Assert.Equal(0, ierr);
        for (int i = 1; i < 4; i++)
        {
            Assert.Equal(diagonal[i], c[i] * c[i] + d[i] * d[i], 12);
            Assert.Equal(offDiagonal[i], d[i] * c[i - 1], 12);
        }

        // Shifting by −1 lowers every eigenvalue by 1 and makes the smallest one negative. The
        // squares stay valid because the off-diagonal does not change.
        for (int i = 0; i < 4; i++) diagonal[i] -= 1.0;
        Module1.trich(diagonal, offDiagonal, c, d, 4, 1e-12, &ierr);
        Assert.Equal(1, ierr);
        Module1.smallestEigenvalue(diagonal, squares, 4, &eig, &pdef, 0);
        Assert.Equal(0, pdef);
        Assert.Equal(0.777913735874622 - 1, eig, 9);
    }

    [Fact]
    public void RealEigenvaluesWithAComplexPair()
    {
        int n = 3, ierr = -1;
        double* a = stackalloc double[] { 0, -1, 0, 1, 0, 0, 0, 0, 2 };
        double* wr = stackalloc double[3];
        double* wi = stackalloc double[3];
        // The block [[0,−1],[1,0]] gives ±i and the lone 2 stays real. The order is not fixed, so
        // each pair is looked up.
        Module1.real_eigenvalues(&n, a, wr, wi, null, null, &ierr);
        Assert.Equal(0, ierr);
        var found = new[] { (Math.Round(wr[0], 9), Math.Round(wi[0], 9)), (Math.Round(wr[1], 9), Math.Round(wi[1], 9)), (Math.Round(wr[2], 9), Math.Round(wi[2], 9)) };
        Assert.Contains((0.0, 1.0), found);
        Assert.Contains((0.0, -1.0), found);
        Assert.Contains((2.0, 0.0), found);
    }

    [Fact]
    public void SortCarriesTheCompanionArrays()
    {
        double* a = stackalloc double[] { 3, 1, 4, 1.5, 9, 2 };
        double* d1 = stackalloc double[] { 30, 10, 40, 15, 90, 20 };
        int* d3 = stackalloc int[] { 0, 1, 2, 3, 4, 5 };
        // The leading 1 asks for ascending order. d1 and d3 move with a, and the null slots take
        // no part.
        Module1.sortm(1, 6, a, d1, null, d3, null);
        Assert.Equal(new[] { 1.0, 1.5, 2, 3, 4, 9 }, new[] { a[0], a[1], a[2], a[3], a[4], a[5] });
        Assert.Equal(new[] { 10.0, 15, 20, 30, 40, 90 }, new[] { d1[0], d1[1], d1[2], d1[3], d1[4], d1[5] });
        Assert.Equal(new[] { 1, 3, 5, 0, 2, 4 }, new[] { d3[0], d3[1], d3[2], d3[3], d3[4], d3[5] });

        // d3 is carried again, so it still gives each value's position before the first sort: 9
        // came from index 4, and 4 came from index 2.
        Module1.sortm(0, 6, a, null, null, d3, null);
        Assert.Equal(new[] { 9.0, 4, 3, 2, 1.5, 1 }, new[] { a[0], a[1], a[2], a[3], a[4], a[5] });
        Assert.Equal(new[] { 4, 2, 0, 5, 3, 1 }, new[] { d3[0], d3[1], d3[2], d3[3], d3[4], d3[5] });
    }
}

public unsafe class Module1RandomTests
{
    [Fact]
    public void WichmannHillGenerator()
    {
        var rng = new CWichmanRNG();
        Module1.wichman_seed(&rng, 0);
        // Seed 0 gives a first uniform equal to the sum of these three ratios, which is below 1.
        Assert.Equal(171 / 30269.0 + 172 / 30307.0 + 170 / 30323.0, Module1.wichman_uniform(&rng), 15);
        int x, y, z;
        Module1.wichman_getstate(&rng, &x, &y, &z);
        double next = Module1.wichman_uniform(&rng);
        Assert.InRange(next, 0.0, 1.0);
        Module1.wichman_setstate(&rng, x, y, z);
        Assert.Equal(next, Module1.wichman_uniform(&rng));

        // A new generator draws a pair on its first normal and returns the spare on the second.
        var normal = new CWichmanRNG();
        Module1.wichman_seed(&normal, 12345);
        // The struct copy keeps the seeded state, so the later multivariate draw sees the same two
        // deviates.
        var copy = normal;
        double first = Module1.wichman_normal(&normal);
        Assert.Equal(0, normal.need_new);
        Assert.Equal(normal.spare, Module1.wichman_normal(&normal));
        Assert.Equal(1, normal.need_new);
        Assert.NotEqual(first, normal.spare);

        double* mean = stackalloc double[] { 10, 20 };
        double* sqrt = stackalloc double[] { 2, 1, 3 };
        double* draw = stackalloc double[2];
        // With the factor [[2,0],[1,3]], the draw is the mean plus L·(first, spare).
        Module1.wichman_mvnormal(&copy, 2, draw, mean, sqrt);
        Assert.Equal(10 + 2 * first, draw[0], 12);
        Assert.Equal(20 + first + 3 * normal.spare, draw[1], 12);
    }

    [Fact]
    public void OriginalGenerator()
    {
        var rng = new COriginalRNG();
        // Seed 4 is stored as 5 while seed 7 is kept, so the stored seed is odd in both cases.
        Module1.original_seed(&rng, 4);
        Assert.Equal(5, rng.seed);
        // Each step multiplies by 515 modulo 65536: 5·515 = 2575, then 2575·515 mod 65536.
        Assert.Equal(2575 / 65536.0, Module1.original_uniform(&rng));
        Assert.Equal(2575 * 515 % 65536 / 65536.0, Module1.original_uniform(&rng));
        Module1.original_seed(&rng, 7);
        Assert.Equal(7, rng.seed);
    }

    [Fact]
    public void PermutationMapAndBisectionSteps()
    {
        // The arrays come from AllocHGlobal because permute_map_destroy frees them.
        var track = (permute_track*)Marshal.AllocHGlobal(sizeof(permute_track));
        track->at_beginning = 1;
        track->map = (int*)Marshal.AllocHGlobal(4 * sizeof(int));
        track->inverse = (int*)Marshal.AllocHGlobal(4 * sizeof(int));
        track->position = (int*)Marshal.AllocHGlobal(4 * sizeof(int));
        track->direction = (int*)Marshal.AllocHGlobal(4 * sizeof(int));
        Assert.Equal(1, Module1.permute_map_at_beginning(track));
        Module1.permute_map_finish(track);
        Module1.permute_map_destroy(track);

        Assert.Equal(1, Module1.near_bounds(0.000001, 0, 1));
        Assert.Equal(1, Module1.near_bounds(0.999999, 0, 1));
        Assert.Equal(0, Module1.near_bounds(0.5, 0, 1));
        // 0.75 is the midpoint of the arguments 0.5 and 1.
        Assert.Equal(0.75, Module1.next_trial(1, 0.5, 3, 1, 2));
    }
}
