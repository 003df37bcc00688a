/*
 * Attribute for a property that gives the column name it maps to; the constructor always sets
 * Optional to false.
 */
using System;

namespace Utility.ORM
{
    [AttributeUsage(AttributeTargets.Property)]
    public class ColumnNameAttribute : Attribute
    {
        public string ColumnName { get; set; }

        public bool Optional {get;set;}
        public ColumnNameAttribute(string columnName)
        {
            ColumnName = columnName;
            Optional = false;
        }
    }
}
