/*
 * Abstract base for heat-map series: a two-dimensional grid of Z values over typed X and Y axes,
 * plus a colour palette and options for text drawn in each cell. XmlSerializer can't handle the
 * rectangular ZValues array, so ZValuesRows converts it to and from a jagged array of rows under
 * the XML name ZValues. The copy constructor copies the palette and the grid, so the copy and the
 * source don't share them.
 */
using GARNEMEX.Plotting.Core;
using GARNEMEX.Plotting.Core.DataModel;
using System;
using System.Xml.Serialization;
namespace GARNEMEX.Plotting.SciChart2D.DataModel.HeatMap
{
    /// <summary>
    /// Lists the four closed generic types that XmlSerializer can resolve when an instance is
    /// serialized through this base type.
    /// </summary>
    [XmlInclude(typeof(NonUniformHeatMapData<double, double, double>))]
    [XmlInclude(typeof(NonUniformHeatMapData<DateTime, double, double>))]
    [XmlInclude(typeof(UniformHeatMapData<double, double, double>))]
    [XmlInclude(typeof(UniformHeatMapData<DateTime, double, double>))]
    public abstract class GenericHeatMapData<X, Y, Z> : LineData3D, IHeatMapData where X : IComparable where Y : IComparable where Z : IComparable
    {
        /// <summary>
        /// Indexed [row, column]: dimension 0 is the row count and dimension 1 the column count, as
        /// ZValuesRows uses them.
        /// </summary>
        private Z[,] _zValues;
        private ColorPalette _colorPalette;
        private bool _showTextInCell;
        private string _cellTextFormatting;
        private System.Windows.Media.Color _cellTextForeground;
        private float _cellFontSize;
        public abstract bool IsUniform { get; }
        public override Type XType
        {
            get
            {
                return typeof(X);
            }
        }
        public override Type YType
        {
            get
            {
                return typeof(Y);
            }
        }
        public override Type ZType
        {
            get
            {
                return typeof(Z);
            }
        }
        /// <summary>
        /// Excluded from XML because it is a multidimensional array; ZValuesRows carries the data
        /// instead.
        /// </summary>
        [XmlIgnore]
        public Z[,] ZValues
        {
            get
            {
                return _zValues;
            }
            set
            {
                _zValues = value;
                NotifyPropertyChanged(nameof(ZValues));
            }
        }
        /// <summary>
        /// Row-by-row view of ZValues that XmlSerializer can write and read.
        /// </summary>
        [XmlArray("ZValues")]
        public Z[][] ZValuesRows
        {
            get
            {
                // A missing grid serializes as a missing array.
                if (_zValues == null)
                    return null;
                int rowCount = _zValues.GetLength(0);
                int colCount = _zValues.GetLength(1);
                // Each read builds a fresh copy; for example, a 2×3 grid gives two arrays of three
                // values. Edits to the returned rows do not reach the grid.
                Z[][] rows = new Z[rowCount][];
                for (int i = 0; i < rowCount; i++)
                {
                    rows[i] = new Z[colCount];
                    for (int j = 0; j < colCount; j++)
                        rows[i][j] = _zValues[i, j];
                }
                return rows;
            }
            set
            {
                if (value == null)
                {
                    ZValues = null;
                    return;
                }
                // The column count comes from the first row only. For double values, rows {1,2,3}
                // and {4} give a 2×3 grid whose second row is 4,0,0. Longer rows are cut short,
                // and a null row stays all default values.
                int colCount = value.Length > 0 && value[0] != null ? value[0].Length : 0;
                Z[,] grid = new Z[value.Length, colCount];
                for (int i = 0; i < value.Length; i++)
                {
                    if (value[i] == null)
                        continue;
                    for (int j = 0; j < colCount && j < value[i].Length; j++)
                        grid[i, j] = value[i][j];
                }
                // Assigned through the property so that the ZValues notification is raised.
                ZValues = grid;
            }
        }
        /// <summary>
        /// The palette is left out of XML.
        /// </summary>
        [XmlIgnore]
        public ColorPalette ColorPalette
        {
            get
            {
                return _colorPalette;
            }
            set
            {
                _colorPalette = value;
                NotifyPropertyChanged(nameof(ColorPalette));
            }
        }
        public bool ShowTextInCell
        {
            get
            {
                return _showTextInCell;
            }
            set
            {
                _showTextInCell = value;
                NotifyPropertyChanged(nameof(ShowTextInCell));
            }
        }
        public string CellTextFormatting
        {
            get
            {
                return _cellTextFormatting;
            }
            set
            {
                _cellTextFormatting = value;
                NotifyPropertyChanged(nameof(CellTextFormatting));
            }
        }

        public System.Windows.Media.Color CellTextForeground
        {
            get
            {
                return _cellTextForeground;
            }
            set
            {
                _cellTextForeground = value;
                NotifyPropertyChanged(nameof(CellTextForeground));
            }
        }
        public float CellFontSize
        {
            get
            {
                return _cellFontSize;
            }
            set
            {
                _cellFontSize = value;
                NotifyPropertyChanged(nameof(CellFontSize));
            }
        }

        [Obsolete("Used for XML Serialization")]
        protected GenericHeatMapData()
        {
            // A parameterless construction still gets a non-null palette.
            ColorPalette = new ColorPalette(); //Needed for xml serialization.  
        }
        protected GenericHeatMapData (string chartName, string seriesName, string xAxisName, string yAxisName, ColorPalette palette) : base (chartName, seriesName, xAxisName, yAxisName, "")
        {
            // Stores the palette given, without copying it.
            ColorPalette = palette;
        }

        protected GenericHeatMapData (GenericHeatMapData<X, Y, Z> lineData) : base(lineData)
        {
            ColorPalette = new ColorPalette(lineData.ColorPalette);
            if (lineData.ZValues != null)
            {
                // The target grid gets the source's shape. Array.Copy then copies the elements in
                // flat row-major order, so Length covers every cell.
                ZValues = new Z[lineData.ZValues.GetLength(0), lineData.ZValues.GetLength(1)];
                Array.Copy(lineData.ZValues, ZValues, lineData.ZValues.Length);
            }
        }

        /// <summary>
        /// Returns the same id for every axis value.
        /// </summary>
        public override string GetAxisId(Axis axis)
        {
            return "DefaultAxisId";
        }
    }
}
