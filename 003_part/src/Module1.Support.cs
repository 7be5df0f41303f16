using ClassLibrary1;
using MathNet.Numerics;
using MathNet.Numerics.LinearAlgebra;
using MathNet.Numerics.LinearAlgebra.Factorization;
using System;
using System.Runtime.InteropServices;

internal unsafe partial class Module1
{
    /// <summary>
    /// A NUL-terminated copy of s in unmanaged memory.
    /// </summary>
    internal static char* CstrFromString(string s)
    {
        return (char*)Marshal.StringToHGlobalUni(s);
    }

    internal static void jfopen(JFILE* fpp, char* access, char* fname, char* message, char* sourcefile, int lineno, XmlOutputter xo)
    {
        int i;
        for (i = 0; i < JFILE.NameLength - 1 && fname[i] != 0; i++)
        {
            fpp->name[i] = fname[i];
        }
        fpp->name[i] = '\0';
        fpp->fp = fopen(fname, access);
        if (fpp->fp == 0)
        {
            uu.terror(string.Format(rr.xr("511_An error occurred while attempting to open the file, {0}\nin source file {1} at line {2}.\n{3}\n"),
                uu.StringConvert(fname), uu.StringConvert(sourcefile), lineno, uu.StringConvert(message)), xo);
        }
    }

    /// <summary>
    /// The continued fraction of the incomplete beta function, evaluated by the modified Lentz
    /// method; betai multiplies it by c/a.
    /// </summary>
    internal static double incomplete_beta_fraction(double a, double b, double x, XmlOutputter xo)
    {
        const int maxIterations = 1000;
        const double eps = 1e-15;
        const double tiny = 1e-300;
        double c = 1.0;
        double d = 1.0 - (a + b) * x / (a + 1.0);
        if (Math.Abs(d) < tiny) { d = tiny; }
        d = 1.0 / d;
        double h = d;
        for (int m = 1; m <= maxIterations; m++)
        {
            // Even step, then odd step of the fraction.
            double num = m * (b - m) * x / ((a + 2 * m - 1.0) * (a + 2 * m));
            d = 1.0 + num * d;
            if (Math.Abs(d) < tiny) { d = tiny; }
            c = 1.0 + num / c;
            if (Math.Abs(c) < tiny) { c = tiny; }
            d = 1.0 / d;
            h *= d * c;
            num = -(a + m) * (a + b + m) * x / ((a + 2 * m) * (a + 2 * m + 1.0));
            d = 1.0 + num * d;
            if (Math.Abs(d) < tiny) { d = tiny; }
            c = 1.0 + num / c;
            if (Math.Abs(c) < tiny) { c = tiny; }
            d = 1.0 / d;
            double delta = d * c;
            h *= delta;
            if (Math.Abs(delta - 1.0) < eps) { return h; }
        }
        uu.terror("The incomplete beta function did not converge; a or b is too large.", xo);
        return h;
    }

    private static int packed_index(int i, int j)
    {
        return i >= j ? (i + 1) * i / 2 + j : (j + 1) * j / 2 + i;
    }

    /// <summary>
    /// Reduces the packed symmetric matrix a (lower triangle by rows, overwritten) to a symmetric
    /// tridiagonal one by Householder reflections: diagonal in b, off-diagonal in c with c[0] = 0.
    /// wu holds each reflector, wp the product of a with it.
    /// </summary>
    internal static void householder_tridiagonalize(int n, double* a, double* b, double* c, double* wu, double* wp)
    {
        for (int k = 0; k < n - 2; k++)
        {
            double sigma = 0.0;
            for (int i = k + 1; i < n; i++)
            {
                wu[i] = a[packed_index(i, k)];
                sigma = wu[i] * wu[i] + sigma;
            }
            if (sigma == 0.0) { continue; }
            double alpha = wu[k + 1] > 0.0 ? -Math.Sqrt(sigma) : Math.Sqrt(sigma);
            // H = I - u u' / h with u = x - alpha e1 and h = u'u / 2.
            double h = sigma - alpha * wu[k + 1];
            wu[k + 1] = wu[k + 1] - alpha;
            double uw = 0.0;
            for (int i = k + 1; i < n; i++)
            {
                double sum = 0.0;
                for (int j = k + 1; j < n; j++)
                {
                    sum = a[packed_index(i, j)] * wu[j] + sum;
                }
                wp[i] = sum / h;
                uw = wu[i] * wp[i] + uw;
            }
            double kk = uw / (2.0 * h);
            for (int i = k + 1; i < n; i++)
            {
                wp[i] = wp[i] - kk * wu[i];
            }
            // A := H A H = A - u q' - q u' on the trailing block, q = wp.
            for (int i = k + 1; i < n; i++)
            {
                for (int j = k + 1; j <= i; j++)
                {
                    a[packed_index(i, j)] = a[packed_index(i, j)] - wu[i] * wp[j] - wp[i] * wu[j];
                }
            }
            a[packed_index(k + 1, k)] = alpha;
            for (int i = k + 2; i < n; i++)
            {
                a[packed_index(i, k)] = 0.0;
            }
        }
        for (int i = 0; i < n; i++)
        {
            b[i] = a[packed_index(i, i)];
            c[i] = i == 0 ? 0.0 : a[packed_index(i, i - 1)];
        }
    }

    /// <summary>
    /// Real and imaginary parts of the eigenvalues of the n by n matrix a (by rows), through
    /// MathNet.Numerics. Returns 0, or 1 when the decomposition does not converge.
    /// </summary>
    internal static int real_eigenvalues_core(double* a, int n, double* wr, double* wi)
    {
        var values = new double[n * n];
        Marshal.Copy((IntPtr)a, values, 0, n * n);
        try
        {
            var eigenvalues = Matrix<double>.Build.DenseOfRowMajor(n, n, values).Evd(Symmetricity.Asymmetric).EigenValues;
            for (int i = 0; i < n; i++)
            {
                wr[i] = eigenvalues[i].Real;
                wi[i] = eigenvalues[i].Imaginary;
            }
            return 0;
        }
        catch (NonConvergenceException)
        {
            return 1;
        }
    }
}
