/*
 * Maps unit-square coordinates into physical space so that interior points are spread according to
 * size functions rather than evenly. Each unit coordinate is re-parameterized by size-weighted arc
 * length along its contour, and the adjusted pair is passed through the wrapped transformer; only
 * the forward direction is supported.
 */
using Geospatial.Transformers;

namespace Geospatial.Vectors.MeshTopology;

/// <summary>
/// Uses the supplied size functions to distribute points between the supplied boundaries.
/// </summary>
public class QuadTransformBySizeFunction :
	ISpatialTransformer {
	private Polyline fSouth;
	private Polyline fNorth;
	private Polyline fWest;
	private Polyline fEast;
	private ISizeFunction sizeWE;
	private ISizeFunction sizeSN;
	/// <summary>
	/// Underlying unit-to-physical transformer, called both to sample contours and to produce each
	/// output point.
	/// </summary>
	private ISpatialTransformer transform;

	public bool IsReversible => false;

	public QuadTransformBySizeFunction(
		Polyline fSouth,
		Polyline fNorth,
		ISizeFunction sizeWE,
		Polyline fWest,
		Polyline fEast,
		ISizeFunction sizeSN,
		ISpatialTransformer transform
	) {
		this.fSouth = fSouth;
		this.fNorth = fNorth;
		this.fWest = fWest;
		this.fEast = fEast;
		this.sizeWE = sizeWE;
		this.sizeSN = sizeSN;
		this.transform = transform;
	}

	/// <summary>
	/// Maps each point on its own, so transformed must be at least as long as points.
	/// </summary>
	public void Transform(Memory<Point> points, Memory<Point> transformed) {
		var pSpan = points.Span;
		var tSpan = transformed.Span;
		for (int i = 0; i < points.Length; i++) {
			tSpan[i] = TransformOne(pSpan[i]);
		}
	}

	public void ReverseTransform(Memory<Point> points, Memory<Point> transformed) {
		throw new NotSupportedException("This transform is not reversible.");
	}

	public Point TransformOne(Point uvStar) {

		double MapStarCoordinate(
			double contour,
			double star,
			Polyline f0,
			Polyline f1,
			bool starIsU,
			ISizeFunction sizeFunction
		) {
			// Samples the contour at n evenly spaced unit parameters, n being the average point
			// count of the two boundaries, and accumulates trapezoidal arc length weighted by
			// inverse size.
			int n = (f0.Count + f1.Count) / 2;
			var s = new List<double>();
			var uvUncoonsList = new List<Point>();
			double sMax = 0;
			double lastSize = 0;
			for (int i = 0; i < n; i++) {
				Point uvUncoons;
				if (starIsU) {
					uvUncoons = new Point(i / (n - 1.0), contour);
				} else {
					uvUncoons = new Point(contour, i / (n - 1.0));
				}

				var uvPhysical = transform.Transform(uvUncoons);

				var size = sizeFunction.Query(uvPhysical);
				if (i > 0) {
					double ds = uvPhysical.DistanceTo(uvUncoonsList[uvUncoonsList.Count - 1]);
					sMax += 0.5 * ds * (1.0 / lastSize + 1.0 / size);
				}

				s.Add(sMax);
				uvUncoonsList.Add(uvPhysical);
				lastSize = size;
			}

			for (int i = 0; i < n; i++) {
				s[i] /= sMax;
			}

			// Inverts the normalized table by linear interpolation; e.g. sizes 1, 1, 0.5 with
			// physical spacing 1 give s = 0, 0.4, 1, so star 0.7 falls at i=2, u=0.5, returning
			// (1+0.5)/2 = 0.75.
			for (int i = 1; i < n; i++) {
				if (star <= s[i]) {
					double u = (star - s[i - 1]) / (s[i] - s[i - 1]);
					double u2 = (i - 1 + u) / (n - 1);
					return u2;
				}
			}

			// Reached only when star exceeds every normalized value, that is, star is above 1.
			return double.NaN;
		}

		// Points on the unit-square edge skip re-parameterization and go straight through the
		// transformer.
		if (uvStar.X == 0 || uvStar.X == 1 || uvStar.Y == 0 || uvStar.Y == 1) {
			var uvPhysical = transform.Transform(uvStar);
			return uvPhysical;
		}

		// Map easting according to size function along north/south boundaries
		double u = MapStarCoordinate(uvStar.Y, uvStar.X, fSouth, fNorth, starIsU: true, sizeWE);

		// Map northing according to size function along east/west boundaries
		double v = MapStarCoordinate(uvStar.X, uvStar.Y, fWest, fEast, starIsU: false, sizeSN);

		var uvPhysicalPt = transform.Transform(new Point(u, v));

		return uvPhysicalPt;
	}
}
