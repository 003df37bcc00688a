// Namespaces that files of this part name in a using directive but that hold nothing the part
// compiles; declaring them here lets those directives resolve.
namespace Geospatial.IO { }
namespace Geospatial.Rasters.Processing { }
namespace Geospatial.Rasters.Resampling { }
namespace Geospatial.GeometricShapes { }
namespace Geospatial.GIS.CellMaps { }
namespace Geospatial.RasterProcessing { }
namespace Geospatial.Core { }
namespace Geospatial.Numerics { }
namespace Geospatial.Voronoi { }
namespace Geospatial.Drawing { }
namespace Geospatial.Extensions { }
namespace Geospatial.Analyzation { }
namespace Geospatial.Hdf5 { }
namespace Geospatial.Meshing { }
namespace Geospatial.Trigonometry { }
namespace Geospatial.Measurements { }
namespace Geospatial.Serializer.SIO { }
namespace Geospatial.PointClouds { }
namespace Geospatial.Systems { }
namespace Geospatial.ORM { }
namespace Geospatial.Delaunay { }
namespace Geospatial.GeometryCore { }
namespace Geospatial.Vectors.GridCells { }
namespace Geospatial.Vectors.PolygonProcessing { }
namespace Geospatial.Vectors.Voronoi { }
namespace Generic { }

// Utility namespaces that files of this part only name in a using directive. An empty namespace
// declared in Utility is not visible from here, so these placeholders stand in this part; they hold
// no names.
namespace Utility.Algorithms { }
namespace Utility.Arithmetic { }
namespace Utility.ByteOps { }
namespace Utility.Concurrency { }
namespace Utility.Constraints { }
namespace Utility.CoreUtilGeo { }
namespace Utility.ErrorHandling { }
namespace Utility.Geometry { }
namespace Utility.Mathematics { }
namespace Utility.Miscellaneous { }
namespace Utility.PortableText { }
namespace Utility.RecordFieldAccess { }
namespace Utility.Remoting { }
namespace Utility.Scaling { }
namespace Utility.Strings { }
namespace Utility.Structures { }
