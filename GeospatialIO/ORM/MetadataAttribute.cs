/*
 * Attributes that mark properties and methods for metadata and column mapping. MetadataAttribute
 * gives a property's attribute key and how missing values are handled. WrappedColumnNameAttribute
 * parses a mapping between child members and column names.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.IO.ORM
{
    [AttributeUsage(AttributeTargets.Property)]
    public class MetadataAttribute : Attribute
    {
        /// <summary>
        /// H5Metadata throws on any non-empty value here.
        /// </summary>
        public string PathRelativeTarget { get; set; }
        public string KeyName { get; set; }
        /// <summary>
        /// When true, a null value on write or a missing key on read is not logged.
        /// </summary>
        public bool Optional { get; set; }
        /// <summary>
        /// True by default, so Read resets a property whose key is missing.
        /// </summary>
        public bool SetValueToDefaultIfKeyMissing { get; set; } = true;

        public MetadataAttribute(string attributeName)
        {
            KeyName = attributeName;
        }

        public MetadataAttribute(string relativeTargetName, string attributeName)
        {
            PathRelativeTarget = relativeTargetName;
            KeyName = attributeName;
        }
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class PreSaveAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.Method)]
    public class PostLoadAttribute : Attribute
    {
    }

    [AttributeUsage(AttributeTargets.Property)]
    public class WrappedColumnNameAttribute : Attribute
    {
        private static readonly char[] CommaSeparator = new char[] { ',' };
        private static readonly char[] EqualsSeparator = new char[] { '=' };

        public int Count { get { return ColumnNames.Count; } }
        public List<string> ColumnNames { get; }
        public List<string> ChildPropertiesOrFields { get; }
        public bool Optional { get; set; }

        /// <summary>
        /// Parses comma-separated child=column pairs and strips a leading $ from the child name.
        /// "$X=Left X,Y=Left Y" gives child names X and Y with columns "Left X" and "Left Y". Empty
        /// entries are dropped, and any pair that does not split into exactly two non-empty parts
        /// throws. Spaces are kept as written.
        /// </summary>
        public WrappedColumnNameAttribute(string wrapSyntax)
        {
            string[] parts = wrapSyntax.Split(CommaSeparator, StringSplitOptions.RemoveEmptyEntries);

            if (parts.Length == 0)
                throw new Exception("wrapSyntax improperly formatted.");

            ColumnNames = new List<string>();
            ChildPropertiesOrFields = new List<string>();

            for (int i = 0; i < parts.Length; ++i)
            {
                string vs = parts[i];
                string[] subParts = vs.Split(EqualsSeparator, StringSplitOptions.RemoveEmptyEntries);

                if (subParts.Length != 2)
                    throw new Exception("wrapSyntax improperly formatted.");

                string a = subParts[0];

                if(a.StartsWith("$"))
                    a = a.Substring(1);

                string b = subParts[1];

                ColumnNames.Add(b);
                ChildPropertiesOrFields.Add(a);
            }
        }
    }
}
