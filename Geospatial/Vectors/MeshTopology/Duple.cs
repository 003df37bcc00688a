/*
 * Holds two values of one type, A and B. They can be reached by index 0 or 1, enumerated A first,
 * or built implicitly from the first two elements of a list. DupleIntJsonConverter reads and
 * writes a Duple<int> as a two-number JSON array such as [3, 7].
 */
using System.Text.Json;
using System.Text.Json.Serialization;

namespace Geospatial.Vectors.MeshTopology
{
	/// <summary>
	/// A struct containing two instance of a generic struct. JsonConverters for 
	/// from json files. 
	/// </summary>
	/// <typeparam name="T">The type of member fields A and B</typeparam>
	[System.Diagnostics.DebuggerDisplay("{DebugString()}")]
	public struct Duple<T> : IEnumerable<T>
		where T : IEquatable<T>
	{
		[JsonInclude]
		public T A;
		[JsonInclude]
		public T B;

		public IEnumerator<T> GetEnumerator()
		{
			yield return A;
			yield return B;
		}

		public Duple(Duple<T> other)
		{
			A = other.A;
			B = other.B;
		}
		public Duple(T A, T B)
		{
			this.A = A;
			this.B = B;
		}
		/// <summary>
		/// Any index other than 0 or 1 throws IndexOutOfRangeException, on both get and set.
		/// </summary>
		public T this[int idx]
		{
			get
			{
				if (idx == 0) return A;
				if (idx == 1) return B;
				throw new IndexOutOfRangeException();
			}
			set
			{
				if (idx == 0) A = value;
				else if (idx == 1) B = value;
				else throw new IndexOutOfRangeException();
			}
		}

		System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() 
			=> GetEnumerator();

		/// <summary>
		/// True when T's Equals matches either member.
		/// </summary>
		public bool Contains(T item) => A.Equals(item) || B.Equals(item);

		/// <summary>
		/// Takes elements 0 and 1 and ignores the rest; a list with fewer than two elements throws
		/// from the list indexer.
		/// </summary>
		public static implicit operator Duple<T>(List<T> list) => new()
		{
			A = list[0],
			B = list[1]
		};

		public string DebugString() => $"[{A}, {B}]";
	}

	public class DupleIntJsonConverter : JsonConverter<Duple<int>>
	{
		/// <summary>
		/// Accepts only an array of exactly two integers: a wrong opening or closing token throws
		/// JsonException, and a non-number element makes GetInt32 throw.
		/// </summary>
		public override Duple<int> Read(ref Utf8JsonReader reader, Type typeToConvert, JsonSerializerOptions options)
		{
			if (reader.TokenType != JsonTokenType.StartArray)
				throw new JsonException();
			Duple<int> result = new();
			reader.Read();
			result.A = reader.GetInt32();
			reader.Read();
			result.B = reader.GetInt32();
			reader.Read();
			if (reader.TokenType != JsonTokenType.EndArray)
				throw new JsonException();
			return result;
		}

		public override void Write(Utf8JsonWriter writer, Duple<int> obj, JsonSerializerOptions options)
		{
			writer.WriteStartArray();
			writer.WriteNumberValue(obj.A);
			writer.WriteNumberValue(obj.B);
			writer.WriteEndArray();
		}
	}
}
