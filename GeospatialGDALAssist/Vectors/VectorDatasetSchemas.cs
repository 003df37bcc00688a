/*
 * Defines a class whose only member is a parameterless constructor with an empty body.
 */
using Utility.XML;
using Utility.XML.Schema;
using Geospatial.Vectors;
#nullable enable

namespace Geospatial.GDALAssist.Vectors;
public class VectorDatasetSchemas
{
    public VectorDatasetSchemas()
    {
    }
}
