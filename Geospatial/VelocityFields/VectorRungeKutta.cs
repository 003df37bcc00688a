/*
 * Runge-Kutta path tracing through any IStaticVelocityField. The abstract base stores the order
 * and declares Step. VectorRungeKutta samples the field at real-valued positions and moves a point
 * forward by one fixed time step. Follow builds a stepper and applies Step over and over to trace
 * where a start point ends up. Sampling NullVelocity at any stage stops a step with
 * Point.NullPoint.
 */
using System;

namespace Geospatial.VelocityFields
{
    using Geospatial.Vectors;

    /// <summary>
    /// Shared by the raster and field steppers; subclasses read _order in Step to choose the
    /// scheme.
    /// </summary>
    public abstract class RungeKutta
    {
        protected RungeKuttaOrder _order;

        public RungeKuttaOrder Order
        {
            get
            {
                return _order;
            }
        }

        protected RungeKutta(RungeKuttaOrder order)
        {
            _order = order;
        }

        public abstract Point Step(Point cur);
    }

    public class VectorRungeKutta : RungeKutta
    {
        IStaticVelocityField _field;
        float _h;

        public IStaticVelocityField Field
        {
            get
            {
                return _field;
            }
        }

        public float TimeStep
        {
            get
            {
                return _h;
            }
        }


        public VectorRungeKutta(RungeKuttaOrder order, IStaticVelocityField field, float timestep) : base(order)
        {
            _field = field;
            _h = timestep;
        }

        public static Point Follow(RungeKuttaOrder order, IStaticVelocityField field, Point startPos, float totalTime, float timestep)
        {
            VectorRungeKutta rk = new VectorRungeKutta(order, field, timestep);
            Point cp = startPos;
            // The step count truncates: total time 10 with step 3 gives 3 steps, covering 9 time
            // units.
            int steps = (int)(totalTime / timestep);
            for (int i = 0; i < steps; i++)
            {
                // Each step starts from the previous result, including a NullPoint returned after
                // leaving the field.
                cp = rk.Step(cp);
            }
            return cp;

        }



        public override Point Step(Point cur)
        {
            if (_order == RungeKuttaOrder.RK2)
                return Step_RK2(cur, _h);
            if (_order == RungeKuttaOrder.RK4)
                return Step_RK4(cur, _h);
            // Here Euler, not RK1, selects the single-sample step; other orders throw.
            if (_order == RungeKuttaOrder.Euler)
                return Step_Euler(cur, _h);

            throw new NotImplementedException();
        }

        private Point Step_RK2(Point cur, float h)
        {
            Vector k1 = _field.GetVelocity(cur);

            if (k1 == Vector.NullVelocity)
                return Point.NullPoint;

            // k2 is sampled half a step along k1, and only k2 moves the point.
            Vector k2 = _field.GetVelocity(cur.Move(k1 * 0.5f * h));
            if (k2 == Vector.NullVelocity)
                return Point.NullPoint;

            return cur.Move(k2 * h);
        }
        private Point Step_RK4(Point cur, float h)
        {
            Vector k1 = _field.GetVelocity(cur);
            if (k1 == Vector.NullVelocity)
                return Point.NullPoint;
            
            Vector k2 = _field.GetVelocity(cur.Move(k1 * 0.5f * h));
            if (k2 == Vector.NullVelocity)
                return Point.NullPoint;
            
            Vector k3 = _field.GetVelocity(cur.Move(k2 * 0.5f * h));
            if (k3 == Vector.NullVelocity)
                return Point.NullPoint;
            
            Vector k4 = _field.GetVelocity(cur.Move(k3 * h));
            if (k4 == Vector.NullVelocity)
                return Point.NullPoint;

            // Weighted average (k1 + 2k2 + 2k3 + k4)/6 over the full step h.
            return cur.Move((k1 + k2 * 2 + k3 * 2 + k4) * (h / 6.0f));
        }
        private Point Step_Euler(Point cur, float h)
        {            
            Vector k1 = _field.GetVelocity(cur);
            if (k1 == Vector.NullVelocity)
                return Point.NullPoint;

            return cur.Move(k1 * h);
        }
    }
}
