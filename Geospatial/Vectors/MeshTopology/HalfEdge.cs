/*
 * Names a half-edge by face index and a byte orientation, with value equality on both fields.
 * NullHalfEdge has face index -100, and IsNull checks only the face index, so any orientation with
 * -100 counts as null, while == still compares orientation too.
 */
using System;
using System.Diagnostics;
using System.Text.Json.Serialization;

namespace Geospatial.Vectors.MeshTopology;

[DebuggerDisplay("{DebugString()}")]
public struct HalfEdge : IEquatable<HalfEdge>
{
	[JsonInclude] public int fIdx;
	public static readonly HalfEdge NullHalfEdge = new(-100, 0);
	[JsonInclude] public byte orient;

	public HalfEdge(int fIdx, byte orient)
	{
		this.fIdx = fIdx;
		this.orient = orient;
	}

	public static bool IsNull(HalfEdge he) => he.fIdx == NullHalfEdge.fIdx;
	public bool IsNull() => IsNull(this);
	public override bool Equals(object? obj)
	{
		if (obj is HalfEdge he)
			return this.Equals(he);
		return false;
	}
	public bool Equals(HalfEdge he) => fIdx == he.fIdx && orient == he.orient;
	public override int GetHashCode() => (fIdx, orient).GetHashCode();
	public static bool operator ==(HalfEdge lhs, HalfEdge rhs) => lhs.Equals(rhs);
	public static bool operator !=(HalfEdge lhs, HalfEdge rhs) => !(lhs == rhs);
	public string DebugString() => $"[{fIdx}]: {orient}";
}
