using System;
using System.Linq;

namespace Geospatial.Vectors.MeshTopology
{
    /// <summary>
    /// Perform univariate minimization using golden-section search
    /// </summary>
    public class UnivariateMinimizer : FunctionMinimizer
    {

        public Func<double, double> Loss;
        public double xInitial; public double xLower; public double xUpper;

        public double xOptLow { get; private set; }
        public double xOptHigh { get; private set; }
        public double fOpt { get; private set;  }
        public double xTolerance = -1.0;
        public double fTolerance = 1E-10;

        /// <summary>
        /// Tolerance is relXTolerance times the range, capped by absXTolerance when that is
        /// positive. Example: a range of 10 gives 0.01, or 0.001 with absXTolerance 0.001. A
        /// non-positive relXTolerance uses the whole range, which skips the golden-section stage
        /// unless absXTolerance is smaller.
        /// </summary>
        public UnivariateMinimizer( Func<double,double> Loss, double xInitial, double xLower, double xUpper, double absXTolerance = -1.0, double relXTolerance = 1E-3 ) {
            this.Loss = Loss;
            this.xInitial = xInitial; this.xLower = xLower; this.xUpper = xUpper;
            if ( relXTolerance > 0 ) this.xTolerance = relXTolerance*(xUpper - xLower);
            else this.xTolerance = xUpper - xLower;
            if ( absXTolerance > 0 ) this.xTolerance = Math.Min( xTolerance, absXTolerance );
        }

        public bool Minimize( out double xOpt ) {
            xOpt = xInitial;

            // Steps start at 1% of the range and double after each improvement (0.01, 0.02, 0.04
            // of the range), clamped at the bound.
            double relD = 0.01 * ( xUpper - xLower ); // Delta to start slicing the space with
            double cFxn = Loss( xInitial ); double cX = xInitial; // value at the initial point, and location of the current minimum
            double nFxn = cFxn; // current minimum value
            double lX, uX; lX = uX = cX; // Lower and upper bound
            double lFxn, uFxn; lFxn = uFxn = nFxn;

            bool edgeTested = false; // the edge may go below the initial value
            // Test downslope bound and update the bracket 
            if ( lX != xLower ) {
                // The lower side is walked first; if it improved, the upper side is not walked.
                while ( true ) {
                    // Load up the function value
                    lX = Math.Max( xLower, cX - relD );
                    lFxn = Loss( lX );
                    if ( !( lFxn < nFxn ) ) break;
                    // New minimum, keep trying to escape
                    uX = cX; uFxn = nFxn; edgeTested = true;
                    cX = lX; nFxn = lFxn;

                    if ( lX == xLower ) break;
                    relD = relD * 2;
                }
            }

            // Catch the case where the initial value is smaller than the lower point
            if ( uX < xInitial && cFxn - uFxn <= fTolerance ) {
                // If the walk's last step improved on the initial value by no more than
                // fTolerance, the bracket is widened back to xInitial.
                uX = xInitial;
                uFxn = cFxn;
            }

            // Test upslpe bound and update the bracket
            if ( !edgeTested ) {
                if ( uX == xUpper ) edgeTested = true; // No need to test for an upper bound when already maximum
                else {
                    while ( true ) {
                        // Load up the function value
                        uX = Math.Min( xUpper, cX + relD );
                        uFxn = Loss( uX );
                        if ( !( uFxn < nFxn ) ) break;
                        // New minimum, keep trying to escape
                        lX = cX; lFxn = nFxn;
                        cX = uX; nFxn = uFxn;

                        if ( uX == xUpper ) break;
                        relD = relD * 2;
                    }

                    // Catch the case where the initial value is smaller than the lower point
                    if ( lX > xInitial && cFxn - lFxn <= fTolerance ) {
                        lX = xInitial;
                        lFxn = cFxn;
                    }
                }
            }

            var boundDist = uX - lX;
            stopCondition = StopCondition.StopXTolerance;
            double minFxn = Math.Min( lFxn, uFxn );
            double hX, hFxn, xFxn; double hX2;
            if ( boundDist > xTolerance ) {
                double peciRatio = ( Math.Sqrt( 5d ) - 1d ) / 2d, sqRatio = ( 3d - Math.Sqrt( 5d ) ) / 2d;
                // Iterations needed to shrink the bracket to xTolerance by a factor of 0.618 each:
                // a tolerance-to-bracket ratio of 0.001 gives ceil(14.35) = 15.
                int maxCount = (int)Math.Ceiling( Math.Log( ( xTolerance / boundDist ), peciRatio ) );
                // Interior probes sit at 0.382 and 0.618 of the bracket; each step reuses one and
                // evaluates one new point.
                hX = lX + sqRatio * boundDist; hX2 = lX + peciRatio * boundDist;
                hFxn = Loss( hX ); xFxn = Loss( hX2 );
                for ( int bound = 0; bound < maxCount - 1; bound++ ) {
                    double maxFxn = Math.Max( Math.Max( lFxn, hFxn ), Math.Max( xFxn, uFxn ) );
                    minFxn = Math.Min( Math.Min( lFxn, hFxn ), Math.Min( xFxn, uFxn ) );
                    // Stops early once all four values agree within fTolerance.
                    if ( maxFxn - minFxn <= fTolerance ) {
                        stopCondition = StopCondition.StopFTolerance;
                        break;
                    }
                    double dif = hFxn - xFxn;
                    // Short circuit the choice if the bounds are tight around the initial point
                    if ( cFxn - Math.Min( hFxn,xFxn ) <= fTolerance ) {
                        // When neither probe beats the initial value by more than fTolerance, the
                        // bracket shrinks toward the side holding xInitial.
                        if ( xInitial < hX ) dif = -1.0;
                        else if ( xInitial > hX2 ) dif = 1.0;
                    }
                    // Use midpoints when function changes - this encourages bigger jumps when uoping on strings of equals
                    if ( dif < 0.0 ) {
                        uX = hX2; uFxn = xFxn;
                        hX2 = hX; xFxn = hFxn;
                        boundDist *= peciRatio;
                        hX = lX + sqRatio * boundDist;
                        hFxn = Loss( hX );
                    }
                    else {
                        lX = hX;
                        hX = hX2; lFxn = hFxn;
                        hFxn = xFxn;
                        boundDist *= peciRatio;
                        hX2 = lX + peciRatio * boundDist;
                        xFxn = Loss( hX2 );
                    }
                }
                // If function changes at end, break tie in favour of new x value
                if ( stopCondition == StopCondition.StopXTolerance ) {
                    // The bracket is trimmed once more only if something beat the initial value by
                    // more than fTolerance.
                    if ( cFxn - minFxn > fTolerance ) {
                        var dif = hFxn - xFxn;
                        if ( dif < -fTolerance ) {
                            uX = hX2; uFxn = xFxn;
                        }
                        else if ( dif > fTolerance ) {
                            lX = hX; lFxn = hFxn;
                        }
                        else {
                            stopCondition = StopCondition.StopFTolerance;
                        }
                    }
                    else {
                        stopCondition = StopCondition.StopFTolerance;
                    }
                }
            }
            else {
                // The bracket is already within tolerance, so its ends stand in for the probes.
                hX = lX; hFxn = lFxn;
                xFxn = uFxn;
                hX2 = uX;
            }

            xOptLow = lX; xOptHigh = uX;

            // Return the best option, keeping the initial value when nothing improves on it
            if ( cFxn - minFxn < fTolerance ) {
                xOpt = xInitial;
                fOpt = cFxn;
            }
            else if ( lX == xLower && lFxn <= Math.Min( hFxn, xFxn ) ) {
                // A bracket end lying on xLower or xUpper is returned when no interior
                // probe has a lower value.
                xOpt = lX;
                fOpt = lFxn;
            }
            else if ( uX == xUpper && uFxn <= Math.Min( hFxn, xFxn ) ) {
                xOpt = uX;
                fOpt = uFxn;
            }
            else if ( hFxn < xFxn ) {
                xOpt = hX;
                fOpt = hFxn;
            }
            else {
                xOpt = hX2;
                fOpt = xFxn;
            }

            // Returns true only when the answer differs from xInitial.
            return xOpt != xInitial;
        }
    }
}
