/*
 * Computes the cumulative distribution of a normal distribution with a fixed mean and standard
 * deviation, and its inverse. The CDF comes from the regularized lower incomplete gamma function
 * at a = 0.5, which equals the error function of abs(value − mean) / (stdv·√2). RegularizedGammaP
 * and RegularizedGammaQ choose a power series or a continued fraction depending on x, and both
 * normalize with LogGamma. The inverse runs Newton's method on GetCdf, uses GetPdf as the slope
 * and starts at the mean.
 */
using System;

namespace GARNEMEX.Plotting.SciChart2D.Charts.Sci.ChartAxis.Probability
{
    public class Computations
    {
        /// <summary>
        /// Any value within this distance of zero in the continued fraction is replaced by it, so
        /// no step divides by zero.
        /// </summary>
        private const double Tiny = 1e-50;

        private readonly double _mean;
        private readonly double _stdv;

        public Computations(double mean, double stdv)
        {
            _mean = mean;
            _stdv = stdv;
        }

        /// <summary>
        /// For value ≥ mean the result is 0.5·(1 + P(0.5, z)), and below the mean it is 0.5·(1 −
        /// P(0.5, z)), where z = (value − mean)² / (2·stdv²). Example: with mean 0, stdv 1 and
        /// value 1, z = 0.5 and P ≈ 0.6827, giving about 0.8413; value −1 gives about 0.1587.
        /// </summary>
        public double GetCdf(double value)
        {
            double answer;
            if (double.IsPositiveInfinity(value))
            {
                answer = 1.0;
            }
            else if (double.IsNegativeInfinity(value))
            {
                answer = 0.0;
            }
            else if (value >= _mean)
            {
                answer = .5 * (1 + RegIncompleteGamma(0.5, (value - _mean) * (value - _mean) / (2 * _stdv * _stdv)));
            }
            else
            {
                answer = .5 * (1 - RegIncompleteGamma(0.5, (value - _mean) * (value - _mean) / (2 * _stdv * _stdv)));
            }

            return answer;
        }

        public double InvCdf(double p)
        {
            double answer;

            // Probabilities at or beyond 0 and 1 map straight to the infinite tails, because the
            // CDF never reaches them and Newton's method would not stop there.
            if (p <= 0.0)
                answer = double.NegativeInfinity;
            else if (p >= 1.0)
                answer = double.PositiveInfinity;
            else
            {
                // Starting at the mean, where the CDF is 0.5, the search stops when the CDF is
                // within 1e-10 of p, and otherwise returns NaN after 100 steps.
                answer = Newton(p, _mean, 1e-10, 100);
            }

            return answer;
        }

        private double GetPdf(double value)
        {
            return Math.Exp(-1 * ((value - _mean) * ((value - _mean)) / (2 * _stdv * _stdv))) / (Math.Sqrt(2 * Math.PI) * _stdv);
        }

        private double Newton(double y, double xGuess, double tolY, int maxIter)
        {
            var xNew = xGuess;
            var fNew = GetCdf(xNew) - y;

            var answer = double.NaN;
            for (var i = 0; i < maxIter; i++)
            {
                var pdf = GetPdf(xNew);
                // A density below double.Epsilon means the slope has vanished far in a tail, so
                // the current estimate is returned instead of dividing by it.
                if (double.Epsilon > Math.Abs(pdf))
                {
                    answer = xNew;
                    break;
                }

                xNew = xNew - fNew / (pdf);
                fNew = GetCdf(xNew) - y;
                if (Math.Abs(fNew) <= tolY)
                {
                    answer = xNew;
                    break;
                }
            }

            return answer;
        }

        private static double RegIncompleteGamma(double t, double x)
        {
            // returns P - there is also Q that can be returned with a given RegularizedGammaQ formulation
            return RegularizedGammaP(t, x, 1e-14, int.MaxValue);
        }

        #region Regularized Gamma Functions

        /// <summary>
        /// Invalid input (NaN, a ≤ 0 or x &lt; 0) gives NaN and x = 0 gives 0. For x ≥ a + 1 the
        /// result is 1 − Q. RegularizedGammaQ calls back here only for x &lt; a + 1, so the two
        /// never recurse into each other endlessly.
        /// </summary>
        private static double RegularizedGammaP(double a, double x, double epsilon, int maxIterations)
        {
            double answer = 0;
            if (!double.IsNaN(a) && !double.IsNaN(x) && a > 0 && x >= 0)
            {
                if (x == 0)
                {
                    answer = 0.0;
                }
                else if (x >= a + 1)
                {
                    // Computed using the Gamma Q function to reduce normalizing.
                    answer = 1.0 - RegularizedGammaQ(a, x, epsilon, maxIterations);
                }
                else
                {
                    // Each term is the previous one times x / (a + n), so term n is x^n /
                    // (a(a+1)…(a+n)). Summing stops when a term drops below epsilon relative to
                    // the sum, when the count reaches maxIterations, or when the sum overflows.
                    double n = 0.0, an = 1.0 / a, sum = an;
                    while (Math.Abs(an / sum) > epsilon &&
                           n < maxIterations &&
                           sum < double.PositiveInfinity)
                    {
                        // compute next term in the series and add

                        n++;
                        an *= x / (a + n);
                        sum += an;
                    }

                    // If the iteration limit is reached, answer keeps its initial 0; an overflowed
                    // sum gives 1.
                    if (n < maxIterations)
                    {
                        if (double.IsInfinity(sum))
                        {
                            answer = 1.0;
                        }
                        else
                        {
                            // The series is scaled by e^(−x)·x^a / Γ(a), with Γ taken in log form
                            // so large intermediate values do not overflow.
                            answer = Math.Exp(-x + (a * Math.Log(x)) - LogGamma(a)) * sum;
                        }
                    }
                }
            }
            else
            {
                answer = double.NaN;
            }

            return answer;
        }

        //  Returns the complemented regularized gamma function.
        private static double RegularizedGammaQ(double a, double x, double epsilon, int maxIterations)
        {
            double answer;
            if (!double.IsNaN(a) && !double.IsNaN(x) && a > 0 && x >= 0)
            {
                if (x == 0)
                {
                    answer = 1.0;
                }
                else if (x < a + 1)
                {
                    // Computed using the Gamma P function to reduce normalizing.
                    answer = 1.0 - RegularizedGammaP(a, x, epsilon, maxIterations);
                }
                else
                {
                    // Q is the same prefactor e^(−x)·x^a / Γ(a), divided by the continued-fraction
                    // value.
                    double ret = EvaluateCfGammaQ(a, x, epsilon, maxIterations);
                    ret = 1.0 / ret;
                    answer = Math.Exp(-x + (a * Math.Log(x)) - LogGamma(a)) * ret;
                }
            }
            else
            {
                answer = double.NaN;
            }

            return answer;
        }

        //  Evaluates the continued fraction for incomplete gamma function by
        //  Lentz's algorithm.
        private static double EvaluateCfGammaQ(double a, double x, double epsilon, int maxIterations)
        {
            // Create the first term
            var b = 1.0 - a + x;
            if (Math.Abs(b - 0.0) < Tiny)
            {
                b = Tiny;
            }

            // Set up the variables.
            var n = 1;
            var last = 0.0;
            var D = b;
            var C = b;
            var fCf = b;

            // Loop till we have either reached the max number of iterations
            // or accuracy of within epsilon.
            for (; n < maxIterations; n++)
            {
                // Set up the terms for a & b for this iteration.
                var an = 2.0 * n + 1.0 - a + x;
                // The coefficients for step n: an grows by 2 each step, and bn = n(a − n) is the
                // partial numerator.
                var bn = n * (a - n);

                // Perform much as the modified Lentz's method 
                // (as specified in "Numerical Recipes") to
                // get the best approximation of the Continued Fractional
                // Expansion for this stage.
                D = an + bn * last;
                if (Math.Abs(D - 0.0) < Tiny)
                {
                    D = Tiny;
                }

                C = an + bn / C;
                if (Math.Abs(C - 0.0) < Tiny)
                {
                    C = Tiny;
                }

                D = 1.0 / D;
                // delta is the ratio between successive approximations; once it is within epsilon
                // of 1, the running product fCf has converged.
                var delta = C * D;
                fCf = fCf * delta;

                // Level of accuracy reached.
                if (Math.Abs(delta - 1.0) < epsilon)
                    break;

                last = D;
            }

            return fCf;
        }

        //  Computes the natural log of the gamma function of the argument.
        private static double LogGamma(double t)
        {
            if (!double.IsNaN(t) && t > 0)
            {
                // The reflection Γ(t)Γ(1 − t) = π / sin(πt) maps arguments below 0.5 to 1 − t,
                // which is above 0.5. The CDF's own call uses t = 0.5 and skips this branch.
                if (t < 0.5)
                {
                    return Math.Log(Math.PI) - Math.Log(Math.Sin(Math.PI * t)) - LogGamma(1.0 - t);
                }

                double[] p =
                {
                    676.5203681218851, -1259.1392167224028, 771.32342877765313, -176.61502916214059,
                    12.507343278686905, -0.13857109526572012, 9.9843695780195716e-6, 1.5056327351493116e-7
                };
                var g = 7.0;

                // The sum is evaluated at t − 1 so the result is ln Γ of the original t: a = c₀ +
                // Σ p[i] / (t + i + 1), then ½ln(2π) + ln a − t1 + (t + ½)·ln t1, with t1 = t + g
                // + ½.
                t -= 1;

                var a = 0.99999999999980993;
                for (var i = 0; i < p.Length; ++i)
                {
                    a += p[i] / (t + i + 1);
                }

                var t1 = t + g + 0.5;
                return 0.5 * Math.Log(2 * Math.PI) + Math.Log(a) - t1 + (t + 0.5) * Math.Log(t1);
            }

            return double.NaN;
        }

        #endregion
    }
}
