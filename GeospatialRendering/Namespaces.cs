// Namespaces that files of this part name in a using directive but that hold nothing the part
// compiles; declaring them here lets those directives resolve.
namespace Geospatial.Rendering.Boundaries.Events { }
namespace Geospatial.Rendering.Features.Vector { }
namespace Geospatial.Rendering.GraphicsSystem { }
namespace Geospatial.Rendering.Interfaces { }
namespace Geospatial.Rendering.Layers.Controls { }
namespace Geospatial.Rendering.Layers.Selection.EventArgs { }
namespace Geospatial.Rendering.Layers.Selections { }
namespace Geospatial.Rendering.Shapes { }
namespace Geospatial.Rendering.States { }
namespace Geospatial.Rendering.Styles.Texts { }
namespace Geospatial.Rendering.Styles.VectorMarkers.Points { }
namespace Geospatial.Rendering.Systems.Events { }
namespace Geospatial.Rendering.Systems.Input { }
namespace Geospatial.Rendering.Systems.Labels { }
namespace Geospatial.Rendering.Systems.Vector.Shapes { }
namespace Geospatial.Rendering.Timing { }
namespace Geospatial.Rendering.Units { }
namespace Geospatial.Rendering.Utilities { }
namespace Geospatial.Rendering.Visuals { }
namespace Geospatial.Rendering.Windows { }
namespace Geospatial.Systems.Classes { }
namespace Geospatial.Systems.Renderer { }

// Geospatial and Utility namespaces that files of this part only name in a using directive. An
// empty namespace declared in Geospatial or Utility is not visible from here, so these placeholders stand in
// this part; they hold no names.
namespace Geospatial.Core.Exceptions { }
namespace Geospatial.Core.Primitives { }
namespace Geospatial.Core.Projections { }
namespace Geospatial.Core.Rendering { }
namespace Geospatial.Core.Units { }
namespace Geospatial.Core.VectorIDSystem { }
namespace Geospatial.Downloading { }
namespace Geospatial.Drawing { }
namespace Geospatial.GeometricShapes { }
namespace Geospatial.GeometryFramework.DataManagement { }
namespace Geospatial.GeometryFramework.MutableGeometry { }
namespace Geospatial.GeometryMath { }
namespace Geospatial.GeometryModel { }
namespace Geospatial.Rasters.Memory { }
namespace Geospatial.Shapes { }
namespace Geospatial.SpatialIndexing { }
namespace Geospatial.Symbology { }
namespace Geospatial.Vectors.Projections { }
namespace Geospatial.Vectors.Rendering { }
namespace Geospatial.VirtualTree { }
namespace Utility.Arrays { }
namespace Utility.Collections.ScopeAwareListHandling { }
namespace Utility.ColorModels { }
namespace Utility.Concurrency { }
namespace Utility.Configuration.Interface { }
namespace Utility.Formatting { }
namespace Utility.Geometry { }
namespace Utility.GuiProxy { }
namespace Utility.Imaging { }
namespace Utility.Interfaces.Exceptions { }
namespace Utility.Loops { }
namespace Utility.Maths { }
namespace Utility.Metadata.Backing { }
namespace Utility.Metadata.DataStructures.Queue { }
namespace Utility.Metadata.Standards { }
namespace Utility.Observables { }
namespace Utility.PushPull.Extensions { }
namespace Utility.StateManagement.Mutation { }
namespace Utility.Threads { }
