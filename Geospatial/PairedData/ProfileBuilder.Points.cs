using System;
using System.Collections.Generic;

namespace Geospatial.PairedData
{
    /// <summary>
    /// Point-by-point building of a profile: (X, Y) pairs are added in order, thinned with
    /// FilterSelf and turned into a Profile by Build.
    /// </summary>
    public partial class ProfileBuilder
    {
        public List<double> X { get; } = new List<double>();
        public List<double> Y { get; } = new List<double>();

        public int PointCount => X.Count;

        public void Add(double x, double y)
        {
            X.Add(x);
            Y.Add(y);
        }

        /// <summary>
        /// Removes the points whose Y lies within tolerance of the straight line between the points
        /// kept on either side (Douglas-Peucker on the vertical offset). The first and last points
        /// always stay.
        /// </summary>
        public void FilterSelf(double tolerance)
        {
            int n = X.Count;
            if (n < 3) return;
            var keep = new bool[n];
            keep[0] = keep[n - 1] = true;
            var stack = new Stack<(int, int)>();
            stack.Push((0, n - 1));
            while (stack.Count > 0)
            {
                var (a, b) = stack.Pop();
                double worst = -1;
                int worstIdx = -1;
                for (int i = a + 1; i < b; i++)
                {
                    double dx = X[b] - X[a];
                    double lineY = dx == 0 ? Y[a] : Y[a] + (Y[b] - Y[a]) * (X[i] - X[a]) / dx;
                    double off = Math.Abs(Y[i] - lineY);
                    if (off > worst) { worst = off; worstIdx = i; }
                }
                if (worstIdx >= 0 && worst > tolerance)
                {
                    keep[worstIdx] = true;
                    stack.Push((a, worstIdx));
                    stack.Push((worstIdx, b));
                }
            }
            int w = 0;
            for (int i = 0; i < n; i++)
            {
                if (!keep[i]) continue;
                X[w] = X[i];
                Y[w] = Y[i];
                w++;
            }
            X.RemoveRange(w, n - w);
            Y.RemoveRange(w, n - w);
        }

        /// <summary>A profile holding copies of the points added.</summary>
        public Profile Build()
        {
            return Profile.FromBuffers(X.ToArray(), Y.ToArray());
        }
    }
}
