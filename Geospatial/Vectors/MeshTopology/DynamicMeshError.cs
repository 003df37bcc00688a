/*
 * One mesh error: its kind and element index; the constructor leaves orient at its -1 default.
 */
using System.Diagnostics;

namespace Geospatial.Vectors.MeshTopology;

[DebuggerDisplay("{errorType}: {element}")]
public struct DynamicMeshError
{
	public int element = -1;
	public sbyte orient = -1;
	public DynamicMeshErrorType errorType;

	public DynamicMeshError(DynamicMeshErrorType errorType, int element)
	{
		this.element = element;
		this.errorType = errorType;
	}
}
