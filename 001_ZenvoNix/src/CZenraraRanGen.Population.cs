namespace ZenvoNix
{
    public partial class CZenraraRanGen
    {
        /// <summary>
        /// CovarianceMatrix is a lower triangle packed by rows; Means may be null for zero means.
        /// Keeps the square-root factor of the covariances and its rank. Returns 0, or 1 when the
        /// array's length is not that of a packed triangle.
        /// </summary>
        public unsafe int SpecifyPopulation(double[] CovarianceMatrix, double[] Means) {
            int n = NRowsInPackedSymmetricMatrix(CovarianceMatrix.Length);
            if(n == 0) return 1;

            m_NVariables = n;
            m_Means = new double[n];
            if(Means != null) CopyDoubleArray(m_Means, Means, n);
            m_SSqrt = new double[CovarianceMatrix.Length];
            CopyDoubleArray(m_SSqrt, CovarianceMatrix, CovarianceMatrix.Length);
            fixed(double* s = m_SSqrt) m_Rank = special_chsqrt(s, n, m_CholeskyEpsilon);
            m_Work = new double[n];
            return 0;
        }
    }
}
