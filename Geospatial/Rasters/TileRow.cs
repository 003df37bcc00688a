/*
 * Nested index tables: a TileColumn lists RenderBlockColumns, and each of those lists
 * RasterColumns that pair a raster column index with a float fraction. TileRow and RenderBlockRow
 * mirror this for rows. The classes only hold data; their lists start empty and are filled by
 * callers.
 */
using System;
using System.Collections.Generic;

namespace Geospatial.Rasters
{
    public class TileColumn
    {
        public int Index;
        public List<RenderBlockColumn> RenderBlockColumns = new List<RenderBlockColumn>();

        public TileColumn(int index)
        {
            Index = index;
        }
    }

    public class RenderBlockColumn
    {
        public int index;
        public List<RasterColumn> RasterColumns = new List<RasterColumn>();
        public RenderBlockColumn(int index)
        {
            this.index = index;
        }
    }

    public struct RasterColumn
    {
        public int Index;
        public float Fraction;

        public RasterColumn(int index, float fraction)
        {
            Index = index;
            Fraction = fraction;
        }
    }


    public class TileRow
    {
        public int Index;
        public List<RenderBlockRow> RenderBlockRows = new List<RenderBlockRow>();

        public TileRow(int index)
        {
            Index = index;
        }
    }

    public class RenderBlockRow
    {
        public int index;
        public List<RasterRow> RasterRows = new List<RasterRow>();
        public RenderBlockRow(int index)
        {
            this.index = index;
        }
    }
}
