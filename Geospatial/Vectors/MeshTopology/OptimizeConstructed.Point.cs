namespace Geospatial.Vectors.MeshTopology
{

public partial class OptimizeConstructed
{
	/// <summary>
	/// The point a node should move to, built by the derived smoother. False means there is none
	/// and the node stays; this base optimizer constructs no points.
	/// </summary>
	public virtual bool ConstructedPoint(int nIdx, out double x, out double y)
	{
		x = double.NaN;
		y = double.NaN;
		return false;
	}
}
}
