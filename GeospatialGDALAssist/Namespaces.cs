// Namespaces that files of this part name in a using directive but that hold nothing the part
// uses; an empty namespace declared in another part is not visible here, so these placeholders
// let those directives resolve. They hold no names.
namespace Geospatial.Core { }
namespace Geospatial.Sampling { }
namespace Utility.Core { }
namespace Utility.Strings { }
namespace Utility.XML { }
namespace Utility.XML.Schema { }
