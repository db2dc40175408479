/*
 * Tunes a parameter vector by momentum gradient descent over a PolynomialSurrogate fitted to
 * observed scores. SetSamples loads a table of starting points. Each Step records the current
 * point with its score a. Until minTuneSize samples are recorded, Step just moves to the next
 * stored point. After that it estimates a smoothed central-difference gradient of the surrogate
 * and moves against it. SetSamples must run before any Step that still collects samples.
 */
namespace SqlNormalization {
	sealed class ParameterOptimizer
	{
		
		private PolynomialSurrogate surrogate;
        private double[][] samples;
        private readonly int minTuneSize;
        private int sampleIndex;
        private double[] current;
        private double[] velocity;
        private double[] gradient;

		public ParameterOptimizer (int d, int minTuneSize)
		{
            this.current = new double[d];
            this.minTuneSize = minTuneSize;
            this.surrogate = new PolynomialSurrogate(minTuneSize);
		}
		
		public static double[] Combine(double a, double[] xp, double b, double[] xn)
		{
			double[] xm = new double[xp.Length];
			for (int i = 0; i < xp.Length; i++)
				xm[i] = a * xp[i] - b * xn[i];
			return xm;
		}

		private static double[] EstimateGradient(IVectorScorer f, double[] xn, double h, double[] sd, double E)
		{
			int n = xn.Length;
			double[] sdn = new double[n];
			for (int i = 0; i < n; ++i) {
				double[] xr = (double[]) xn.Clone ();
				double[] xl = (double[]) xn.Clone ();
				xr [i] += h;
				xl [i] -= h;
				
				double yr = f.Predict (xr);
				double yl = f.Predict (xl);
				// Central difference with step h. With h=0.1, yr=1.2 and yl=1.0, the slope is
				// 0.2/0.2=1.
				sdn [i] = (yr - yl) / (2 * h);
				
				// Extra smoothing.
				sdn [i] = E * sd [i] + (1.0 - E) * sdn [i];
			}
			return sdn;
		}

		private void  LoadSample(int a)
		{
			for (int i = 0; i < this.samples.Length; ++i)
			{
				// Samples are stored by dimension, then by sample, so sample a is column a.
				// samples.Length must not exceed the vector length d.
				this.current[i] = this.samples[i][a];
			}
		}
		
		public void SetSamples(double[][] f)
		{
			this.samples = new double[f.Length][];
			for (int i = 0; i < f.Length; ++i)
			{
				int s = f[i].Length;
				// Each row needs at least minTuneSize entries. Pre-tuning Steps load indices 1
				// through minTuneSize-1, which keeps every load in range.
				if (s < this.minTuneSize)
				{
					throw DriverErrors.CreateFromRecord(new EvdeFen.Sql.ErrorRecord("Incorrect optimization parameters."));
				}
				this.samples[i] = new double[s];
				for (int j = 0; j < s; ++j)
				{
					this.samples[i][j] = f[i][j];
				}
			}
			this.sampleIndex = 0;
			this.LoadSample(this.sampleIndex);
		}

		public double[] Step(double a, double[] df0_dx0Out)
		{
			// Deal with external initial point here.
			if (df0_dx0Out != null && df0_dx0Out.Length == this.current.Length)
			{
				// A caller-supplied point of matching length replaces current by reference, so the
				// caller's array becomes the working point.
				this.current = df0_dx0Out;
			}
			
			// The sample count is compared with this object's minTuneSize, not with the
			// surrogate's own growing minimum.
			if (this.surrogate.AddSample(this.current, a) < this.minTuneSize)
			{
				this.LoadSample((this.sampleIndex = this.sampleIndex + 1));
				return this.current;
			}
			
			if (this.velocity == null)
			{
				this.velocity = new double[this.current.Length];
			}
			if (this.gradient == null)
			{
				this.gradient = new double[this.current.Length];
			}
			
			this.gradient = EstimateGradient(this.surrogate, this.current, Delta, this.gradient, Smoothing);
			this.velocity = Combine(Momentum, this.velocity, LearningRate, this.gradient);
			// Subtracting -1 times velocity adds it. Starting from velocity 0 and gradient 2,
			// velocity becomes -1 and the point moves by -1.
			this.current = Combine(1.0, this.current, - 1.0, this.velocity);

            return this.current;
		}

        private static double LearningRate = 0.5;
        private static double Momentum = 0.8;
        private static double Smoothing = 0.1;
        private static double Delta = 0.1;

    }
}
