/*
 * Produces pseudo-random numbers from a seeded Mersenne Twister: uniform doubles and 32-bit
 * integers come straight from it, and standard normals come from the polar Box-Muller method,
 * which caches every second variate between calls. Matrices are packed row by row as lower
 * triangles, so element (i,j) with i>=j sits at zero-based index i(i+1)/2+j. A packed
 * Cholesky-style factorisation feeds triangular solves, Mahalanobis distances and the
 * determinant's square root. Methods return an int status of 0, with failure shown through
 * errorflag or, in get_Rank, a return of 1.
 */
using System;

namespace ZenvoNix
{
    public partial class CZenraraRanGen
    {
        private readonly CMersenne mersenne;

        private double[] m_Means;
        /// <summary>
        /// Packed lower-triangular factor; SqrDeterminant reads its diagonal at indices 0, 2, 5,
        /// and so on.
        /// </summary>
        private double[] m_SSqrt;

        private int m_NVariables;
        /// <summary>
        /// True when the next NextNormal call must draw a fresh pair; false when m_leftover holds
        /// an unused variate.
        /// </summary>
        private bool m_none_left_over;
        private double m_leftover;
        private double[] m_Work;
        private int m_Rank;

        private double m_CholeskyEpsilon;
        private EnumSecondMoments m_SecondMomentsType;

        public CZenraraRanGen()
        {
            mersenne = new CMersenne();

            m_NVariables = 0;
            m_SSqrt = null;
            m_Means = null;

            m_Work = null;

            m_CholeskyEpsilon = 1.0e-15;
            m_SecondMomentsType = EnumSecondMoments.DecompositionSVD;

            m_none_left_over = true;
            m_leftover = 0.0;

            // Fixed default seed, so an instance that is never passed to Initialize repeats the
            // same sequence each run.
            mersenne.init_genrand(4357);
        }

        private static void CopyDoubleArray(double[] dest, double[] source, int n) {
            int i;
            for (i=0; i<n; i++) dest[i] = source[i];
        }
        private unsafe int get_Rank(int* pVal) {
            // Status 1 means no variables are set, and *pVal is left untouched.
            if(m_NVariables == 0) return 1;
            *pVal = m_Rank;
            return 0;
        }
        private unsafe int get_CholeskyEpsilon(double* pVal) {
            *pVal = m_CholeskyEpsilon;
            return 0;
        }
        private int put_CholeskyEpsilon(double newVal) {

            m_CholeskyEpsilon = newVal;

            return 0;
        }
        private unsafe int get_SecondMomentsType(EnumSecondMoments* pVal) {
            *pVal = m_SecondMomentsType;
            return 0;
        }
        private int put_SecondMomentsType(EnumSecondMoments newVal) {
            m_SecondMomentsType = newVal;
            return 0;
        }
        private static bool IsInitialized(int NVariables) {
            return (NVariables != 0);
        }
        private unsafe void ltrivec(int n, double* e, double* g) {
            int k,i;
            double e_sub_x;
            double* t;

            // Start at the last packed element and walk backwards. Row i reads only g[0..i], which
            // are still original while g[i+1..] already hold results, so the product is done in
            // place.
            e = &e[(n+1)*n/2-1];
            t = &g[n-1];
            for(i = n-1; i>=0; i--) {
                e_sub_x = 0;
                for(k=i; k>=0; k--) e_sub_x = g[k]*(*e--) + e_sub_x;
                *t-- = e_sub_x;
            }
        }

        private static unsafe int special_chsqrt(double* aa, int n, double eps) {
            int i1,m,i,j,j1,j2,i2,l,k,n1;
            double* a;
            double y;
            int rank;
            rank = 0;
            // Shift the pointer so that a[1] is the first element, giving 1-based indexing.
            a = aa -1;
            if(n==1) {
                n1 = 1;
            } else {
                n1 = n*(n+1)/2;
                i1 = 0;
                m = 1;
                for (i = 1; i < n; i++) {
                    i2 = i1;
                    i1 = m + i1;
                    j2   = i1;
                    // Pivots at or below eps are skipped without scaling their column, and rank
                    // counts only the accepted pivots.
                    if(a[i1] > eps) {
                        ++rank;
                        y = Math.Sqrt(a[i1]);
                        a[i1] = y;
                        y = 1.0/y;
                        for(j = m; j<n; ++j) {
                            j2=j+j2;
                            a[j2] = a[j2]*y;
                            i2 = j+i2;
                            j1 = i1;
                            if(m <= j) {
                                for(k = m; k<=j; k++) {
                                    l = i2 + 1 + k;
                                    j1 = k + j1;
                                    a[l] = a[l] - a[j1]*a[j2];
                                    n1 = l;
                                }
                            }
                        }
                    }
                    ++m;
                }

            }
            // After the loop, one more pivot at index n1 gets the same eps test.
            if(a[n1] > eps) {
                rank++;
                a[n1] = Math.Sqrt(a[n1]);
            }
            return rank;
        }

        /// <summary>
        /// Finds k with k(k+1)/2 == n. For example, n=6 gives 3. For n=4, n1 steps 1, 3, 6, passes
        /// 4 and returns 0. For n=0 it also returns 0.
        /// </summary>
        private static int NRowsInPackedSymmetricMatrix(int n) {
            int k = 1, n1=1;
            while(n1 != n) {
                if(n1 > n) return 0;
                ++k;
                n1 = (k+1)*k/2;
            }
            return k;
        }

        public bool BoxMuellerLeftOver() {
            return !m_none_left_over;
        }
        public double NextUniform() {
            return mersenne.genrand_real2();
        }
        public uint NextInt32() {
            return mersenne.genrand_int32();
        }
        public double NextNormal() {
            double   x1, w, y1;

            if(m_none_left_over) {
                do {
                    x1 = 2.0*mersenne.genrand_real2() - 1.0;
                    y1 = 2.0*mersenne.genrand_real2() - 1.0;
                    w  = x1*x1 + y1*y1;
                } while( w >= 1.0 );

                w = Math.Sqrt( (-2.0*Math.Log(w)) / w );
                // The second variate of the pair is stored for the next call.
                m_leftover = w*x1;
                y1 *= w;
                m_none_left_over = false;
            } else {
                y1 = m_leftover;
                m_none_left_over = true;
            }
            return y1;
        }
        public int SpecifyPopulation(double[] CovarianceMatrix) {
            return SpecifyPopulation(CovarianceMatrix, null);
        }
        public int Initialize(int Seed) {
            // Drop any cached normal so the output after reseeding depends only on Seed.
            m_none_left_over = true;
            m_leftover       = 0.0;
            mersenne.init_genrand((uint) Seed);
            return 0;
        }
        public int TimingTest(int N) {
            // Advances the generator, so later outputs shift by N draws. N<=0 draws nothing.
            while(N-- > 0)
                mersenne.genrand_real2();

            return 0;
        }
        /// <summary>
        /// Forward substitution solving Hy=x in place. m walks row i's off-diagonal elements and
        /// then its diagonal.
        /// </summary>
        public int InstantSolve(int n, double[] H, double[] x, ref int errorflag) {
            int i,k,m;
            double dsum;

            m = errorflag = 0;
            for(i=0; i<n; ++i) {
                dsum = x[i];
                for (k=0; k<i; ++k) dsum -= x[k]*H[m++];
                if(H[m] == 0.0) {
                    // x is left partly overwritten when this returns early.
                    errorflag = 1;
                    return 0;
                }
                x[i] = dsum/H[m++];
            }
            return 0;
        }
        public int MahalanobisD2(int n, double[] covsqrt, double[] mean, double[] x, ref double D2, ref int errorflag) {
            int i, k, m;
            double dsum;


            // x is modified in place and holds the whitened vector on return.
            for(i=0; i<n; ++i) x[i] = x[i] - mean[i];

            m = errorflag = 0;
            for(i=0; i<n; ++i) {
                dsum = x[i];
                for (k=0; k<i; ++k) dsum -= x[k]*covsqrt[m++];
                if(covsqrt[m] == 0.0) {
                    errorflag = 1;
                    // D2 keeps the caller's value on this early return.
                    return 0;
                }
                x[i] = dsum/covsqrt[m++];
            }

            dsum = 0;
            // Example: n=1, covsqrt={2}, mean={1}, x={5}. Then x=4, divided by 2 gives 2, so D2=4.
            for(i=0; i<n; ++i) dsum = x[i]*x[i]+dsum;
            D2 = dsum;

            return 0;
        }
        /// <summary>
        /// outvector must be a different array from invector, because each output entry is zeroed
        /// while later rows still read invector.
        /// </summary>
        public int SVMult(int n, double[] matrix, double[] invector, double[] outvector) {
            int i,j,k,l;
            for(i=1; i<=n; ++i) {
                outvector[i-1] = 0.0;
                for(j=1; j<=n; ++j) {
                    if(i>j) l=i; else l=j;
                    if(i<j) k=i; else k=j;
                    // Symmetric lookup, 1-based. For i=1, j=2: l=2, k=1, so the index is 1+1-1=1.
                    outvector[i-1] = matrix[k+(l-1)*l/2-1]*invector[j-1]+outvector[i-1];
                }
            }
            return 0;
        }

        public double SqrDeterminant()
        {
            int			i, l;
            double		detsqrt;

            l = 0;
            detsqrt = 1.0;
            // Product of the factor's diagonal, which is the square root of the determinant of the
            // factored matrix. With no variables the result is 1.0.
            for (i = 0; i < m_NVariables; ++i)
            {
                detsqrt *= m_SSqrt[l];
                l += i+2;
            }
            return detsqrt;
        }
    }
}
