/*
 * Defines the base exception for mesh errors, which DiscretizeRegion throws for over-skewed
 * regions, plus two subtypes that only pass a message on.
 */
namespace Geospatial.Vectors.MeshTopology
{
	public class DynamicMeshException : Exception
	{
		public DynamicMeshException(string message) : base(message) { }
	}

	public class MeshInvalidModification : DynamicMeshException
	{
		public MeshInvalidModification(string message) : base(message) { }
	}

	public class MeshCorruptTopology : DynamicMeshException
	{
		public MeshCorruptTopology(string message) : base(message) { }
	}
}
