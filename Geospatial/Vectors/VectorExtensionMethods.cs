/*
 * Copies point coordinates into an n×2 array whose row i holds the X and Y of point i, for either
 * a list or an IArray of points.
 */
using System.Collections.Generic;
using Utility.DataStructures;

namespace Geospatial.Vectors
{
	public static class VectorExtensionMethods
	{
		public static double[,] ToXYArray(this IList<Point> pts)
		{
			var aa = new double[pts.Count, 2];
			for (int i = 0; i < pts.Count; i++)
			{
				var pt = pts[i];
				aa[i, 0] = pt.X;
				aa[i, 1] = pt.Y;
			}
			return (aa);
		}

		public static double[,] ToXYArray(this IArray<Point> pts)
		{
			var aa = new double[pts.Count, 2];
			for (int i = 0; i < pts.Count; i++)
			{
				var pt = pts[i];
				aa[i, 0] = pt.X;
				aa[i, 1] = pt.Y;
			}
			return (aa);
		}
	}
}
