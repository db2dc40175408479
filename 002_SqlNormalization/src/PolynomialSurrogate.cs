/*
 * Predicts a score at a point by fitting an affine function to the stored samples nearest that
 * point with weighted least squares. Each sample's weight is the inverse of its squared distance
 * plus a tiny regularization term. Predict sorts the samples by distance, trims the stored set to
 * 100, and fits using only the nearest minSize. SolveWeighted builds the normal equations and
 * SolveLinear solves them by Gauss-Jordan elimination with partial pivoting. AddSample raises
 * minSize as samples arrive, up to 4.
 */
using System;

using EvdeFen.Sql;

namespace SqlNormalization
{
	sealed class PolynomialSurrogate : IVectorScorer
	{
        public PolynomialSurrogate (int minSize)
		{
            this.samples = new ItemCollection<Sample>();
            this.minSize = minSize;
		}

        public int AddSample(double[] p, double f)
        {
            this.samples.Add(new Sample(p, f));
            // minSize only grows while the count is at most 4. Starting from 2, the third sample
            // makes it 3, the fourth makes it 4, and the fifth leaves it at 4.
            if (this.samples.GetCount() > this.minSize && this.samples.GetCount() <= 4)
            {
                this.minSize = this.samples.GetCount();
            }
            
            return this.samples.GetCount();
        }

        private static double InverseWeight(double a)
        {
            return 1.0 / (a + Regularization);
        }

        /*Approximation.*/
        public double Predict(double[] x)
        {
            // Fewer stored samples than minSize cannot fill the fit rows, so the call fails.
            if (this.samples.GetCount() < this.minSize)
            {
                throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("Insufficient optimization data."));
            }
            
            ItemCollection<Sample> l = this.samples;
            // The sort reorders the stored collection itself, nearest to x first.
            l.SortByComparer (new DistanceComparer (x));
            if (l.GetCount() > 100)
            {
                // Trimming is permanent: samples beyond the 100 nearest to this x are dropped for
                // all later calls.
                this.samples = new ItemCollection<Sample>(l.ToList().GetRange(0, 100));
                l = this.samples;
            }
            
            if (l.GetCount() > this.minSize)
            {
                // Only the nearest minSize samples feed the fit; the stored set keeps the rest.
                l = new ItemCollection<Sample>(l.ToList().GetRange(0, this.minSize));
            }

			int n = x.Length;
			// Each row holds a sample's coordinates plus a trailing 1. The solution therefore has
			// n+1 entries, and the last entry is the intercept.
			double[][] m = new double[this.minSize][];
			for (int i = 0; i < this.minSize; ++i)
			{
				m[i] = new double[n + 1];
			}
			double[] b = new double[this.minSize];
			double[] bi = new double[this.minSize];
			for (int i = 0; i < this.minSize; ++i)
			{
				Sample p = l.ItemAt(i);
				double w = 0.0;
				for (int j = 0; j < n; ++j)
				{
					double diff = p.Point[j] - x[j];
					w += diff * diff;
					m[i][j] = p.Point[j];
				}
				// A sample exactly at x gets weight 1e8, while one at squared distance 1 gets
				// about 1, so near points dominate the fit.
				bi[i] = InverseWeight(w);
				m[i][n] = 1.0;
				b[i] = p.Value;
			}
			double[] xc = SolveWeighted(m, b, n, bi);
			double y = 0.0;
			for (int i = 0; i < n; ++i)
			{
				y += xc[i] * x[i];
			}
			// The prediction is the dot product of the slopes with x, plus the intercept xc[n].
			y += xc[n];
			return y;
		}

        private static double Regularization = 1e-8;

        private sealed class DistanceComparer : System.Collections.Generic.IComparer<Sample>
        {
            private readonly double[] target;
            public DistanceComparer(double[] a)
            {
                this.target = a;
            }

            /// <summary>
            /// Orders samples by squared distance to target. Equal distances compare as 0.
            /// </summary>
            public int Compare(Sample first, Sample second)
            {
                double d1 = SquaredDistance(first, this.target);
                double d2 = SquaredDistance(second, this.target);
                return d1 < d2 ? - 1 : (d1 > d2 ? 1 : 0);
            }
        }
        
        // Helper functions
        
        private static double SquaredDistance(Sample a, double[] c)
        {
            double distance2 = 0.0;
            for (int i = 0; i < a.Point.Length; ++i)
            {
                double diff = a.Point[i] - c[i];
                distance2 += diff * diff;
            }
            
            return distance2;
        }
        
        /// <summary>
        /// Accumulates R = sum of A[i]*p*pᵀ and F = sum of A[i]*p*c[i] over the rows, giving the
        /// weighted normal equations for the d+1 coefficients.
        /// </summary>
        private static double[] SolveWeighted(double[][] a, double[] c, int d, double[] A)
        {
            // Equation is RxTheta = F
            int n = d + 1;
            double[][] R = new double[n][];
            
            for (int i = 0; i < n; i++)
            {
                double[] p = new double[n];
                R[i] = p;
            }
            
            double[] F = new double[n];
            for (int i = 0; i < a.Length; i++)
            {
                double[] p = a[i];
                double Ai = A[i];
                for (int j = 0; j < n; j++)
                {
                    for (int k = 0; k < n; k++)
                    {
                        R[j][k] += Ai * p[j] * p[k];
                    }
                }
                
                for (int j = 0; j < n; j++)
                {
                    F[j] += Ai * p[j] * c[i];
                }
            }
            
            for (int i = 0; i < d + 1; i++)
            {
                // Adding 1e-8 to the diagonal nudges R away from singularity before solving.
                R[i][i] += Regularization;
            }
            
            return SolveLinear(R, F, n);
        }
        
        private static double[] SolveLinear(double[][] a, double[] c, int d)
        {
            double[][] A = new double[d][];
            for (int i = 0; i < d; i++)
            {
                A[i] = new double[d + 1];
            }
            
            for (int i = 0; i < d; i++)
            {
                Clock.L(a[i], 0, A[i], 0, d);
                // The last column of each augmented row holds the right-hand side c[i].
                A[i][d] = c[i];
            }
            
            // Gaussian elimination
            for (int r = 0; r < d; r++)
            {
                // Partial pivoting takes the row with the largest absolute entry in column r,
                // among rows r and below, and swaps it into place.
                int maxr = r;
                for (int i = r + 1; i < d; i++)
                {
                    if (Math.Abs(A[i][r]) > Math.Abs(A[maxr][r]))
                    {
                        maxr = i;
                    }
                }
                
                double[] maxrow = A[r];
                A[r] = A[maxr];
                A[maxr] = maxrow;
                
                double pivot = A[r][r];
                // A pivot below 1e-12 in magnitude means no usable solution, so the call throws
                // instead of dividing.
                if (Math.Abs(pivot) < 1e-12)
                {
                    throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("Singular optimization matrix."));
                }
                
                for (int p = r; p < d + 1; p++)
                {
                    // The pivot row is scaled so its pivot becomes 1. Column r is then cleared
                    // from every other row, above and below.
                    A[r][p] /= pivot;
                }
                
                for (int j = 0; j < d; j++)
                {
                    if (j == r)
	                {
	                	continue;
	                }
                    
                    double factor = A[j][r];
                    for (int p = r; p < d + 1; p++)
                    {
                        A[j][p] -= factor * A[r][p];
                    }
                }
            }
            
            double[] x = new double[d];
            for (int i = 0; i < d; i++)
            {
                // After elimination the left block is the identity, so each unknown is read from
                // the last column.
                x[i] = A[i][d];
            }
            
            return x;
        }

        private ItemCollection<Sample> samples;
        private int minSize;
    }
    
    sealed class Sample
    {
        // Point with known objective function value.
        public readonly double[] Point;
        public readonly double Value;
        
        public Sample(double[] a, double c)
        {
            // The point is cloned because ParameterOptimizer.LoadSample overwrites its current
            // array in place after passing it here.
            Point = (double[]) a.Clone();
            Value = c;
        }
    }
    
}
