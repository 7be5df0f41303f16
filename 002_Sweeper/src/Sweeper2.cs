using System;
using System.Linq;

// Swept form of covariance matrix 
// Missing values can be given arbitrary numerical values

namespace Sweeper
{
    public class Sweeper2
    {
        //  Original covariances and means
        // 'covariances' array is lower *triangle* formatted
        //  Swept array used for sweeping

        private double eps;
        private double det;
        private int SizeOfWorkspace;
        private double[] Workspace;
        private double MissingValueCode;
        private int NVariables;
        private int NObserved;
        private int NUnobserved;
        private double[] OriginalCovariances;
        private double[] OriginalMeans;
        private double[] SweptMatrix;
        private double[] DeviationScores;
        private bool[] ValueIsMissing;
        private int[] VariableList;
        //  Sweeping procedure
        //  Sweeps the n x n matrix 'c' on the 'nlist' pivots in 'list' and
        //  returns the number of pivots skipped as near-singular
        private int sweep1(int n, double[] c, int nlist, int[] list)
        {
            double[] vwork;
            int idx;
            int rowstart;
            int temp;
            int column;
            int row;
            int r;
            double scale;
            double abscale;
            int q;
            int pivot;
            int skipped = 0;
            //
            // Make sure workspace is at least 'n' long
            //
            if (SizeOfWorkspace != n)
            {
                SizeOfWorkspace = n;
                Workspace = new double[n];
            }
            det = 1.0;
            for (q = 0; q < nlist; q++)
            {
                row = list[q];
                rowstart = row * n;
                pivot = rowstart + row;
                // A pivot with magnitude under eps is skipped, not swept, and counted in the
                // return value; det then omits that factor, so det is the product of only the
                // pivots actually swept.
                if (Math.Abs(c[pivot]) < eps)
                {
                    skipped = skipped + 1;
                    continue;
                }
                // det is reset to 1 on every sweep1 call, so after MakeComplete it holds the
                // product of the observed-variable pivots taken in the order they were swept, e.g.
                // pivots 4 then 0.5 give det 2.
                det *= c[pivot];
                scale = 1.0 / c[pivot];
                // Scaling by the absolute value keeps the sign of the original pivot row and
                // column entries; a negative pivot would therefore not flip their signs.
                abscale = Math.Abs(scale);
                //   I store row in to vwork to make it easier to vectorize
                //   and to turn matrix multiplication into dot product
                vwork = Workspace;
                // The pivot row is copied first because the loop below overwrites c in place, and
                // every other row's update needs the pre-sweep pivot row values.
                for (r = 0; r < n; r++)
                {
                    vwork[r] = c[rowstart + r];
                }
                idx = 0;
                for (r = 0; r < n; r++)
                {
                    if (r != row)
                    {
                        //  Following loop should break down into sum of two
                        //  vector dot products (row.col + row.col) but I have
                        //  optimised it instead to only use one product
                        //
                        //   read traditional column vector for row=idx+row.col
                        //   and put working row row.col into vwork
                        //   After that, it's just dot products

                        // dprod uses the copied entry vwork[r], i.e. c[row, r] before the sweep,
                        // which by symmetry stands for c[r, row]; this relies on c being a full
                        // symmetric matrix.
                        double dprod = vwork[r] * scale;
                        column = 0;
                        do
                        {
                            if (column == row)
                            {
                                // The pivot column entry of a non-pivot row is scaled rather than
                                // updated; it is later the coefficient used to predict row r from
                                // the pivot variable.
                                c[idx] = c[idx] * abscale;
                                idx = idx + 1;
                            }
                            else
                            {
                                //    c[row.col] = c[row.col] - vwork.row*(col)
                                c[idx] = c[idx] - vwork[column] * dprod;
                                idx = idx + 1;
                            }
                            column++;
                        }
                        while (column < n);
                    }
                    else
                    {
                        temp = n;
                        do
                        {
                            //  c[.row] = c[.row] * abs(scale)
                            c[idx] = c[idx] * abscale;
                            idx = idx + 1;
                            temp--;
                        }
                        while (temp > 0);
                    }
                }
                // The pivot's own diagonal becomes -1/pivot; together with the row and column
                // scaled by |1/pivot| this is the swept form that the imputation in MakeComplete
                // reads regression coefficients from.
                c[pivot] = -scale;
            }
            return skipped;
        }
        private int MakePattern(int key, double[] x)
        {
            int p;
            int col;
            int temp;
            bool flag;
            if (key == 1) // X-matrix has been set on call
            {
                for (col = 0; col < NVariables; col++)
                {
                    // A value is missing only when it exactly equals MissingValueCode; a NaN code
                    // never matches, since NaN compares unequal to itself.
                    ValueIsMissing[col] = x[col] == MissingValueCode;
                }
            }
            else
            {
                // Mode 2 returns at once without rebuilding the pattern or resweeping, leaving the
                // previous SweptMatrix in use.
                if (key == 2) // vector-by-vector update
                {
                    return 0;
                }
                else
                {
                    //
                    //  key=3 - optimal update mode
                    //
                    if (key == 3) // using old pattern as initial guess
                    {
                        flag = false;
                        for (col = 0; col < NVariables; col++)
                        {
                            if ((x[col] == MissingValueCode) != ValueIsMissing[col])
                            {
                                flag = true;
                                ValueIsMissing[col] = !ValueIsMissing[col];
                            }
                        }
                        //
                        //  flag==false means no change in pattern
                        //
                        if (!flag)
                        {
                            return 0;
                        }
                    }
                }
            }
            //
            //  Permute order of variables with missing variables last
            //
            p = 0;
            // VariableList holds the observed indices first, then the missing ones, both in
            // ascending order; NObserved marks the boundary, e.g. missing {1} of 4 variables gives
            // 0,2,3,1.
            for (col = 0; col < NVariables; col++)
            {
                if (!(ValueIsMissing[col]))
                {
                    VariableList[p] = col;
                    p = p + 1;
                }
            }
            NObserved = p;
            NUnobserved = NVariables - p;
            for (col = 0; col < NVariables; col++)
            {
                if (ValueIsMissing[col])
                {
                    VariableList[p] = col;
                    p = p + 1;
                }
            }
            //
            //  Copy original covariances to new matrix
            //
            temp = 0;
            // The sweep starts every time from a fresh copy, since sweeping is applied in place
            // and OriginalCovariances must stay unswept.
            while (temp < NVariables * NVariables)
            {
                SweptMatrix[temp] = OriginalCovariances[temp];
                temp = temp + 1;
            }
            //
            // Now sweep on missing values
            //

            return sweep1(NVariables, SweptMatrix, NObserved, VariableList);
        }
        /// <summary>
        /// covariances is read row by row as a lower triangle of n*(n+1)/2 entries, e.g. n=3 gives
        /// c00, c10, c11, c20, c21, c22; means must hold at least n values. The method calls below
        /// assume n greater than zero.
        /// </summary>
        public Sweeper2(int n, double[] covariances, double[] means, double xMissingValueCode)
        {
            eps = 1e-15;
            SizeOfWorkspace = 0;
            Workspace = null;
            //
            // This code creates a copy of the 'covariances' matrix, but swaps
            // the formatting from lower-triangular to full symmetric
            // (i.e. if entry is missing in covariances, it is copied from the
            // mirrored entry)
            //
            MissingValueCode = xMissingValueCode;
            int packed;
            int row;
            int rowstart;
            int mirror;
            int col;
            NVariables = n;
            OriginalCovariances = new double[n * n];
            packed = 0;
            row = 0;
            if (0 < n)
            {
                rowstart = 0;
                do
                {
                    col = 0;
                    mirror = row;
                    do
                    {
                        // Each triangle entry is written to both (row, col) and its mirror
                        // (col, row), so the stored matrix is fully symmetric as sweep1
                        // requires.
                        OriginalCovariances[rowstart + col] = covariances[packed];
                        OriginalCovariances[mirror] = covariances[packed];
                        packed = packed + 1;
                        col = col + 1;
                        mirror = n + mirror;
                    }
                    while (col <= row);
                    row = row + 1;
                    rowstart = n + rowstart;
                }
                while (row < n);
            }

            OriginalMeans = new double[n];
            col = 0;
            if (0 < n)
            {
                do
                {
                    OriginalMeans[col] = means[col];
                    col = col + 1;
                }
                while (col < n);
            }

            SweptMatrix = new double[n * n];

            DeviationScores = new double[n];

            ValueIsMissing = new bool[n];

            VariableList = new int[n];
        }
        /// <summary>
        /// rcov receives the residual covariance of the missing variables as a lower triangle in
        /// missing-variable order, so it needs NUnobserved*(NUnobserved+1)/2 slots. It reflects the
        /// most recent MakeComplete call.
        /// </summary>
        public void ResidualCov(double[] rcov)
        {
            int packed, col;
            int col2, idx;
            packed = 0;
            col = 0;
            if (0 < NUnobserved)
            {
                do
                {
                    col2 = 0;
                    do
                    {
                        idx = VariableList[NObserved + col] * NVariables
                                + VariableList[NObserved + col2];
                        rcov[packed] = SweptMatrix[idx];
                        packed = packed + 1;
                        col2 = col2 + 1;
                    }
                    while (col2 <= col);
                    col = col + 1;
                }
                while (col < NUnobserved);
            }
        }
        /// <summary>
        /// x is overwritten in place: each missing entry is replaced by its mean plus the swept
        /// coefficients times the observed deviations. The return value is the count of
        /// near-singular pivots skipped, 0 when none were.
        /// </summary>
        public int MakeComplete(double[] x)
        {
            //
            //  Uses the swept matrix M to compute M*x = XP
            //
            //  x[]     at input vector x(obs) but x(mis)=missingvaluecode
            //          at output vector (x(obs),XP)
            //
            //  Note: where this function is called from a multiprocess loop
            //        lock may be necessary if it is used on a shared SweptMatrix.
            // 
            //
            int col, skipped, unobs;
            int rowstart, observed, row;
            double sumprod;
            // Mode 1 always rebuilds the pattern and resweeps, so each call costs a full sweep
            // even if the pattern repeats.
            skipped = MakePattern(1, x);
            col = 0;
            if (0 < NVariables)
            {
                do
                {
                    // Deviations are only refreshed for observed variables; entries for missing
                    // ones keep old values but are never read, since the prediction loop sums only
                    // over observed indices.
                    if (!(ValueIsMissing[col]))
                    {
                        DeviationScores[col] = x[col] - OriginalMeans[col];
                    }
                    col = col + 1;
                }
                while (col < NVariables);
            }
            //
            // Use sweep array to predict missing values (if any)
            //
            unobs = 0;
            if (0 < NUnobserved)
            {
                do
                {
                    row = VariableList[NObserved + unobs];
                    sumprod = 0.0;
                    col = 0;
                    if (0 < NObserved)
                    {
                        rowstart = NVariables * row;
                        do
                        {
                            observed = VariableList[col];
                            sumprod = (SweptMatrix[rowstart + observed]
                               * DeviationScores[observed]) + sumprod;
                            col = col + 1;
                        }
                        while (col < NObserved);
                    }
                    //
                    // Compute the unobserved missing variables
                    // and 'Impute' them
                    //
                    x[row] = OriginalMeans[row] + sumprod;
                    unobs = unobs + 1;
                }
                while (unobs < NUnobserved);
            }
            return skipped;
        }
        /// <summary>
        /// eps sets the near-singular pivot threshold used by later sweeps; it defaults to 1e-15.
        /// </summary>
        public void SetEps(double e)
        {
            eps = e;
        }
        public double GetDet()
        {
            return det;
        }
    }
}
