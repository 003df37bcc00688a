/*
 * Reports why a minimization stopped; only the class or its subclasses can set it.
 */
namespace Geospatial.Vectors.MeshTopology;

public class FunctionMinimizer
{
	public StopCondition stopCondition { get; protected set; }
	public enum StopCondition
	{
		StopError,
		StopXTolerance,
		StopFTolerance,
		StopMaxIterations,
	}
}
