/*
 * Minimizes a loss over 2D points inside a rectangular extent using repeated one-dimensional line
 * searches. MinimizeAlongVector clips a line through the current point to the bounds and hands a
 * scalar function of the step to UnivariateMinimizer. It then moves the point to the optimum that
 * search finds. MinimizeCyclic alternates the two axis directions, while MinimizePowell replaces
 * one direction each round with the net displacement. Every line search overwrites stopCondition
 * and fOpt, so after a run they describe the last search unless the iteration cap was reached.
 */
using System;
using System.Linq;

namespace Geospatial.Vectors.MeshTopology
{
	public class PointMinimizer : FunctionMinimizer
	{
		public Func<Point, double> Loss;
		public int numIterations { get; protected set; }
		public double fOpt { get; private set; }
		public Point xInitial;
		public Extent bounds;
		public double xTolerance = -1.0;
		public double fTolerance = 1.0e-10;
		public int maxIterations = 100;
		/// <summary>
		/// The tolerance starts at -1 and first takes the relative value times the smaller side of
		/// the extent; the absolute value then applies if it is smaller or is the only positive
		/// one. For example, a 200 by 100 extent with relative 0.001 gives 0.1, and absXTolerance
		/// 0.05 lowers it to 0.05.
		/// </summary>
		public PointMinimizer(Func<Point, double> Loss, Point xInitial, Extent bounds, double absXTolerance = -1, double relXTolerance = 0.001) : base()
		{
			this.Loss = Loss;
			this.xInitial = xInitial;
			this.bounds = bounds;

			double scale = Math.Min(bounds.Width, bounds.Height);
			if (relXTolerance > 0)
				xTolerance = relXTolerance * scale;
			if (absXTolerance > 0)
				xTolerance = (xTolerance > 0) ? Math.Min(xTolerance, absXTolerance) : absXTolerance;
			
			return;
		}

		public bool Minimize(out Point xOpt)
		{
			return MinimizeCyclic(out xOpt);
		}

		public bool MinimizeCyclic(out Point xOpt)
		{
			xOpt = xInitial;
			Vector vx = new Vector(1.0, 0.0);
			Vector vy = new Vector(0.0, 1.0);

			numIterations = 0;
			while (numIterations < maxIterations)
			{
				bool moved = false;
				// Because || short-circuits, the y search runs only when the x search did not move
				// the point, and the loop ends once neither search moves it.
				moved = moved || MinimizeAlongVector(vx, ref xOpt);
				moved = moved || MinimizeAlongVector(vy, ref xOpt);
				if (!moved)
					break;
				numIterations++;
			}

			if (numIterations == maxIterations)
				stopCondition = StopCondition.StopMaxIterations;

			return (xOpt != xInitial);
		}

		public bool MinimizePowell(out Point xOpt)
		{
			xOpt = xInitial;
			Vector vx = new Vector(1.0, 0.0);
			Vector vy = new Vector(0.0, 1.0);

			numIterations = 0;
			while (numIterations < maxIterations)
			{
				Point xFoot = xOpt;
				bool moved = false;
				moved = moved || MinimizeAlongVector(vx, ref xOpt);
				Point xMidpoint = xOpt;
				moved = moved || MinimizeAlongVector(vy, ref xOpt);
				if (!moved)
					break;

				Vector vNext = (xOpt - xFoot).UnitVector();
				// The direction whose step was longer is replaced by the unit net displacement of
				// the round. When the x search moved, the y search is skipped, so the y step is
				// zero and vx is the one replaced.
				if (xMidpoint.DistanceTo(xFoot) > xOpt.DistanceTo(xMidpoint))
					vx = vNext;
				else
					vy = vNext;

				numIterations++;
			}

			if (numIterations == maxIterations)
				stopCondition = StopCondition.StopMaxIterations;

			return (xOpt != xInitial);
		}

		public bool MinimizeAlongVector(Vector vector, ref Point xOpt)
		{
			// returns true if optimum is not at xInitial

			// form a line function along vector
			// minimize the function
			// add the t value in the answer to xInitial to get new xOpt
			// return value is whether or not xOpt moved

			// find the extremes of t that constrain to bounds

			Point xFoot = xOpt;
			vector = vector.UnitVector();

			// The step limits start unbounded, and each nonzero component of the unit direction
			// clips them to the extent; for example, X = 2 in [0, 10] with direction (1, 0) gives
			// tMin = -2 and tMax = 8.
			double tMax = double.MaxValue;
			double tMin = double.MinValue;
			if (vector.DeltaX > 0)
			{
				tMax = Math.Min(tMax, (this.bounds.MaxX - xOpt.X) / vector.DeltaX);
				tMin = Math.Max(tMin, (this.bounds.MinX - xOpt.X) / vector.DeltaX);
			}
			else if (vector.DeltaX < 0)
			{
				tMax = Math.Min(tMax, (this.bounds.MinX - xOpt.X) / vector.DeltaX);
				tMin = Math.Max(tMin, (this.bounds.MaxX - xOpt.X) / vector.DeltaX);
			}

			if (vector.DeltaY > 0)
			{
				tMax = Math.Min(tMax, (this.bounds.MaxY - xOpt.Y) / vector.DeltaY);
				tMin = Math.Max(tMin, (this.bounds.MinY - xOpt.Y) / vector.DeltaY);
			}
			else if (vector.DeltaY < 0)
			{
				tMax = Math.Min(tMax, (this.bounds.MinY - xOpt.Y) / vector.DeltaY);
				tMin = Math.Max(tMin, (this.bounds.MaxY - xOpt.Y) / vector.DeltaY);
			}

			UnivariateMinimizer minimizer = new UnivariateMinimizer( 
				s => Loss(xFoot + s * vector), 
				xInitial: 0.0, 
				xLower: tMin,
				xUpper: tMax,
				absXTolerance: xTolerance);

			bool rv = minimizer.Minimize(out double tOpt);
			stopCondition = minimizer.stopCondition;
			fOpt = minimizer.fOpt;
			if ( rv )
				xOpt = xFoot + tOpt * vector;
			return rv;
		}
	}
}
