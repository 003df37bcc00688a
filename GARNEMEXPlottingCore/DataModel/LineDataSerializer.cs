using System.Collections.Generic;
using System.Xml.Serialization;
using System.IO;

namespace GARNEMEX.Plotting.Core.DataModel
{
    /// <summary>
    /// Serializer class used to save off a List of Line Data sets using an XML format.
    /// This has the ability to SAve and Restore a 2D-Line Data set displayed in a plotting window
    /// </summary>
    /// <typeparam name="T"></typeparam>
    public sealed class LineDataSerializer<T>
        where T : LineData
    {
        // Default Lsit for deserialized objects
        public List<T> _lineData;

        #region Constructors

        /// <summary>
        /// XmlSerializer needs a parameterless constructor and can use a private one, so
        /// deserialization starts from an empty list here.
        /// </summary>
        private LineDataSerializer()
        {
            _lineData = new List<T>();
        }

        private LineDataSerializer(List<T> values)
        {
            _lineData = values;
        }

        #endregion Constructors

        #region Public Methods

        /// <summary>
        /// Serializes a list of LineData to a string 
        /// </summary>
        /// <param name="lineData">The LineData to serizalize</param>
        /// <returns>an XML string representation of the LineData objects</returns>
        public static string Serialize(List<T> lineData)
        {
            string rv = "";

            // The wrapper type is serialized so that the list has a single root element; members
            // marked XmlIgnore, such as brushes and raw arrays, are left out.
            XmlSerializer ser = new XmlSerializer(typeof(LineDataSerializer<T>));
            using (StringWriter textWriter = new StringWriter())
            {
                ser.Serialize(textWriter, new LineDataSerializer<T>(lineData));
                rv = textWriter.ToString();
            }

            return rv;
        }

        /// <summary>
        /// Deserializes a string to its original List of LineData objects
        /// </summary>
        /// <param name="values"></param>
        /// <returns></returns>
        public static List<T> Deserialize(string values)
        {
            List<T> _lineData = new List<T>();

            XmlSerializer ser = new XmlSerializer(typeof(LineDataSerializer<T>));
            using (StringReader textReader = new StringReader(values))
            {
                object v = ser.Deserialize(textReader);

                // If the root deserializes to some other type, an empty list is returned instead
                // of null.
                if (v is LineDataSerializer<T> lds)
                    _lineData = lds._lineData;
            }

            return _lineData;
        }
        #endregion
    }
}
