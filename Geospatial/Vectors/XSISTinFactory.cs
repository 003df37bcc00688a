/*
 * Refines a Delaunay TIN after all insertions by splitting large flat triangles. A triangle is
 * flat when its three corners share the same non-NaN Z, or the same non-NaN M. Each pass scans
 * every non-super triangle, picks the flat one with the longest edge above the threshold, and
 * inserts its centroid. Passes repeat until no such triangle remains or an insertion fails.
 */
using System;
using Utility.Progress;

namespace Geospatial.Vectors
{
	public class XSISTinFactory : DelaunayTinFactory
	{
		private double _largestFlatTriangleEdge;

		public XSISTinFactory(double largestFlatTriangleEdge, TriangulationParameters tParams)
			: base(tParams)
		{
			// NaN is rejected because every comparison with it would be false.
			if (double.IsNaN(largestFlatTriangleEdge))
			{
				throw (new ArgumentException(nameof(largestFlatTriangleEdge)));
			}

			_largestFlatTriangleEdge = largestFlatTriangleEdge;
		}

		protected override void ExecuteAfterAllInsertions()
		{
			base.ExecuteAfterAllInsertions();

			double maxEdgeLength = 0;
			int maxEdgeIdx = -1;

			// double.MinValue marks a pass that found nothing to split; the initial 0 only lets
			// the first pass start.
			while (maxEdgeLength != double.MinValue)
			{
				maxEdgeLength = double.MinValue;

				for (int i = 0; i < _tin.TriangleCount; i++)
				{
					if (!IsSuperTriangle(i))
					{
						var tDef = _tin.TriangleDefinition[i];

						var pz0 = _tin.Point4D[tDef.p0];
						var pz1 = _tin.Point4D[tDef.p1];
						var pz2 = _tin.Point4D[tDef.p2];

						if (!double.IsNaN(pz0.Z) && !double.IsNaN(pz1.Z) && !double.IsNaN(pz2.Z))
						{
							if (pz0.Z == pz1.Z && pz1.Z == pz2.Z)
							{
								var ml = Triangle.MaxEdgeLength(pz0, pz1, pz2);
								if (ml > _largestFlatTriangleEdge && ml > maxEdgeLength)
								{
									maxEdgeLength = ml;
									maxEdgeIdx = i;
								}
							}
						}

						if (!double.IsNaN(pz0.M) && !double.IsNaN(pz1.M) && !double.IsNaN(pz2.M))
						{
							if (pz0.M == pz1.M && pz1.M == pz2.M)
							{
								var ml = Triangle.MaxEdgeLength(pz0, pz1, pz2);
								if (ml > _largestFlatTriangleEdge && ml > maxEdgeLength)
								{
									maxEdgeLength = ml;
									maxEdgeIdx = i;
								}
							}
						}
					}
				}

				if (maxEdgeLength != double.MinValue)
				{
					var tri = _tin.Triangle[maxEdgeIdx];
					var cent = tri.Centroid();

					// A failed insertion ends the loop, since the unchanged triangle would
					// otherwise be picked again.
					if (!DelaunayInsertPoint(cent, false))
					{
						// It did not insert
						maxEdgeLength = double.MinValue;
					}
				}
			}
		}
	}
}
