/*
 * Supplies numerical building blocks: log-gamma, incomplete beta and binomial tails, central and
 * noncentral chi-square tails, the normal distribution and its inverse, a stateful golden-section
 * step, checked C-style file I/O, operations on lower triangles packed by rows, two seeded uniform
 * generators with normal draws, and tridiagonal eigenvalue and Cholesky helpers. The probability
 * routines build on one another: algamm feeds betai, chi and chinLeftTail, and chinLeftTail
 * weights the upper tails that chi returns. Generator and search state lives in caller-owned
 * structs or the CEngine passed in, so each call advances it. Packed triangles keep row r at
 * offset r(r+1)/2, and pvecp and pvec read the columns that scale_reflectors writes.
 */
using ClassLibrary1;
using Feb;
using System;

internal unsafe partial class Module1
{
    /// <summary>
    /// Returns ln Γ(z) by Stirling's series, shifting small z upward first: for z ≤ 13 it forms b =
    /// z(z+1)…(z+i−1), evaluates the series at a = z + i and subtracts ln b, since Γ(z+i) = b·Γ(z).
    /// Example: z = 5 gives i = 9, a = 14 and b = 5·6·…·13. For z &gt; 0 the product is positive.
    /// </summary>
    internal static double algamm(double z)
    {
        double a;
        double b;
        int i;
        double r;
        a = z;
        b = 0.0;
        if (z <= 13.0)
        {
            // Truncation puts a in (13, 14]: z = 13 gives i = 1 and a = 14, z = 12.5 gives i = 1
            // and a = 13.5.
            i = (int)(14.0 - z);
            b = 1.0;
            if (0 < i)
            {
                for (int i2 = i; i2 > 0;)
                {
                    b *= a;
                    ++a;
                    i2 = i2 - 1;
                }
            }

            b = Math.Log(b);
        }
        r = a * a;
        return Math.Log(a) * (a - 0.5) + ((0.0833333333 - (0.00277777777 - 0.000793650793 / r) / r) / a + 0.918938533 - a) - b;
    }

    /// <summary>
    /// Builds the prefactor c = x^a(1−x)^b / B(a, b) in logs from algamm, then scales
    /// incomplete_beta_fraction by c/a, or on the far side of the switch point returns one minus
    /// the mirrored form with a and b swapped and x replaced by 1 − x.
    /// </summary>
    internal static double betai(double a, double b, double x, XmlOutputter xo)
    {
        double c;
        double d;
        // At x = 0 or 1 the prefactor is zero and the limits are returned directly: for positive a
        // and b, x = 0 falls below the switch and gives 0, x = 1 lies above it and gives 1.
        if (x != 0.0 && x != 1.0)
        {
            d = algamm(a + b) - algamm(a);
            c = Math.Exp(d - algamm(b) + Math.Log(x) * a + Math.Log(1.0 - x) * b);
        }
        else
        {
            c = 0.0;
        }
        // Example: a = b = 2 puts the switch at 0.5, so x = 0.3 takes the direct form and x = 0.7
        // the mirrored one.
        if (x < (a + 1.0) / (a + b + 2.0))
        {
            if (c == 0.0) { return 0.0; }
            return incomplete_beta_fraction(a, b, x, xo) * c / a;
        }
        if (c == 0.0) { return 1.0; }
        return 1.0 - incomplete_beta_fraction(b, a, 1.0 - x, xo) * c / b;
    }

    /// <summary>
    /// With a = k and b = n − k + 1 this is I_p(k, n − k + 1), the probability of at least k
    /// successes in n trials of probability p. Example: n = 1, k = 1 gives I_p(1, 1) = p.
    /// </summary>
    internal static double binom(int n, int k, double p, XmlOutputter xo)
    {
        return betai(k, n - k + 1.0, p, xo);
    }       // end binom

    /// <summary>
    /// Returns the chi-square upper tail beyond f for df degrees of freedom, working with x = f/2
    /// and a = df/2. Each branch sums a series into b, then multiplies by e^(−x)·x^a/Γ(a) in logs
    /// and divides by r2. Example: f = 4, df = 2 gives x = 2, a = 1, b = (e²−1)/2, scaled term 1 −
    /// e^(−2) ≈ 0.8647, and returns 0.1353.
    /// </summary>
    internal static double chi(double f, double df)
    {
        double r, r1, r2, d1, b;
        double i;

        f = f * 0.5;
        df = df * 0.5;
        // Non-positive f gives the whole upper tail, 1.
        if (f <= 0) { return 1.0; }

        r1 = df; d1 = 1.0;
        b = 0.0;

        // For large x with a ≤ x the asymptotic upper-tail series 1 + (a−1)/x + (a−1)(a−2)/x² + …
        // is used, divided by x with i = 0.
        if (f >= 13 && df <= f)
        {
            i = 0.0; r2 = f;
            // Stops once a term no longer raises b: when a factor reaches zero, as with integer a,
            // or the term falls below b's precision.
            do { r = b; b = b + d1; r1 = r1 - 1; d1 = r1 / f * d1; } while (b > r);
        }
        else
        {
            // Otherwise the lower-tail series Σ xⁿ/((a+1)…(a+n)) is summed; r2 = −a and i = 1 turn
            // it into 1 minus the lower tail.
            i = 1.0; r2 = -df;
            do { r = b; b = b + d1; r1 = r1 + 1; d1 = d1 * f / r1; } while (b > r);
        }
        r = Math.Log(b) - f + Math.Log(f) * df - algamm(df);
        if (r > -600) { r = Math.Exp(r); } else { r = 0.0; }
        return (r / r2 + i);
    }       // end chi

    /// <summary>
    /// Uses a scaled central chi-square: the divisor λ/(df+λ) + 1 equals (df+2λ)/(df+λ), and the
    /// degrees of freedom equal (df+λ)²/(df+2λ). Example: df = 2, λ = 2 gives divisor 1.5 and about
    /// 2.67 degrees of freedom.
    /// </summary>
    internal static double approx_chinonc(double x, double df, double pnonc)
    {
        double f;

        f = df + pnonc;
        return chi(x / (pnonc / f + 1.0), pnonc * pnonc / (pnonc * 2.0 + df) + df);
    }

    /// <summary>
    /// A trial outside the interval also returns 1, since one of the differences is negative.
    /// </summary>
    internal static int near_bounds(double trial, double lower, double upper)
    {
        if (trial - lower < 1e-05 || upper - trial < 1e-05)
        {
            return 1;
        }
        return 0;
    }

    /// <summary>
    /// Example: bounds 2 and 6 give 4.
    /// </summary>
    internal static double next_trial(double upper, double lower, double upperval, double lowerval, double targetval)
    {
        return (upper + lower) * 0.5;
    }

    /// <summary>
    /// Computes the noncentral lower tail as the Poisson mixture Σ e^(−λ/2)(λ/2)^k/k!·P(χ²(df+2k) ≤
    /// x). Summation starts at the mode k = ⌊λ/2⌋, goes down toward 0, then up from the mode, so
    /// each direction stops once terms become negligible. vf is the Poisson weight, vl the central
    /// upper tail and vz the step between the tails for df+2k and df+2k+2.
    /// </summary>
    internal static double chinLeftTail(double x, double df, double lambda)
    {
        int k, k1;
        double M, N, apr, xp, xk, xl, p, xn;
        const int maxital = 1000;
        double vf, vl, vz;
        double wf, wl, wz;
        double zz;

        if (x <= 0.0) { return 0.0; }

        M = x;
        N = df;

        // λ at or below 1e-10 is treated as zero and handled by the central tail.
        if (lambda <= 0.0000000001) { return 1.0 - chi(M, N); }
        xl = 0.5 * lambda;
        xk = Math.Floor(xl); k = (int)xk;
        p = k;
        xp = 0.5 * x;
        // Example: λ = 5 gives k = 2 and a mode weight of e^(−2.5)·6.25/2 ≈ 0.2565; wf, wl and wz
        // keep the mode values for the upward pass.
        vf = Math.Exp(Math.Log(xl) * p - xl - algamm(k + 1d)); wf = vf;
        vl = chi(x, 2 * k + N); wl = vl;
        xn = 0.5 * N + p;
        vz = Math.Exp(Math.Log(xp) * xn - xp - algamm(xn + 1)); wz = vz;
        k1 = k;
        apr = 0.0;

        if (k >= 0)
        {
            do
            {
                zz = (1 - vl) * vf;
                // On the first pass k equals the mode, so its term is not added here; the upward
                // pass adds it, counting the mode exactly once.
                if (k1 != k) { apr = zz + apr; if (apr < 1e-20) { break; } }
                if (zz < apr * 0.00001) { break; }
                xk = k;
                // Stepping from k to k−1: the weight gains the factor k/(λ/2), vz becomes the
                // df+2k−2 step, and subtracting it gives the upper tail for df+2k−2.
                vf = xk / xl * vf;
                vz = (N / 2 + 1.0 + xk - 1.0) / xp * vz;
                vl = vl - vz;
                k = k - 1;
            } while (k >= 0);
        }

        // Restores the mode state and caps the upward pass at 1000 terms.
        vf = wf; vl = wl; vz = wz; k = k1; k1 = k + maxital;

        if (k < k1)
        {
            do
            {
                zz = (1 - vl) * vf;
                apr = zz + apr;
                if (apr < 1e-20 || zz < apr * 0.00001) { break; }
                xk = k;
                // Stepping up: the weight gains (λ/2)/(k+1), vl adds vz to become the df+2k+2
                // tail, and vz advances one step.
                vf = xl / (xk + 1) * vf;
                vl = vz + vl;
                vz = xp / (N / 2 + 1 + xk) * vz;
                k = k + 1;
            } while (k < k1);
        }

        return apr;
    }

    internal static double chinRightTail(double x, double df, double lambda)
    {
        return 1.0 - chinLeftTail(x, df, lambda);
    }

    /// <summary>
    /// Only when x, df and λ are all below 5000 is the series used; otherwise the scaled
    /// approximation, both giving upper tails.
    /// </summary>
    internal static double practicalChinRightTail(double x, double df, double lambda)
    {
        if (x < 5000 && df < 5000 && lambda < 5000)
        {
            return chinRightTail(x, df, lambda);
        }
        else
        {
            return approx_chinonc(x, df, lambda);
        }
    }

    /// <summary>
    /// Returns the standard normal distribution function. For |xi| ≥ 5 it uses the asymptotic tail
    /// φ(xi)/|xi|·(1 − 1/xi² + 3/xi⁴ − …); otherwise a Taylor series around 0.
    /// </summary>
    internal static double darea(double xi)
    {
        double v, a, t;
        double w;
        double darea;

        v = Math.Abs(xi);
        if (v >= 5)
        {
            a = -1 / (xi * xi);
            t = a + 1;
            w = 3;
            // Term ratio is −w/xi² with w = 3, 5, 7, …; terms start growing once w exceeds xi², so
            // the sum is cut there.
            if (3 <= xi * xi)
            {
                do
                {
                    a = -(w / (xi * xi) * a);
                    t = t + a;
                    w = w + 2;

                } while (!(w > xi * xi));
            }
            // v equals −φ(xi)·t/xi: negative for xi ≥ 5, so 1 + v is the result; positive for xi ≤
            // −5, where it is the lower tail itself.
            v = Math.Exp(xi * xi * -0.5) * -0.3989422804014327 * t / xi;
            if (xi >= 0) { darea = v + 1; }
            else { darea = v; }
            return darea;
        }
        else
        {
            // t = 1 − xi²/6 + xi⁴/40 − …; each term is the previous times −xi²(w−3)/((w−1)(w−2)),
            // until a term is at most 1e-15. Example: xi = 0 gives 0.5.
            a = xi * xi / -6;
            w = 4;
            t = a + 1;
            do
            {
                w = w + 2;
                a = -(xi * xi / (2 / (w - 3) + w) * a);
                t = t + a;
            } while (Math.Abs(a) > 1e-15);
        }
        return t * 0.3989422804014327 * xi + 0.5;
    }

    /// <summary>
    /// Inverts the normal distribution function with rational approximations in three zones.
    /// Example: p = 0.5 returns 0; p = 0.975 reaches the tail zone with r = √(−ln 0.025) ≈ 1.92 and
    /// returns about 1.96.
    /// </summary>
    internal static double normdev1(double p, XmlOutputter xo)
    {
        double q, r;
        double normdev1;

        q = p - 0.5;
        // Central zone: a rational function of r = 0.425² − q², multiplied by q so the sign
        // follows p.
        if (Math.Abs(q) <= 0.425)
        {
            r = 0.180625 - q * q;
            return (((((((r * 2509.0809287301227 + 33430.57558358813) * r + 67265.7709270087) * r + 45921.95393154987) * r + 13731.69376550946) * r + 1971.5909503065513) * r + 133.14166789178438) * r + 3.3871328727963665) * q / (((((((r * 5226.495278852854 + 28729.085735721943) * r + 39307.89580009271) * r + 21213.794301586597) * r + 5394.196021424751) * r + 687.1870074920579) * r + 42.31333070160091) * r + 1.0);
        }
        // Tails use the smaller of p and 1 − p, so p at or beyond 0 or 1 reaches terror.
        if (q < 0) { r = p; }
        else { r = 1.0 - p; }
        if (r <= 0.0)
        {
            uu.terror("You attempted to obtain the normal deviate for a proportion that is not between 0 and 1.", xo);
        }
        r = Math.Sqrt(-Math.Log(r));
        // r ≤ 5 covers tail probabilities down to e^(−25); smaller ones use the second function of
        // r − 5.
        if (r <= 5.0)
        {
            r = r - 1.6;
            normdev1 = (((((((r * 7.7454501427834140764e-4 + 0.0227238449892691845833) * r + 0.24178072517745061177) * r + 1.27045825245236838258) * r + 3.64784832476320460504) * r + 5.7694972214606914055) * r + 4.6303378461565452959) * r + 1.42343711074968357734) / (((((((r * 1.05075007164441684324e-9 + 5.475938084995344946e-4) * r + 0.0151986665636164571966) * r + 0.14810397642748007459) * r + 0.68976733498510000455) * r + 1.6763848301838038494) * r + 2.05319162663775882187) * r + 1.0);
        }
        else
        {
            r = r - 5.0;
            normdev1 = (((((((r * 2.01033439929228813265e-7 + 2.71155556874348757815e-5) * r + 0.0012426609473880784386) * r + 0.026532189526576123093) * r + 0.29656057182850489123) * r + 1.7848265399172913358) * r + 5.4637849111641143699) * r + 6.6579046435011037772) / (((((((r * 2.04426310338993978564e-15 + 1.4215117583164458887e-7) * r + 1.8463183175100546818e-5) * r + 7.868691311456132591e-4) * r + 0.0148753612908506148525) * r + 0.13692988092273580531) * r + 0.59983220655588793769) * r + 1.0);
        }
        if (q < 0) { normdev1 = -normdev1; }
        return normdev1;

    }       // end normdev

    /// <summary>
    /// One step of a golden-section line search over steps ≥ 0. a[0..3] and f[0..3] hold up to four
    /// ordered steps and values, a negative step marking an empty slot: a[0] the origin, a[1] the
    /// left end, a[2] the inner point, a[3] the right end. The caller passes the step just
    /// evaluated with value *fc and gets the next step to try, *perr as relative bracket width and
    /// *low as the slot of the lowest value.
    /// </summary>
    internal static double golden(double ac, double* fc, int ind, double* a, double* f, double* perr, int* low, int tech, CEngine ce)
    {
        double p, p2;
        double b, d;
        bool extend;

        // ac = 0 starts a search: both lower slots hold the origin, the upper two are emptied, and
        // ce gets φ ≈ 1.618, 0.618 and 0.382.
        if (ac == 0.0)
        {
            ce.golden_p = (Math.Sqrt(5.0) + 1.0) * 0.5;
            ce.golden_p1 = ce.golden_p - 1.0;
            ce.golden_p2 = 2.0 - ce.golden_p;
            a[0] = ac;
            a[1] = ac;
            f[0] = *fc; f[1] = *fc; f[2] = -1.0; f[3] = -1.0;
            a[2] = -1.0; a[3] = -1.0;
            *perr = 1.0;
            *low = 0;
            return 0.0;
        }

        // A nonzero ind makes this step lose to any finite value.
        if (ind != 0) { *fc = double.MaxValue; }

        extend = true;
        // extend stays true, so ac becomes the new right end, when there is no right end, when
        // there is no inner point and ac does not beat f[0], or when ac lies left of the inner
        // point without beating f[1], which also drops the inner point.
        if (!(a[3] < 0.0))
        {
            if (a[2] < 0.0)
            {
                if (*fc < f[0])
                {
                    a[2] = ac;
                    f[2] = *fc;
                    extend = false;
                }
            }
            else if (ac < a[2])
            {
                // A value below f[1] either becomes the inner point, pushing the old one to the
                // right end, or replaces the left end.
                if (*fc < f[1])
                {
                    if (*fc <= f[2])
                    {
                        a[3] = a[2];
                        a[2] = ac;
                        f[3] = f[2];
                        f[2] = *fc;
                    }
                    else
                    {
                        a[1] = ac;
                        f[1] = *fc;
                    }
                    extend = false;
                }
                else
                {
                    a[2] = -1.0;
                    f[2] = -1.0;
                }
            }
            else
            {
                // Inside the bracket a lower value shifts it right around ac, a higher one becomes
                // the right end; past the right end all points shift left.
                if (ac < a[3])
                {
                    if (*fc < f[2])
                    {
                        a[1] = a[2];
                        a[2] = ac;
                        f[1] = f[2];
                        f[2] = *fc;
                    }
                    else
                    {
                        a[3] = ac;
                        f[3] = *fc;
                    }
                }
                else
                {
                    a[1] = a[2];
                    a[2] = a[3];
                    a[3] = ac;
                    f[1] = f[2];
                    f[2] = f[3];
                    f[3] = *fc;
                }
                extend = false;
            }
        }

        if (extend)
        {
            a[3] = ac;
            f[3] = *fc;
            // Next trial at 0.382 of the way from a[1] to a[3]; e.g. a[1] = 0, a[3] = 1 gives
            // about 0.382.
            d = ce.golden_p2 * (a[3] - a[1]) + a[1];
            *perr = 1.0;
        }
        else if (f[3] < f[2])
        {
            // The right end is lower, so the step grows φ times the last gap past a[3]; e.g. a[2]
            // = 1, a[3] = 2 gives about 3.618.
            d = ce.golden_p * (a[3] - a[2]) + a[3];
            *perr = 1.0;
        }
        else
        {
            // Bracketed: d goes at the 0.618 point inside the larger subinterval, and *perr is
            // that width over a[2] − a[0].
            if (a[2] > (a[1] + a[3]) * 0.5)
            {
                d = ce.golden_p1 * (a[2] - a[1]) + a[1];
            }
            else
            {
                d = a[3] - ce.golden_p1 * (a[3] - a[2]);
            }
            b = a[3] - a[2];
            p2 = a[2] - a[1];
            if (b <= p2)
            {
                p = p2;
            }
            else
            {
                p = b;
            }

            *perr = p / (a[2] - a[0]);
        }

        *low = 0;
        // Slots are scanned 3 down to 0 with ≤, so on ties the lowest occupied slot wins.
        if (a[3] >= 0.0 && f[3] <= f[*low])
        {
            *low = 3;
        }
        if (a[2] >= 0.0 && f[2] <= f[*low])
        {
            *low = 2;
        }

        if (a[1] >= 0.0 && f[1] <= f[*low])
        {
            *low = 1;
        }

        if (a[0] >= 0.0 && f[0] <= f[*low])
        {
            *low = 0;
        }

        return d;
    }       // end golden

    internal static void jfopen(JFILE* fpp, char* access, string fname, char* message, char* sourcefile, int lineno, XmlOutputter xo)
    {
        jfopen(fpp, access, CstrFromString(fname), message, sourcefile, lineno, xo);
    }

    /// <summary>
    /// A name starting with a zero char returns 0 untouched; otherwise fp is reset to 0 after
    /// closing, so a second call skips fclose.
    /// </summary>
    internal static int jfclose(JFILE* fpp, char* message, char* sourcefile, int lineno, XmlOutputter xo)
    {
        int result = 0;
        if (fpp->name[0] == 0)
        {
            return 0;
        }
        if (fpp->fp != 0)
        {
            result = fclose(fpp->fp);
            if (result == -1)
            {
                uu.terror(string.Format(rr.xr("512_An error occurred while attempting to close the file, {0}\nin source file {1} at line {2}.\n{3}\n"),
                    uu.StringConvert(fpp->name), uu.StringConvert(sourcefile), lineno, uu.StringConvert(message)), xo);
            }
            fpp->fp = 0;
        }
        return result;
    }

    /// <summary>
    /// n = 0 returns without calling fread. A zero count is reported only when ferror is set, so
    /// end of file and short reads return silently; callers must check the count.
    /// </summary>
    internal static uint jfread(void* buffer, uint size, uint n, JFILE* fpoint, char* message, char* sourcefile, int lineno, XmlOutputter xo)
    {
        if (n == 0)
        {
            return 0;
        }
        uint count = fread(buffer, size, n, fpoint->fp);
        if (count == 0 && ferror(fpoint->fp) != 0)
        {
            uu.terror(string.Format(rr.xr("513_An error occurred while attempting to read from the file, {0}\nin source file {1} at line {2}.\n{3}\n"),
                uu.StringConvert(fpoint->name), uu.StringConvert(sourcefile), lineno, uu.StringConvert(message)), xo);
        }
        return count;
    }

    /// <summary>
    /// Any count other than n is reported, including partial writes.
    /// </summary>
    internal static uint jfwrite(void* buffer, uint size, uint n, JFILE* fpoint, char* message, char* sourcefile, int lineno, XmlOutputter xo)
    {
        uint count = fwrite(buffer, size, n, fpoint->fp);
        if (count != n)
        {
            uu.terror(string.Format(rr.xr("514_An error occurred while attempting to write to the file, {0}\nin source file {1} at line {2}.\n{3}\n"),
                uu.StringConvert(fpoint->name), uu.StringConvert(sourcefile), lineno, uu.StringConvert(message)), xo);
        }
        return count;
    }

    internal static void jfseek(JFILE* jfpoint, int offset, char* sourcefile, int lineno, XmlOutputter xo)
    {
        // Origin 0 is SEEK_SET, so offset counts from the start of the file.
        if (fseek(jfpoint->fp, offset, 0) != 0)
        {
            uu.terror(string.Format(rr.xr("515_An error occurred while attempting to perform\na seek operation on the file, {0}\nin source file {1} at line {2}.\n"),
                uu.StringConvert(jfpoint->name), uu.StringConvert(sourcefile), lineno), xo);
        }
    }

    // x := L x, with L lower triangular and packed by rows
    internal static void ltrivec(int n, double* lower, double* x)
    {
        // Rows go last to first, so x[0..i] still hold inputs when row i is formed; pl walks back
        // through row i from L[i][i] to L[i][0]. Example n = 2, packed [L00, L10, L11]: x1 becomes
        // L10·x0 + L11·x1, then x0 becomes L00·x0.
        double* pl = lower + (n + 1) * n / 2;
        for (int i = n - 1; i >= 0; i--)
        {
            double sum = 0.0;
            for (int j = i; j >= 0; j--)
            {
                pl--;
                sum = x[j] * *pl + sum;
            }
            x[i] = sum;
        }
    }

    // inverts a lower triangular matrix packed by rows, in place
    internal static int ltrivers(int n, double* x)
    {
        // Row i uses the already inverted rows above: entry j becomes −Σ(k=j..i−1)
        // inv[k][j]·L[i][k] / L[i][i], with j rising so entries k ≥ j are still original and the
        // diagonal inverted last. Example: [a, b, c] becomes [1/a, −b/(a·c), 1/c].
        for (int i = 0; i < n; i++)
        {
            int rowStart = (i + 1) * i / 2;
            for (int j = 0; j < i; j++)
            {
                double sum = 0.0;
                for (int k = j; k < i; k++)
                {
                    sum = x[(k + 1) * k / 2 + j] * x[rowStart + k] + sum;
                }
                x[rowStart + j] = -(sum / x[rowStart + i]);
            }
            x[rowStart + i] = 1.0 / x[rowStart + i];
        }
        return 0;
    }

    internal static int permute_map_at_beginning(permute_track* ptrack)
    {
        return ptrack->at_beginning;
    }

    /// <summary>
    /// Frees the four arrays, then ptrack itself; it must not be used afterward.
    /// </summary>
    internal static void permute_map_destroy(permute_track* ptrack)
    {
        free(ptrack->map);
        free(ptrack->inverse);
        free(ptrack->position);
        free(ptrack->direction);
        free(ptrack);
    }

    internal static void permute_map_finish(permute_track* ptrack)
    {
    }

    /// <summary>
    /// For packed columns 0 through n − 3 in turn, sets x ← x − v(vᵀx), v being the column strictly
    /// below its diagonal; for n &lt; 3 nothing changes. start is the 1-based position of each
    /// column's first subdiagonal entry, and adding j moves idx down one row.
    /// </summary>
    internal static void pvecp(double* x, double* p, int n)
    {
        int start = 0;
        for (int i = 2; i <= n - 1; i++)
        {
            start = i + start;
            double dot = 0.0;
            int idx = start;
            for (int j = i; j <= n; j++)
            {
                dot = p[idx - 1] * x[j - 1] + dot;
                idx = j + idx;
            }
            idx = start;
            for (int j = i; j <= n; j++)
            {
                x[j - 1] = x[j - 1] - p[idx - 1] * dot;
                idx = j + idx;
            }
        }
    }

    /// <summary>
    /// Same column updates as pvecp in reverse order; each is symmetric, so this applies the
    /// transpose of pvecp's product. start steps back i + 2 to the previous column.
    /// </summary>
    internal static void pvec(double* x, double* p, int n)
    {
        int start = (n + 1) * n / 2 - 1;
        for (int i = n - 2; i > 0; i--)
        {
            start = -2 - i + start;
            double dot = 0.0;
            int idx = start;
            for (int j = i + 1; j <= n; j++)
            {
                dot = p[idx - 1] * x[j - 1] + dot;
                idx = j + idx;
            }
            idx = start;
            for (int j = i + 1; j <= n; j++)
            {
                x[j - 1] = x[j - 1] - p[idx - 1] * dot;
                idx = j + idx;
            }
        }
    }

    // Wichmann-Hill uniform generator
    internal static double wichman_uniform(CWichmanRNG* rng)
    {
        // Each step computes m·s mod M by splitting s into quotient and remainder, using 30269 =
        // 171·177 + 2, 30307 = 172·176 + 35 and 30323 = 170·178 + 63; adding M once repairs a
        // negative result.
        int x = 171 * (rng->ix % 177) - 2 * (rng->ix / 177);
        if (x < 0) { x = x + 30269; }
        int y = 172 * (rng->iy % 176) - 35 * (rng->iy / 176);
        if (y < 0) { y = y + 30307; }
        int z = 170 * (rng->iz % 178) - 63 * (rng->iz / 178);
        if (z < 0) { z = z + 30323; }
        rng->ix = (short)x;
        rng->iy = (short)y;
        rng->iz = (short)z;
        // The three fractions sum into [0, 3); dropping the whole part leaves [0, 1).
        double u = rng->iy / 30307.0 + rng->ix / 30269.0 + rng->iz / 30323.0;
        if (u < 1.0) { return u; }
        if (u < 2.0) { return u - 1.0; }
        return u - 2.0;
    }

    internal static int wichman_seed(CWichmanRNG* rng, int ilong)
    {
        // Maps any seed to 1…30001 for all three generators; e.g. 30001 gives 1 and −5 gives 6.
        // int.MinValue makes Math.Abs throw OverflowException.
        short seed = (short)(Math.Abs(ilong) % 30001 + 1);
        rng->ix = seed;
        rng->iy = seed;
        rng->iz = seed;
        return 0;
    }

    internal static void wichman_getstate(CWichmanRNG* rng, int* x, int* y, int* z)
    {
        *x = rng->ix;
        *y = rng->iy;
        *z = rng->iz;
    }

    internal static void wichman_setstate(CWichmanRNG* rng, int x, int y, int z)
    {
        rng->ix = (short)x;
        rng->iy = (short)y;
        rng->iz = (short)z;
    }

    internal static double original_uniform(COriginalRNG* rng)
    {
        // seed·515 mod 65536, scaled by 1/65536 into [0, 1); a positive odd seed stays odd, so 0
        // never appears. Example: seed 1 gives 515, about 0.00786.
        int next = rng->seed * 515 % 65536;
        rng->seed = next;
        return next * 1.52587890625e-05;
    }

    internal static int original_seed(COriginalRNG* rng, int i)
    {
        // Even seeds move to the next odd value.
        if (i % 2 == 0)
        {
            rng->seed = i + 1;
        }
        else
        {
            rng->seed = i;
        }
        return 0;
    }

    // standard normal deviate by the polar method; every second call returns the stored one
    internal static double wichman_normal(CWichmanRNG* rng)
    {
        double result;
        // need_new alternates generating a pair with returning the spare, so the generator
        // advances only on generating calls. Points are redrawn until strictly inside the unit
        // circle.
        if (rng->need_new != 0)
        {
            double v1, v2, rsq, fac;
            do
            {
                v1 = wichman_uniform(rng) * 2.0 - 1.0;
                v2 = wichman_uniform(rng) * 2.0 - 1.0;
                rsq = v2 * v2 + v1 * v1;
            } while (rsq >= 1.0);
            fac = Math.Sqrt(Math.Log(rsq) * -2.0 / rsq);
            rng->spare = fac * v1;
            result = fac * v2;
            rng->need_new = 0;
        }
        else
        {
            result = rng->spare;
            rng->need_new = 1;
        }
        return result;
    }

    /// <summary>
    /// Multiplying by the packed triangle s_sqrt gives covariance s_sqrt·s_sqrtᵀ; a null mean
    /// leaves zero mean.
    /// </summary>
    internal static void wichman_mvnormal(CWichmanRNG* rng, int n, double* x, double* mean, double* s_sqrt)
    {
        for (int i = 0; i < n; i++)
        {
            x[i] = wichman_normal(rng);
        }
        ltrivec(n, s_sqrt, x);
        if (mean != null)
        {
            for (int i = 0; i < n; i++)
            {
                x[i] = mean[i] + x[i];
            }
        }
    }

    /// <summary>
    /// Runs the LDLᵀ pivots of the tridiagonal matrix shifted by −cut, with a the diagonal and b[i]
    /// acting as the squared coupling of i−1 and i. Returns 1 only if every pivot exceeds 1e-30,
    /// meaning cut lies below the smallest eigenvalue.
    /// </summary>
    internal static int echeck(double* a, double* b, int n, double cut)
    {
        double d = a[0] - cut;
        if (d <= 1e-30)
        {
            return 0;
        }
        for (int i = 1; i < n; i++)
        {
            d = a[i] - cut - b[i] / d;
            if (d <= 1e-30)
            {
                return 0;
            }
        }
        return 1;
    }

    /// <summary>
    /// When the matrix passes at 0 and neg is nonzero, *eig stays 0. Otherwise the bound away from
    /// 0 doubles from ±0.2 until echeck changes, then bisection runs until the midpoint equals a
    /// bound. Example: smallest eigenvalue 0.7 tests 0.2, 0.4 (pass) and 0.8 (fail), bracketing [0,
    /// 0.8].
    /// </summary>
    internal static void smallestEigenvalue(double* a, double* b, int n, double* eig, int* pdef, int neg)
    {
        *eig = 0.0;
        *pdef = echeck(a, b, n, 0.0);
        if (!(*pdef != 0 && neg != 0))
        {
            double mid, upper, lower;
            if (*pdef != 0)
            {
                lower = 0.0;
                upper = 0.2;
                while (echeck(a, b, n, upper) != 0)
                {
                    upper = upper + upper;
                }
            }
            else
            {
                upper = 0.0;
                lower = -0.2;
                while (echeck(a, b, n, lower) == 0)
                {
                    lower = lower + lower;
                }
            }
            mid = (upper + lower) * 0.5;
            while (mid != upper && mid != lower)
            {
                if (mid >= upper || mid <= lower)
                {
                    break;
                }
                if (echeck(a, b, n, mid) != 0)
                {
                    lower = mid;
                }
                else
                {
                    upper = mid;
                }
                mid = (upper + lower) * 0.5;
            }
            *eig = mid;
        }
    }

    // Shell sort of a (ascending if iswt != 0, else descending), carrying along the optional companion arrays
    internal static void sortm(int iswt, int n, double* a, double* d1, double* d2, int* d3, int* d4)
    {
        double t;
        int ti;
        // Gaps halve from n/2 to 1, e.g. 5, 2, 1 for n = 10; n ≤ 1 sorts nothing.
        int gap = n / 2;
        while (gap != 0)
        {
            for (int i = 1; i <= n - gap; i++)
            {
                // Gapped insertion by swaps; equal keys never swap, and each non-null companion
                // array is swapped alike so rows stay aligned.
                for (int j = i - 1; j >= 0; j -= gap)
                {
                    if (iswt != 0)
                    {
                        if (!(a[j] > a[j + gap])) { break; }
                    }
                    else if (!(a[j] < a[j + gap])) { break; }

                    t = a[j]; a[j] = a[j + gap]; a[j + gap] = t;
                    if (d1 != null)
                    {
                        t = d1[j]; d1[j] = d1[j + gap]; d1[j + gap] = t;
                    }
                    if (d2 != null)
                    {
                        t = d2[j]; d2[j] = d2[j + gap]; d2[j + gap] = t;
                    }
                    if (d3 != null)
                    {
                        ti = d3[j]; d3[j] = d3[j + gap]; d3[j + gap] = ti;
                    }
                    if (d4 != null)
                    {
                        ti = d4[j]; d4[j] = d4[j + gap]; d4[j + gap] = ti;
                    }
                }
            }
            gap = gap / 2;
        }
    }

    internal static void reverse_vector(double* x, int n)
    {
        // For odd n the middle element stays put.
        int half = n / 2;
        for (int i = 0, j = n - 1; i < half; i++, j--)
        {
            double t = x[i];
            x[i] = x[j];
            x[j] = t;
        }
    }

    /// <summary>
    /// Swaps packed entry (j, i) with (n−1−i, n−1−j), which for a symmetric matrix reverses row and
    /// column order; self-mapped entries stay, each pair swaps once. Example n = 2: [a00, a10, a11]
    /// becomes [a11, a10, a00].
    /// </summary>
    internal static void flip_packed(double* a, int n)
    {
        int last = n - 1;
        for (int i = 0, k = last; i < last; i++, k--)
        {
            int end = n + (k + 1) * k / 2 - 1 - i;
            for (int j = i; j < k; j++, end--)
            {
                int idx = (j + 1) * j / 2 + i;
                double t = a[idx];
                a[idx] = a[end];
                a[end] = t;
            }
        }
    }

    /// <summary>
    /// For i = 1 … n − 2 it works on column n − 2 − i: the entry below the diagonal becomes s =
    /// √tau[i] and the i entries under it are scaled by s, so v = s·(1, rest) and v·vᵀ = tau[i]·(1,
    /// rest)(1, rest)ᵀ for the updates in pvecp and pvec.
    /// </summary>
    internal static void scale_reflectors(int n, double* a, double* diagonal, double* tau)
    {
        for (int i = 1, k = n - 1; i < n - 1; i++, k--)
        {
            double s = Math.Sqrt(tau[i]);
            int rowEnd = (k + 1) * k / 2 - 1;
            a[rowEnd - 1] = s;
            int idx = rowEnd - 1;
            for (int j = 0; j < i; j++)
            {
                idx = k + j + idx;
                a[idx] = s * a[idx];
            }
        }
    }

    internal static void tridiagonalize(int n, double* a, double* b, double* c, double* wu, double* wp)
    {
        householder_tridiagonalize(n, a, b, c, wu, wp);
    }

    internal static void real_eigenvalues(int* n, double* a, double* wr, double* wi, int* iv1, double* fv1, int* ierr)
    {
        *ierr = real_eigenvalues_core(a, *n, wr, wi);
    }

    // Cholesky factor of a symmetric tridiagonal matrix (diagonal a, off-diagonal b) into c, d
    internal static void trich(double* a, double* b, double* c, double* d, int n, double eps, int* ierr)
    {
        *ierr = 0;
        for (int i = 0; i < n; i++)
        {
            c[i] = a[i];
            d[i] = b[i];
        }
        // Each step roots the pivot, divides the coupling below it and subtracts its square from
        // the next diagonal, so L with diagonal c and subdiagonal d gives L·Lᵀ equal to the input.
        // Example: a = [4, 5], b[1] = 2 gives c = [2, 2], d[1] = 1. A pivot below eps sets *ierr =
        // 1, leaving c and d partly factored.
        for (int i = 1; i < n; i++)
        {
            if (c[i - 1] < eps)
            {
                *ierr = 1;
                return;
            }
            double root = Math.Sqrt(c[i - 1]);
            c[i - 1] = root;
            double off = d[i] / root;
            d[i] = off;
            c[i] = c[i] - off * off;
        }
        if (c[n - 1] < eps)
        {
            *ierr = 1;
            return;
        }
        c[n - 1] = Math.Sqrt(c[n - 1]);
    }
}
