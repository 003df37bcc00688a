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
