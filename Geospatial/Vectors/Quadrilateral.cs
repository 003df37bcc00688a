/*
 * Maps points between a quadrilateral and a local square whose corners sit at cx, cy = ±1, using
 * bilinear blending of the four corners. WeightedValue is the forward blend, and GlobalCoordinates
 * applies it to the corner positions. ComputationCoordinates inverts that map with Newton-Raphson
 * steps built from Jacobian. InterpolationWeights then evaluates each corner's blend factor at the
 * recovered coordinates.
 */
using System;
using Utility;

namespace Geospatial.Vectors
{
    public struct Quadrilateral
    {
        public Point TopLeft;
        public Point TopRight;
        public Point BottomRight;
        public Point BottomLeft;

        public Quadrilateral(Point TopLeft, Point TopRight, Point BottomRight, Point BottomLeft)
        {
            this.TopLeft = TopLeft;
            this.TopRight = TopRight;
            this.BottomRight = BottomRight;
            this.BottomLeft = BottomLeft;
        }

        /// <summary>
        /// For additional help, see 
        /// http://stackoverflow.com/questions/2778240/detection-of-a-defined-point-in-quadrilateral-image
        /// </summary>
        /// <param name="p">Point to determine the weights of</param>
        public void InterpolationWeights(Point p, out double topLeftWeight, out double topRightWeight, out double bottomRightWeight, out double bottomLeftWeight)
        {
            double cx, cy;
            ComputationCoordinates(p, out cx, out cy);

            topLeftWeight = WeightedValue(cx, cy, 1.0, 0.0, 0.0, 0.0);
            topRightWeight = WeightedValue(cx, cy, 0.0, 1.0, 0.0, 0.0);
            bottomRightWeight = WeightedValue(cx, cy, 0.0, 0.0, 1.0, 0.0);
            // The four blend factors always sum to 1, so the last weight is taken as the remainder
            // instead of a fourth WeightedValue call.
            bottomLeftWeight = 1.0 - topLeftWeight - topRightWeight - bottomRightWeight;
        }


        public void ComputationCoordinates(Point p, out double cx, out double cy)
        {
            double tolerance = 0.000001;    //Upper limit on how wrong our guess can be

            //Make an initial guess for the rough coordinates cx and cy
            cx = 0.0;
            cy = 0.0;
            // These are passed by ref below, so they must be assigned before the first call.
            double dcx = 0.0, dcy = 0.0;

            //Newton-Raphson loop to estimate the computation coordinates
            int ct = 0;
            // The loop repeats until both steps fall below tolerance; the start point (0,0) is the
            // centre of the local square.
            do
            {
                double px = WeightedValue(cx, cy, this.TopLeft.X, this.TopRight.X, this.BottomRight.X, this.BottomLeft.X);
                double py = WeightedValue(cx, cy, this.TopLeft.Y, this.TopRight.Y, this.BottomRight.Y, this.BottomLeft.Y);

                double JXsee, JYsee, JXeta, JYeta;
                // These are the partial derivatives of the mapped x and y with respect to cx (see)
                // and cy (eta), forming the matrix of the linear step.
                Jacobian(cx, cy, out JXsee, out JYsee, out JXeta, out JYeta);

                // Solve the Newton-Raphson equations
                Utility.MathHelpers.Solve2x2(JXsee, JXeta, JYsee, JYeta, p.X - px, p.Y - py, ref dcx, ref dcy);

                cx = cx + dcx;
                cy = cy + dcy;

                ct = ct + 1;
                // After 1000 iterations the last estimate is returned with no signal that it did
                // not converge.
                if (ct > 1000) { break; }               // Divergence
            } while (!(System.Math.Abs(dcx) < tolerance) || !(System.Math.Abs(dcy) < tolerance));
        }

        public Point GlobalCoordinates(double cx, double cy)
        {
            double x = WeightedValue(cx, cy, this.TopLeft.X, this.TopRight.X, this.BottomRight.X, this.BottomLeft.X);
            double y = WeightedValue(cx, cy, this.TopLeft.Y, this.TopRight.Y, this.BottomRight.Y, this.BottomLeft.Y);
            return new Point(x, y);
        }

        public double WeightedValue(double cx, double cy, double v0, double v1, double v2, double v3)
        {
            var cxy = cx * cy;

            // At (-1,-1) this factor is 4 and the others are 0, so the result is v0; at (0,0)
            // every factor is 1, giving the plain average of the four values.
            var w0 = (1.0 - cx - cy + cxy) * v0;
            var w1 = (1.0 + cx - cy - cxy) * v1;
            var w2 = (1.0 + cx + cy + cxy) * v2;
            var w3 = (1.0 - cx + cy - cxy) * v3;

            return 0.25 * (w0 + w1 + w2 + w3);
        }
        private void Jacobian(double cx, double cy, out double JXsee, out double JYsee, out double JXeta, out double JYeta)
        {
            // Each of these is a quarter of a factor from the derivatives of WeightedValue; for
            // example, differentiating its terms by cx gives -a, a, b and -b.
            var a = (1.0 - cy) * 0.25;
            var b = (1.0 + cy) * 0.25;
            var c = (1.0 - cx) * 0.25;
            var d = (1.0 + cx) * 0.25;

            JXsee = a * (-TopLeft.X + TopRight.X) + b * (BottomRight.X - BottomLeft.X);
            JYsee = a * (-TopLeft.Y + TopRight.Y) + b * (BottomRight.Y - BottomLeft.Y);
            JXeta = c * (-TopLeft.X + BottomLeft.X) + d * (-TopRight.X + BottomRight.X);
            JYeta = c * (-TopLeft.Y + BottomLeft.Y) + d * (-TopRight.Y + BottomRight.Y);
        }

        /// <summary>
        /// The labels follow the constructor order: p0 is TopLeft, then clockwise to p3,
        /// BottomLeft.
        /// </summary>
        public override String ToString()
        {
            return "p0:" + TopLeft.ToString() +
                    " p1:" + TopRight.ToString() +
                    " p2:" + BottomRight.ToString() +
                    " p3:" + BottomLeft.ToString();
        }
    }
}
