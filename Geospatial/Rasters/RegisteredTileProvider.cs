/*
 * Tile provider that holds a list of input tile providers; the parameterless constructor leaves
 * that list unset.
 */
using System;
using System.Collections.Generic;

using Geospatial.Vectors;

namespace Geospatial.Rasters
{
    internal partial class RegisteredTileProvider<T> : ITileProvider<T> where T : unmanaged, IEquatable<T>
    {
        public List<ITileProvider<T>> InputSources { get; set; }

        public RegisteredTileProvider()
        {
            
        }
    }
}
