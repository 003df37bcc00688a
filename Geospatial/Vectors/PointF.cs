/*
 * Value type for a two-float point, with translation that returns a new point and Euclidean
 * distance.
 */
using System;

namespace Geospatial.Vectors
{

	public struct PointF
	{
		public float X;
		public float Y;

		public PointF(float x, float y)
		{	X = x; Y = y;	}

		public PointF Translate(float x, float y)
		{
			return new PointF(X + x, Y + y);
		}

        public float DistanceTo(PointF otherPoint)
        {
            float dx = this.X - otherPoint.X;
            float dy = this.Y - otherPoint.Y;
            // The squares are summed in float, then Math.Sqrt works in double and the result is
            // cast back to float.
            return (float)Math.Sqrt((dx * dx) + (dy * dy));
        }

        public float DistanceTo(float x, float y)
        {
            float dx = this.X - x;
            float dy = this.Y - y;
            return (float)Math.Sqrt((dx * dx) + (dy * dy));
        }
	}
}
