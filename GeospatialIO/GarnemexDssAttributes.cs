using System;
using System.Linq;
using System.Reflection;

namespace Geospatial.IO
{
	/// <summary>
	/// Maps a property to a table column by name; Optional defaults to false.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property)]
	public class ColumnNameAttribute : Attribute
	{
		public string ColumnName { get; set; }
		public bool Optional { get; set; }

		public ColumnNameAttribute(string columnName)
		{
			ColumnName = columnName;
			Optional = false;
		}
	}

	/// <summary>
	/// Maps a property to an HDF5 dataset path; Optional defaults to false.
	/// </summary>
	[AttributeUsage(AttributeTargets.Property)]
	public class DatasetNameAttribute : Attribute
	{
		public string DatasetName { get; set; }

		public bool Optional { get; set; }

		public DatasetNameAttribute(string dsetName)
		{
			DatasetName = dsetName;
			Optional = false;
		}
	}

	[AttributeUsage(AttributeTargets.Property)]
	public class ComplexColumnAttribute : Attribute
	{
		public bool Optional { get; set; }

		/// <summary>
		/// Since for the complex columns, the names can vary greatly,
		/// you can optionally set a prefix to the name instead of having to
		/// declare the name in its entirety. 
		/// </summary>
		public string ColumnNamePrefix { get; set; }
	}

	[AttributeUsage(AttributeTargets.Field)]
	public class AliasAttribute : Attribute
	{
		public string Alias { get; set; }

		public AliasAttribute(string alias)
		{
			Alias = alias;
		}

		/// <summary>
		/// Use to get a string that describes the enum alias instead of the native C# string
		/// </summary>
		public static System.Collections.Generic.Dictionary<object, string> GetEnumSerializedNames(System.Type enumType)
		{
			var descriptions = new System.Collections.Generic.Dictionary<object, string>();
			foreach (var e in System.Enum.GetValues(enumType))
			{
				// Enums with several names for the same value resolve through ToString, so only
				// one name's attribute is looked up.
				var attr = enumType.GetMember(e.ToString()).FirstOrDefault().GetCustomAttribute(typeof(AliasAttribute)) as AliasAttribute;
				if (attr != null)
				{
					descriptions[e] = attr.Alias;
				}
				else
				{
					descriptions[e] = e.ToString();
				}
			}
			return descriptions;
		}
	}
}
