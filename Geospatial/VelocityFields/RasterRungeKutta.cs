/*
 * Runge-Kutta path stepping over a velocity grid indexed directly by position. The integer parts
 * of X and Y pick the column and row, with no interpolation between cells. Step uses the order set
 * at construction to choose Euler, midpoint (RK2) or classic fourth-order updates, each over one
 * stored time step. Any sample that falls off the grid ends the step with Point.NullPoint.
 */
using System;

namespace Geospatial.VelocityFields
{
    using Geospatial.Vectors;

    public class RasterRungeKutta : RungeKutta
    {
        float _h;
        Vector[,] _velocities;

        public float TimeStep
        {
            get
            {
                return _h;
            }
        }


        public RasterRungeKutta(RungeKuttaOrder order, Vector[,] velocities, float timestep) : base(order)
        {
            _velocities = velocities;
            _h = timestep;
        }

        private Vector GetVelocity(Point input)
        {
            // The cast truncates toward zero, so coordinates between -1 and 0 still land in row or
            // column 0.
            int x = (int)(input.X);
            int y = (int)(input.Y);
            
            if (x < 0 || x >= _velocities.GetLength(1))
                return Vector.NullVelocity;

            if (y < 0 || y >= _velocities.GetLength(0))
                return Vector.NullVelocity;

            return _velocities[y, x];
        }
        public override Point Step(Point cur)
        {
            if (_order == RungeKuttaOrder.RK2)
                return Step_RK2(cur, _h);
            if (_order == RungeKuttaOrder.RK4)
                return Step_RK4(cur, _h);
            // This class maps RK1 to the Euler step; any other order throws.
            if (_order == RungeKuttaOrder.RK1)
                return Step_Euler(cur, _h);

            throw new NotImplementedException();
        }

        private Point Step_RK2(Point cur, float h)
        {
            
            Vector k1 = GetVelocity(cur);

            if (k1 == Vector.NullVelocity)
                return Point.NullPoint;

            // Midpoint method: the velocity half a step along k1 drives the full step.
            Vector k2 = GetVelocity(cur.Move(k1 * 0.5f * h));
            if (k2 == Vector.NullVelocity)
                return Point.NullPoint;

            return cur.Move(k2 * h);
        }
        private Point Step_RK4(Point cur, float h)
        {
            
            Vector k1 = GetVelocity(cur);
            if (k1 == Vector.NullVelocity)
                return Point.NullPoint;
            
            Vector k2 = GetVelocity(cur.Move(k1 * 0.5f * h));
            if (k2 == Vector.NullVelocity)
                return Point.NullPoint;
            
            Vector k3 = GetVelocity(cur.Move(k2 * 0.5f * h));
            if (k3 == Vector.NullVelocity)
                return Point.NullPoint;
            
            Vector k4 = GetVelocity(cur.Move(k3 * h));
            if (k4 == Vector.NullVelocity)
                return Point.NullPoint;

            // Classic weighting: k1 and k4 count once, k2 and k3 twice, divided by 6.
            return cur.Move((k1 + k2 * 2 + k3 * 2 + k4) * (h / 6.0f));
        }
        private Point Step_Euler(Point cur, float h)
        {
            
            Vector k1 = GetVelocity(cur);
            if (k1 == Vector.NullVelocity)
                return Point.NullPoint;

            return cur.Move(k1 * h);
        }
    }
}
