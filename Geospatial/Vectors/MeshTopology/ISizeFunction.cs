/*
 * A size value at a point; the short overload passes checkInside as false.
 */
namespace Geospatial.Vectors.MeshTopology;

public interface ISizeFunction
{
	double Query(Point point, bool checkInside);

	public double Query(Point point)
	{
		return Query(point, false);
	}
}
