// Namespaces of this part that files name in a using directive but that hold nothing the part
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
