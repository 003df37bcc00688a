/*
 * Declares an internal class whose only member is an empty constructor.
 */
namespace Geospatial.IO.Vectors
{
	class GeoJSON
	{
		public GeoJSON()
		{

		}
	}
}
