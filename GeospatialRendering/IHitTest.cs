/*
 * Reports whether a query hits something, returning the hit item through the out parameter.
 */
namespace Geospatial.Rendering
{
	public interface IHitTest<T>
	{
		bool HitTest(HitTestArgs args, out T hit);
	}
}
