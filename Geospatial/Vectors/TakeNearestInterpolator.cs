/*
 * Returns the single input point nearest to the query with weight 1, found by a linear scan of all
 * points; an empty list yields empty arrays.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Vectors
{
	public class TakeNearestInterpolator : ISpatialInterpolator
	{
		private IList<Point> _points;

		/// <summary>
		/// The union of the input points, or NullExtent before Initialize.
		/// </summary>
		public Extent ValidExtent
		{
			get
			{
				if (_points != null)
				{
					return Extent.Union(_points);
				}
				return Extent.NullExtent;
			}
		}

		public void Initialize(IList<Point> points)
		{
			_points = points;
		}

		public void Query(Point queryPoint, out int[] indexes, out double[] weights)
		{
			double minDist = double.MaxValue;
			int minIdx = -1;

			for (int i = 0; i < _points.Count; i++)
			{
				var pt = _points[i];
				var dist = pt.DistanceTo(queryPoint);
				// Strict comparison keeps the first of several equally near points.
				if (dist < minDist)
				{
					minDist = dist;
					minIdx = i;
				}
			}

			if (minIdx == -1)
			{
				indexes = Array.Empty<int>();
				weights = Array.Empty<double>();
				return;
			}

			indexes = new int[1];
			weights = new double[1];

			indexes[0] = minIdx;
			weights[0] = 1.0;
		}
	}
}
