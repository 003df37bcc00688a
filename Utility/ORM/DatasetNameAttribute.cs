/*
 * Attribute for a property that gives the dataset name it maps to; the constructor always sets
 * Optional to false.
 */
using System;

namespace Utility.ORM
{
    [AttributeUsage(AttributeTargets.Property)]
    public class DatasetNameAttribute : Attribute
    {
        public string DatasetName { get; set; }

        public bool Optional {get;set;}
        public DatasetNameAttribute(string dsetName)
        {
            DatasetName = dsetName;
            Optional = false;
        }
    }
}
