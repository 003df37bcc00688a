/*
 * A mesh generation failure that can name the element involved; with only a message it keeps
 * Global and index -1.
 */
using System;
using Geospatial.Vectors.Topology;

namespace Geospatial.Vectors.MeshTopology;

public class MeshGenerationException : Exception
{
	public TopologyPrincipleElementType elementType = TopologyPrincipleElementType.Global;
	public int elementIndex = -1;
	public MeshGenerationException(string msg) : base(msg) { }
	public MeshGenerationException(string msg, TopologyPrincipleElementType elementType, int element) : base(msg)
	{
		this.elementType = elementType;
		elementIndex = element;
	}
}
