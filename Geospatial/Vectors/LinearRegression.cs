/*
 * Fits a least-squares plane z = a·x + b·y + c to points added one at a time and returns c, the
 * fitted z at a chosen base point. Add shifts each point by the base and folds it into running
 * sums, optionally weighted, so no points are stored. SolveZ or SolveZWithWeights then solves the
 * 3×3 normal equations for c by Cramer's rule. Both fall back to a mean when there are too few
 * points or the system is singular. Clear resets the sums so one instance can be reused.
 */
using System;

namespace Geospatial.Vectors
{
    public class PlanarRegression
    {
        /// <summary>
        /// Subtracted from every added point. The solved intercept is therefore the plane's value
        /// at this point, and the sums stay small beside large world coordinates.
        /// </summary>
        private double _baseX;
        private double _baseY;

        private double _sumX2 = 0.0;
        private double _sumX = 0.0;

        private double _sumY2 = 0.0;
        private double _sumY = 0.0;

        private double _sumZ = 0.0;

        private double _sumXY = 0.0;
        private double _sumYZ = 0.0;
        private double _sumXZ = 0.0;

        private double _sumWeight = 0.0;
        /// <summary>
        /// Counts added points. The weighted Add returns early on a zero weight, so those points
        /// are not counted.
        /// </summary>
        private int _n = 0;
        
        public double SumWeights => _sumWeight;
        public int Count => _n;

        public PlanarRegression(double baseX, double baseY)
        {
            _baseX = baseX;
            _baseY = baseY;
        }

        public PlanarRegression(Point basePt)
        {
            _baseX = basePt.X;
            _baseY = basePt.Y;
        }

        /// <summary>
        /// Based at the origin; Clear(Point) moves the base before reuse.
        /// </summary>
        public PlanarRegression() : this(0d, 0d) { }

        /// <summary>
        /// Empties the sums and moves the base point, so one instance serves point after point.
        /// </summary>
        public void Clear(Point basePt)
        {
            Clear();
            _baseX = basePt.X;
            _baseY = basePt.Y;
        }

        public void Clear()
        {
            _sumX2 = 0.0;
            _sumX = 0.0;

            _sumY2 = 0.0;
            _sumY = 0.0;

            _sumZ = 0.0;

            _sumXY = 0.0;
            _sumYZ = 0.0;
            _sumXZ = 0.0;

            _sumWeight = 0.0;
            _n = 0;
        }

        public void Add(Point pt, double z)
        {
            Add(pt.X, pt.Y, z);
        }

        public void Add(Point pt, double z, double weight)
        {
            Add(pt.X, pt.Y, z, weight);
        }

        public void Add(double wx, double wy, double z)
        {
            var x = wx - _baseX;
            var y = wy - _baseY;

            _sumX2 += (x * x);
            _sumX += x;

            _sumY2 += (y * y);
            _sumY += y;

            _sumZ += z;

            _sumXY += (x * y);
            _sumYZ += (y * z);
            _sumXZ += (x * z);

            _n++;
        }

        public void Add(double wx, double wy, double z, double weight)
        {
            if (weight == 0.0) return;

            var x = wx - _baseX;
            var y = wy - _baseY;

            _sumX2 += (x * x) * weight;
            _sumX += x * weight;

            _sumY2 += (y * y) * weight;
            _sumY += y * weight;

            _sumZ += z * weight;

            _sumXY += (x * y) * weight;
            _sumYZ += (y * z) * weight;
            _sumXZ += (x * z) * weight;

            _n++;
            _sumWeight += weight;
        }

        public double Determinant()
        {
            // Determinant of the normal-equation matrix [[Σx², Σxy, Σx], [Σxy, Σy², Σy], [Σx, Σy,
            // n]], expanded along its first row. It is zero when the points are collinear in plan.
            var det = _sumX2 * (_sumY2 * _n - _sumY * _sumY) - _sumXY * (_sumXY * _n - _sumY * _sumX) + _sumX * (_sumXY * _sumY - _sumY2 * _sumX);

            return det;
        }

        public double DeterminantWithWeights()
        {
            // Same expansion with the weight total in place of n, matching the weighted sums.
            var det = _sumX2 * (_sumY2 * _sumWeight - _sumY * _sumY) - _sumXY * (_sumXY * _sumWeight - _sumY * _sumX) + _sumX * (_sumXY * _sumY - _sumY2 * _sumX);
            return det;
        }

        public double SolveZ()
        {
            // With one point its own z is returned. With two points their plain average is
            // returned, since a plane is not determined by them.
            if (_n == 1)
            {
                return _sumZ;
            }

            if (_n == 2)
            {
                return _sumZ * 0.5;
            }

            var determinant = Determinant();

            // Only an exact zero is tested; collinear points fall back to the mean z. With no
            // points every sum is zero, so this branch returns 0/0, which is NaN.
            if (determinant == 0.0)
            {
                return _sumZ / _n;
            }

            // Cramer's rule for c uses the matrix with its last column replaced by (Σxz, Σyz, Σz).
            // Example: base (0,0) and points (0,0,1), (1,0,3), (0,1,5) give determinant 1,
            // numerator 1, result 1, which matches z = 1 + 2x + 4y.
            var res = (_sumX2 * (_sumY2 * _sumZ - _sumYZ * _sumY) - _sumXY * (_sumXY * _sumZ - _sumYZ * _sumX) + _sumXZ * (_sumXY * _sumY - _sumY2 * _sumX)) / determinant;

            return res;

        }

        public double SolveZWithWeights()
        {
            if (_n == 0) return double.NaN;

            // One or two weighted points give their weighted mean z.
            if (_n == 1)
            {
                return _sumZ / _sumWeight;
            }

            if (_n == 2)
            {
                return _sumZ / _sumWeight;
            }

            var determinant = DeterminantWithWeights();

            // A tolerance test rather than exact zero; near-singular systems return the weighted
            // mean.
            if (Math.Abs(determinant) < 0.00000001)
            {
                return _sumZ / _sumWeight;
            }

            var res = (_sumX2 * (_sumY2 * _sumZ - _sumYZ * _sumY) - _sumXY * (_sumXY * _sumZ - _sumYZ * _sumX) + _sumXZ * (_sumXY * _sumY - _sumY2 * _sumX)) / determinant;

            return res;

        }



    }

    public class PlanarRegression3x3
    {

    }
}
