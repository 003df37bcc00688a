' Provides a single-precision raster layer along with shared routines that turn a grid of cell
' values into hillshade, ridge and contour renderings, and that finish GeoTIFF, FLT and VRT files
' through GDAL. Each rendering routine takes a RasterM for rows, columns and cell size, plus a
' row-major Single array in which -9999 marks missing cells. It reads 3x3 or edge neighborhoods
' and writes packed ARGB integers or line segments. Contouring first scales values by the
' reciprocal of the interval in GetCellContourValues, so any integer lying between two neighbors
' is a contour crossing. ContourRasterEdge or ContourVectorEdge then picks which side of the
' crossing to mark. The file helpers act on a file that has already been written: AddSRSGeorefAddo
' applies projection, georeferencing and overviews in that order, and CreateVRT stores statistics
' taken from a stored or merged histogram.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Threading.Tasks
Imports Geospatial
Imports Geospatial.GDALAssist
Imports Geospatial.IO
Imports Geospatial.Systems
Imports Geospatial.Vectors.GDAL
Imports System.Runtime.InteropServices
Imports TiffAssist
Imports Utility.Extensions

Public Class InterpolatedLayer
    Inherits ImageLayer
    Implements IRasterLayer(Of Single)

#Region "Constants"

    ''' <summary>
    ''' Sentinel for missing cells. Every routine here compares against it by exact equality, so a
    ''' NaN or any other value is treated as data.
    ''' </summary>
    Public Const NoData As Single = -9999.0F
    Public Const DefaultTileSize As Integer = 256
    Public Const DefaultOverlayTileSize As Integer = 256
    ''' <summary>
    ''' Number of histogram buckets handed to the TIFF histogram writers in AddHistogram.
    ''' </summary>
    Public Const DefaultHistogramBucketCount = 128

    Public Const sGeoTiffFilter As String = "GeoTiff (*.tif)|*.tif"
    Public Const sGeoTiffExtension As String = ".tif"
    Public Const sFLTFilter As String = "Generic Float (*.flt)|*.flt"

#End Region

#Region "Constructors"

    Public Sub New()
        Me.New("Interpolated Layer")
    End Sub

    ''' <summary>
    ''' Starts with the first name in SharedData.GDALResampleNames as the resample method; the
    ''' name-and-file overload does the same.
    ''' </summary>
    Public Sub New(name As String)
        MyBase.New(name)
        _resampleMethod = SharedData.GDALResampleNames.First
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
        _resampleMethod = SharedData.GDALResampleNames.First
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Returns an empty format string unless a derived layer overrides it.
    ''' </summary>
    Public Overridable ReadOnly Property BalloonHighlightStringFormat As String
        Get
            Return _BalloonHighlightStringFormat
        End Get
    End Property
    Private _BalloonHighlightStringFormat As String = ""

    Public Overridable Property TreatZeroAsNoData As Boolean = False
    Public Property ShowValueOnRightClickContextMenu As Boolean = True

#End Region

#Region "Methods"
    Public Sub WarpAndSave(destProjection As Projection, cellSize As Double, tiffFilename As String)
        Dim sourceProj = Me.GetSourceProjection
        If sourceProj IsNot Nothing Then
            Dim sourceExtent = Utilities.Converter.Convert(Me.Extent)
            Dim destExtent = Projector.GetBoundingBox(sourceExtent, sourceProj, destProjection)
            Dim destCols As Integer = destExtent.Width / cellSize
            Dim destRows As Integer = destExtent.Height / cellSize
            Dim tileRows = CInt(Math.Ceiling(destRows / DefaultTileSize))
            Dim tileCols = CInt(Math.Ceiling(destCols / DefaultTileSize))
            Dim destRaster = New RasterM(New PointM(destExtent.Left, destExtent.Top), destRows, destCols, cellSize)
            Dim destTiledRaster = New RasterM(New PointM(destExtent.Left, destExtent.Top), tileRows, tileCols, cellSize * DefaultTileSize)
        End If

    End Sub

    ''' <summary>
    ''' The base implementation fills nothing and returns False, leaving values as they were passed
    ''' in.
    ''' </summary>
    Public Overridable Function Resample(raster As RasterM, ByRef values As Single()) As Boolean Implements IRasterLayer(Of Single).Resample
        Return False
    End Function

    ''' <summary>
    ''' Writes one packed ARGB integer per cell into outputGreyscaleBuffer, which must have the same
    ''' rows*cols layout as values. RGB is always 0, so the shade is carried entirely by the alpha
    ''' byte, scaled from 0 up to the given alpha.
    ''' </summary>
    Protected Shared Sub ComputeHillShade(raster As RasterM, values As Single(), alpha As Byte,
                                          altitude_deg As Single, azimuth_deg As Single, zfactor As Single, outputGreyscaleBuffer() As Integer)
        Dim cellsize As Single = raster.CellSize
        Dim azimuth_rad As Single
        Dim altitude_rad As Double
        ' Horn's 1-2-1 weighted differences sum four cells on each side of the center, so the
        ' factor that turns them into a gradient per unit distance is 1/(8*cellsize).
        Dim reciprocal_of_doubleCellSize As Single = 1 / (cellsize * 8)

        ' Converts the sun altitude into a zenith angle, so cosAltitudeRadians is the cosine of
        ' the zenith. An altitude of 45 gives a zenith of 45 degrees, with cosine and sine both
        ' about 0.707.
        altitude_rad = (90 - altitude_deg) * Math.PI / 180
        Dim cosAltitudeRadians As Single = CSng(Math.Cos(altitude_rad))
        Dim sinAltitudeRadians As Single = CSng(Math.Sin(altitude_rad))
        ' Turns a compass azimuth (clockwise from north) into a math angle (counterclockwise from
        ' east), wrapping values above 360. For example, azimuth 315 gives 135 degrees, about
        ' 2.356 radians.
        azimuth_rad = (360 - azimuth_deg + 90)
        If azimuth_rad > 360 Then azimuth_rad -= 360
        azimuth_rad = azimuth_rad * 0.017453292F

        ' Shade for flat cells, meaning the alpha a horizontal surface receives. With alpha 255
        ' and altitude 45, 255*(1-0.707) rounds to 75, so the color is 0x4B000000. Building the
        ' value as UInteger and copying its bytes into an Integer avoids a signed conversion when
        ' the alpha is 128 or more.
        Dim noShadowBits As UInteger = CUInt(alpha * (1 - cosAltitudeRadians)) << 24
        Dim noShadowUInts() As UInteger = {noShadowBits}
        Dim noShadowInts(0) As Integer
        Buffer.BlockCopy(noShadowUInts, 0, noShadowInts, 0, 4)
        Dim noDataAndNoShadowColor As Integer = noShadowInts(0)
        Dim rows = raster.Rows
        Dim cols = raster.Cols
        Dim noIlluminationColor As Integer = 0

        ' Only rows 1..rows-2 and columns 1..cols-2 are computed, since each cell needs a full 3x3
        ' window. Rows run in parallel, and each row writes only its own cells.
        Parallel.For(1, rows - 1, Sub(row As Integer)
                                      For col As Integer = 1 To cols - 2
                                          Dim index As Integer = (row * cols) + col
                                          Dim x1 As Single = values(index - cols - 1)
                                          Dim x2 As Single = values(index - cols)
                                          Dim x3 As Single = values(index - cols + 1)
                                          Dim x4 As Single = values(index - 1)
                                          Dim x6 As Single = values(index + 1)
                                          Dim x7 As Single = values(index + cols - 1)
                                          Dim x8 As Single = values(index + cols)
                                          Dim x9 As Single = values(index + cols + 1)
                                          ' If any neighbor is missing, the cell is written as 0
                                          ' instead of being shaded from partial data.
                                          If x1 = NoData OrElse x2 = NoData OrElse x3 = NoData OrElse x4 = NoData _
                                              OrElse x6 = NoData OrElse x7 = NoData OrElse x8 = NoData OrElse x9 = NoData Then
                                              outputGreyscaleBuffer(index) = 0
                                          Else
                                              ' Horn's 3x3 gradient, with the center row and
                                              ' column weighted twice. x grows eastward, and y
                                              ' grows with the row index.
                                              Dim dz_dx As Single = (x3 + x6 + x6 + x9) - (x1 + x4 + x4 + x7)
                                              Dim dz_dy As Single = (x7 + x8 + x8 + x9) - (x1 + x2 + x2 + x3)
                                              ' A perfectly flat window has no aspect, so it takes
                                              ' the precomputed flat-surface shade.
                                              If dz_dx = 0.0F AndAlso dz_dy = 0.0F Then
                                                  outputGreyscaleBuffer(index) = noDataAndNoShadowColor
                                              Else
                                                  dz_dx = dz_dx * reciprocal_of_doubleCellSize
                                                  dz_dy = dz_dy * reciprocal_of_doubleCellSize

                                                  ' Derives cos(slope) and sin(slope) from t =
                                                  ' tan(slope) as 1/sqrt(1+t^2) and t/sqrt(1+t^2), so
                                                  ' no trig call is needed for the slope.
                                                  Dim tanSlope As Single = zfactor * CSng((dz_dx * dz_dx + dz_dy * dz_dy) ^ 0.5)
                                                  Dim c2 = CSng((tanSlope * tanSlope + 1) ^ 0.5)
                                                  Dim reciprocalof_c2 = CSng(1.0F / c2)
                                                  Dim shadowFood = CSng(reciprocalof_c2)
                                                  Dim illuminationFood = tanSlope * reciprocalof_c2

                                                  ' Aspect as a math angle in 0..2π. When dz_dx is 0,
                                                  ' Atan2 is bypassed and the sign of dz_dy alone sets
                                                  ' the aspect to π/2 or 3π/2.
                                                  Dim azimuth_math As Double = 0
                                                  If dz_dx <> 0.0F Then
                                                      azimuth_math = Math.Atan2(dz_dy, -dz_dx)
                                                      If azimuth_math < 0 _
                                                          Then azimuth_math = 2 * Math.PI + azimuth_math
                                                  Else
                                                      If dz_dy > 0 Then
                                                          azimuth_math = Math.PI / 2
                                                      ElseIf dz_dy < 0 Then
                                                          azimuth_math = (2 * Math.PI) - (Math.PI / 2)
                                                      End If
                                                  End If

                                                  ' Illumination is
                                                  ' cos(zenith)cos(slope)+sin(zenith)sin(slope)cos(azimuth-aspect).
                                                  ' Lit cells get alpha*(1-illumination) in the top
                                                  ' byte, so the brightest cells are the most
                                                  ' transparent. Cells with illumination of zero or
                                                  ' below get 0.
                                                  Dim illumination As Single = cosAltitudeRadians * shadowFood + sinAltitudeRadians * illuminationFood * CSng(Math.Cos(azimuth_rad - azimuth_math))
                                                  If illumination > 0 Then
                                                      Dim ilumcolor As Integer = CInt(CInt(alpha) * (1 - illumination))
                                                      outputGreyscaleBuffer(index) = ilumcolor << 24
                                                  Else
                                                      outputGreyscaleBuffer(index) = noIlluminationColor
                                                  End If
                                              End If
                                          End If
                                      Next
                                  End Sub)

        'Handle the output rim 
        If rows > 1 Then
            ' Row 0 has no upper neighbors, so it was not computed above; it is copied from row 1.
            For col As Integer = 0 To cols - 1
                Dim first_col_index As Integer = cols + col
                outputGreyscaleBuffer(col) = outputGreyscaleBuffer(first_col_index)
            Next
        End If
        ' In the same way, column 0 of each row is copied from column 1 of that row, after the row
        ' copy above.
        If cols > 1 Then
            For row As Integer = 0 To rows - 1
                Dim first_index_in_row As Integer = row * cols
                Dim second_index_in_row As Integer = first_index_in_row + 1
                outputGreyscaleBuffer(first_index_in_row) = outputGreyscaleBuffer(second_index_in_row)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Colors interior cells that are strictly higher than both opposite neighbors along at least
    ''' one line through them (either diagonal, vertical or horizontal), drawing ridge lines with
    ''' contourColor.
    ''' </summary>
    Private Sub ComputeRidges(raster As RasterM, values As Single(), contourColor As Integer, colors() As Integer)
        Dim rows As Integer = raster.Rows
        Dim cols As Integer = raster.Cols

        Parallel.For(1, rows - 1, Sub(row As Integer)
                                      For col As Integer = 1 To cols - 2
                                          Dim index As Integer = (row * cols) + col
                                          Dim v1 As Single = values(index - cols - 1)
                                          Dim v2 As Single = values(index - cols)
                                          Dim v3 As Single = values(index - cols + 1)
                                          Dim v4 As Single = values(index - 1)
                                          Dim v5 As Single = values(index)
                                          Dim v6 As Single = values(index + 1)
                                          Dim v7 As Single = values(index + cols - 1)
                                          Dim v8 As Single = values(index + cols)
                                          Dim v9 As Single = values(index + cols + 1)

                                          ' Only cells whose whole 3x3 window has data are tested.
                                          ' Cells that are not marked keep the color that colors
                                          ' already held.
                                          If (v1 <> NoData) AndAlso (v2 <> NoData) AndAlso (v3 <> NoData) AndAlso
                                              (v4 <> NoData) AndAlso (v5 <> NoData) AndAlso (v6 <> NoData) AndAlso
                                              (v7 <> NoData) AndAlso (v8 <> NoData) AndAlso (v9 <> NoData) Then
                                              'Local maximum along one direction
                                              If (v1 < v5) AndAlso (v9 < v5) Then
                                                  colors(index) = contourColor
                                              ElseIf (v3 < v5) AndAlso (v7 < v5) Then
                                                  colors(index) = contourColor
                                              ElseIf (v2 < v5) AndAlso (v8 < v5) Then
                                                  colors(index) = contourColor
                                              ElseIf (v4 < v5) AndAlso (v6 < v5) Then
                                                  colors(index) = contourColor
                                              End If
                                          End If
                                      Next
                                  End Sub)

    End Sub

    ''' <summary>
    ''' Marks contour crossings in outColors by comparing each cell with its north and east
    ''' neighbors in interval-scaled units. bufferValues is overwritten as scratch space, and cells
    ''' that no crossing reaches keep their existing colors.
    ''' </summary>
    Public Shared Sub ComputeRasterContours(raster As RasterM, values As Single(), bufferValues As Single(), contourProperties As ContourProperties, outColors() As Integer)
        Dim rows = raster.Rows
        Dim cols = raster.Cols
        Dim contourColor = contourProperties.ColorARGB

        Dim contourCellValues As Single() = GetCellContourValues(raster, values, bufferValues, contourProperties)

        ' Rows 1..rows-1 are processed, including the last row, because only north and east
        ' neighbors are read. The index starts at the row start and is incremented first, so it
        ' covers columns 1..cols-2.
        Parallel.For(1, rows, Sub(row As Integer)
                                  Dim index As Integer = (row * cols)
                                  For col As Integer = 1 To cols - 2
                                      'Note: only checking one neighbor to the east and to the north since each cell fully checks whereas two cells sharing an edge
                                      'Recalculating this less than twice per cell 
                                      index += 1
                                      Dim v5 As Single = contourCellValues(index)
                                      If (v5 <> NoData) Then
                                          Dim i2 = index - cols
                                          Dim v2 As Single = contourCellValues(i2)
                                          If (v2 <> NoData) Then
                                              ' The north neighbor lies in the previous row, so
                                              ' this call may color a cell of another row as well
                                              ' as the current one.
                                              ContourRasterEdge(contourColor, v5, v2, outColors(index), outColors(i2))
                                          End If
                                          Dim i6 = index + 1
                                          Dim v6 As Single = contourCellValues(i6)
                                          If (v6 <> NoData) Then
                                              ContourRasterEdge(contourColor, v5, v6, outColors(index), outColors(i6))
                                          End If
                                      End If
                                  Next
                              End Sub)
    End Sub

    ''' <summary>
    ''' Builds contour line segments between the centers of cells chosen as contour points, testing
    ''' each interior cell against its north, east and north-east neighbors. The segments come back
    ''' unordered and unjoined.
    ''' </summary>
    Public Shared Function ComputeVectorContourSegments(raster As RasterM, values As Single(), contourProperties As ContourProperties) As List(Of SegmentM)
        Dim rows As Integer = raster.Rows
        Dim cols As Integer = raster.Cols
        ' Scratch buffer handed to GetCellContourValues, which returns it holding the scaled
        ' values.
        Dim v_with_NaN_Borders = New Single(values.Length - 1) {}
        Array.Copy(values, v_with_NaN_Borders, values.Length - 1)

        Dim contourValues = GetCellContourValues(raster, values, v_with_NaN_Borders, contourProperties)

        ' isJoint flags the cells chosen as contour points. ContourVectorEdge only ever sets a
        ' flag to True, so once any edge picks a cell, it stays a joint for the rest of the scan.
        Dim isJoint(values.Length - 1) As Boolean

        ' Segments keyed by (cell, neighbor) index pairs. Each ordered pair is visited exactly
        ' once in the scan, and it goes either to this dictionary or to contourUnsolvedEdges.
        Dim contourSegmentDictionary = New Dictionary(Of Tuple(Of Integer, Integer), SegmentM)

        ' Suspects are cells that became joints on an edge where the other end was not one.
        ' Unsolved edges are those not yet joined, including edges where neither end was a joint
        ' at the time.
        Dim contourPointSuspects = New HashSet(Of Integer)
        Dim contourUnsolvedEdges = New HashSet(Of Tuple(Of Integer, Integer))
        For row As Integer = 1 To rows - 1
            Dim index As Integer = (row * cols)
            For col As Integer = 1 To cols - 2
                index += 1
                Dim v5 As Single = contourValues(index)
                If (v5 <> NoData) Then
                    Dim i2 = index - cols
                    Dim v2 As Single = contourValues(i2)
                    If (v2 <> NoData) Then
                        ContourVectorEdge(v5, v2, isJoint(index), isJoint(i2))
                        ' Both ends are joints, so the contour runs between two marked cells and
                        ' their centers are joined directly.
                        If isJoint(index) AndAlso isJoint(i2) Then 'Two joints
                            contourUnsolvedEdges.Remove(Tuple.Create(index, i2))
                            Dim s5 = raster.CellCenter(index)
                            Dim s2 = raster.CellCenter(i2)
                            contourSegmentDictionary.Add(Tuple.Create(index, i2), New SegmentM(s5, s2))
                        ElseIf isJoint(index) Then 'One joint index
                            contourPointSuspects.Add(index)
                            contourUnsolvedEdges.Add(Tuple.Create(index, i2))
                        ElseIf isJoint(i2) Then 'One joint i2
                            contourPointSuspects.Add(i2)
                            contourUnsolvedEdges.Add(Tuple.Create(index, i2))
                        Else
                            contourUnsolvedEdges.Add(Tuple.Create(index, i2))
                        End If
                    End If
                    Dim i6 = index + 1
                    Dim v6 As Single = contourValues(i6)
                    If (v6 <> NoData) Then
                        ContourVectorEdge(v5, v6, isJoint(index), isJoint(i6))
                        If isJoint(index) AndAlso isJoint(i6) Then 'Two joints
                            contourUnsolvedEdges.Remove(Tuple.Create(index, i6))
                            Dim s5 = raster.CellCenter(index)
                            Dim s6 = raster.CellCenter(i6)
                            contourSegmentDictionary.Add(Tuple.Create(index, i6), New SegmentM(s5, s6))
                        ElseIf isJoint(index) Then 'One joint index
                            contourPointSuspects.Add(index)
                            contourUnsolvedEdges.Add(Tuple.Create(index, i6))
                        ElseIf isJoint(i6) Then 'One joint i6
                            contourPointSuspects.Add(i6)
                            contourUnsolvedEdges.Add(Tuple.Create(index, i6))
                        Else
                            contourUnsolvedEdges.Add(Tuple.Create(index, i6))
                        End If
                    End If
                    ' i4 is the north-east diagonal neighbor (one row up, one column right), which
                    ' lets contour segments run diagonally between marked cells.
                    Dim i4 = i2 + 1
                    Dim v4 As Single = contourValues(i4)
                    If (v4 <> NoData) Then
                        ContourVectorEdge(v5, v4, isJoint(index), isJoint(i4))
                        If isJoint(index) AndAlso isJoint(i4) Then 'Two joints
                            contourUnsolvedEdges.Remove(Tuple.Create(index, i4))
                            Dim s5 = raster.CellCenter(index)
                            Dim s4 = raster.CellCenter(i4)
                            contourSegmentDictionary.Add(Tuple.Create(index, i4), New SegmentM(s5, s4))
                        ElseIf isJoint(index) Then 'One joint index
                            contourPointSuspects.Add(index)
                            contourUnsolvedEdges.Add(Tuple.Create(index, i4))
                        ElseIf isJoint(i4) Then 'One joint i4
                            contourPointSuspects.Add(i4)
                            contourUnsolvedEdges.Add(Tuple.Create(index, i4))
                        Else
                            contourUnsolvedEdges.Add(Tuple.Create(index, i4))
                        End If
                    End If
                End If
            Next
        Next

        'Now some good points are in the contourUnsolvedEdges list. Check to see if they are points
        For Each edge In contourUnsolvedEdges
            ' A cell can become a joint through an edge scanned later, so an unsolved edge is
            ' joined afterward if both of its ends were picked as suspects by some edge.
            If contourPointSuspects.Contains(edge.Item1) AndAlso contourPointSuspects.Contains(edge.Item2) Then
                Dim s1 = raster.CellCenter(edge.Item1)
                Dim s2 = raster.CellCenter(edge.Item2)
                contourSegmentDictionary.Add(Tuple.Create(edge.Item1, edge.Item2), New SegmentM(s1, s2))
            End If
        Next

        ' The dictionary only keys the segments; the list returned holds its values in the
        ' dictionary's enumeration order.
        Dim segs = New List(Of SegmentM)
        For Each kvp In contourSegmentDictionary
            segs.Add(kvp.Value)
        Next
        Return segs
    End Function

    ''' <summary>
    ''' Fills bufferValues with values divided by the contour interval and returns that same array,
    ''' so the caller's buffer and the result are one instance.
    ''' </summary>
    Private Shared Function GetCellContourValues(raster As RasterM, ByVal values() As Single, bufferValues() As Single, contourProperties As ContourProperties) As Single()
        Dim rows = raster.Rows
        Dim cols = raster.Cols

        ' Row 0, column 0 and column cols-1 are not written below, so they stay NoData. Neighbor
        ' reads in the callers therefore treat those border cells as missing.
        Utility.Buffers.ArraySetAllVB(bufferValues, NoData)
        Dim contourInterval = contourProperties.Interval
        ' Dividing by the interval turns every contour level into an integer. With an interval of
        ' 2, elevations 9 and 10.4 become 4.5 and 5.2, and the level at 10 becomes 5.
        Dim reciprocalOfContourInterval = CSng(1 / contourInterval)

        '! If it is not noData, then multiply it by the reciprocal of the ContourInterval. 
        Parallel.For(1, rows, Sub(row As Integer)
                                  Dim index As Integer = (row * cols)
                                  For col As Integer = 1 To cols - 2
                                      index += 1
                                      If (values(index) <> NoData) Then
                                          bufferValues(index) = CSng(values(index)) * reciprocalOfContourInterval
                                      End If
                                  Next
                              End Sub)

        Return bufferValues
    End Function

    ''' <summary>
    ''' Colors one side of the edge between two scaled values when a contour level lies between
    ''' them. ca and cb are passed ByRef, so the caller's color array elements are written directly.
    ''' </summary>
    Private Shared Sub ContourRasterEdge(contourColor As Integer, va As Single, vb As Single, ByRef ca As Integer, ByRef cb As Integer)
        If va > vb Then
            Dim lowerFloor As Single = CSng(Math.Floor(CDbl(va)))
            ' A level counts only if the lower value is strictly below the floor of the higher
            ' one. Equal values, or a pair within one interval such as 5.2 and 5.0, mark nothing.
            ' Only the level at that floor is considered, even when several levels lie between the
            ' two values.
            If vb < lowerFloor Then
                ' The cell closer in value to the level is colored. With 5.2 and 4.5 the gaps are
                ' 0.2 and 0.5, so ca is colored. On a tie, the lower-valued cell is colored.
                If va - lowerFloor < lowerFloor - vb Then
                    ca = contourColor
                Else
                    cb = contourColor
                End If
            End If
        ElseIf va < vb Then
            Dim lowerFloor As Single = CSng(Math.Floor(CDbl(vb)))
            If va < lowerFloor Then
                If vb - lowerFloor < lowerFloor - va Then
                    cb = contourColor
                Else
                    ca = contourColor
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Uses the same crossing test and nearest-cell rule as ContourRasterEdge, but raises a flag
    ''' instead of coloring; neither flag is ever cleared here.
    ''' </summary>
    Private Shared Sub ContourVectorEdge(va As Single, vb As Single, ByRef chooseA As Boolean, ByRef chooseB As Boolean)
        If va > vb Then
            Dim lowerFloor As Single = CSng(Math.Floor(CDbl(va)))
            If vb < lowerFloor Then
                If va - lowerFloor < lowerFloor - vb Then
                    chooseA = True
                Else
                    chooseB = True
                End If
            End If
        ElseIf va < vb Then
            Dim lowerFloor As Single = CSng(Math.Floor(CDbl(vb)))
            If va < lowerFloor Then
                If vb - lowerFloor < lowerFloor - va Then
                    chooseB = True
                Else
                    chooseA = True
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Writes the shared SRS projection into the file when SharedData.SRSFilenameShowStatus(False)
    ''' is True. Otherwise, if an SRS filename is set and RasMapper exists, it only posts a status
    ''' warning.
    ''' </summary>
    Public Shared Sub AddProjection(filename As String)
        If SharedData.SRSFilenameShowStatus(False) Then
            Geospatial.GDALAssist.GDALRaster.SetProjection(filename, SharedData.SRSProjection)
        ElseIf SharedData.SRSFilename <> "" AndAlso SharedData.RasMapper IsNot Nothing Then
            SharedData.RasMapper.StatusMessageAdd("Warning - SRS Projection not available")
        End If
    End Sub

    ''' <summary>
    ''' Builds a north-up GDAL geotransform: origin at the top-left corner, zero rotation terms, and
    ''' a negative row step so y decreases downward. With minX 1000, maxY 5000 and cellSize 10, the
    ''' cell at column 3, row 2 has its top-left corner at (1030, 4980).
    ''' </summary>
    Public Shared Sub AddGeoreferencing(filename As String, minX As Double, maxY As Double, cellSize As Double)
        Dim geoTransform(5) As Double
        geoTransform(0) = minX
        geoTransform(1) = cellSize
        geoTransform(2) = 0
        geoTransform(3) = maxY
        geoTransform(4) = 0
        geoTransform(5) = -cellSize
        Geospatial.GDALAssist.GDALRaster.SetLocation(filename, geoTransform)
    End Sub

    ''' <summary>
    ''' Computes and stores a 128-bucket histogram in the TIFF.
    ''' </summary>
    Public Shared Sub AddHistogram(filename As String, Optional tilesWithData As List(Of Integer) = Nothing,
                                           Optional reporter As Utility.Progress.ProgressReporter = Nothing)
        If reporter Is Nothing Then reporter = utility.Progress.ProgressReporter.None
        Dim bucketCount As Integer = DefaultHistogramBucketCount
        Dim buckets() As Integer = Nothing
        ' With no tile list, or an empty one, the whole file is used; otherwise only the listed
        ' tiles feed the histogram.
        If tilesWithData.IsNullOrEmpty Then
            FloatTiffWriter.ComputeSetHistogram(filename, bucketCount, buckets, reporter)
        Else
            FloatTiffWriter.ComputeSetHistogramPartial(filename, bucketCount, buckets, tilesWithData, reporter)
        End If
    End Sub

    ''' <summary>
    ''' Builds overviews with gdaladdo only when the larger dimension exceeds 256 cells. Smaller
    ''' rasters are left without overviews.
    ''' </summary>
    Public Shared Sub AddOverlays(filename As String, width As Integer, height As Integer, UseNearest As Boolean, ReportStdOut As Action(Of Char), ReportStdErr As Action(Of Char), SetProcess As Action(Of Process))
        Dim max = Math.Max(width, height)
        If max > 256 Then
            Dim overlayString = GetDefaultOverlayString(max)
            Dim gdaladdoArgs As String
            ' Chooses nearest-neighbor or averaging for the overview levels, and asks GDAL to
            ' DEFLATE-compress them.
            If UseNearest Then gdaladdoArgs = "-r near" Else gdaladdoArgs = "-r average" '-r = AddoResampleMethod = Nearest or average
            gdaladdoArgs &= " --config COMPRESS_OVERVIEW DEFLATE "
            Dim stdOut As String = ""
            Dim stdErr As String = ""
            ' The filename is quoted so paths containing spaces stay a single argument; the level
            ' list comes after it.
            Geospatial.GDALAssist.Executables.GdalAddo(gdaladdoArgs & """" & filename & """" & overlayString, stdOut, stdErr, ReportStdOut, ReportStdErr, SetProcess)
        End If
    End Sub

    ''' <summary>
    ''' Lists overview factors as powers of two, doubling until ceil(maxDimension/factor) is at most
    ''' 256. For 1000 cells, 1000 and 500 exceed 256 but 250 does not, giving " 2 4". Dimensions of
    ''' 256 or less give an empty string.
    ''' </summary>
    Public Shared Function GetDefaultOverlayString(maxDimension As Integer) As String
        Dim overlayString As String = ""
        Dim overlayFactorPowerOf2 As Integer = 1
        While Math.Ceiling(CDbl(maxDimension) / overlayFactorPowerOf2) > 256
            overlayFactorPowerOf2 *= 2
            overlayString &= " " & overlayFactorPowerOf2
        End While
        Return overlayString
    End Function

    ''' <summary>
    ''' Applies projection, then georeferencing, then overviews to one file, in that order.
    ''' </summary>
    Public Shared Sub AddSRSGeorefAddo(filename As String, width As Integer, height As Integer, minX As Double, maxY As Double, cellSize As Double, UseNearest As Boolean, ReportStdOut As Action(Of Char), ReportStdErr As Action(Of Char), ReportProcID As Action(Of Process))
        AddProjection(filename)
        AddGeoreferencing(filename, minX, maxY, cellSize)
        AddOverlays(filename, width, height, UseNearest, ReportStdOut, ReportStdErr, ReportProcID)
    End Sub

    Public Shared Sub AddSRSGeoref(filename As String, minX As Double, maxY As Double, cellSize As Double)
        AddProjection(filename)
        AddGeoreferencing(filename, minX, maxY, cellSize)
    End Sub

    ''' <summary>
    ''' Mosaics the given files into a VRT, then writes min, max, mean and standard deviation taken
    ''' from the VRT's histogram into it.
    ''' </summary>
    Public Shared Sub CreateVRT(filenames() As String, vrtFilename As String, reporter As Utility.Progress.ProgressReporter)
        If reporter Is Nothing Then reporter = utility.Progress.ProgressReporter.None
        ' Removes any earlier VRT first so the new mosaic is built in its place; File.Delete does
        ' nothing if the file is absent.
        System.IO.File.Delete(vrtFilename)
        Dim stdOut As String = ""
        Dim stdErr As String = ""
        Geospatial.GDALAssist.Executables.GdalBuildVRT(filenames, vrtFilename, stdOut, stdErr, Nothing, Nothing, Nothing)
        Dim hist As Histogram = InterpolatedLayer.GetVRTHistogram(vrtFilename, reporter)
        Dim min As Double = hist.Minimum
        Dim max As Double = hist.Maximum
        Dim mean As Double = hist.ComputeMean
        Dim stdev As Double = hist.ComputeStandardDeviation
        Geospatial.GDALAssist.GDALRaster.SetStats(vrtFilename, min, max, mean, stdev)

    End Sub

    ''' <summary>
    ''' Returns the histogram stored in the VRT if one exists. Otherwise it merges the stored
    ''' histograms of the source files, writes the result into the VRT and returns it.
    ''' </summary>
    Public Shared Function GetVRTHistogram(vrtFilename As String, reporter As Utility.Progress.ProgressReporter) As Histogram
        If reporter Is Nothing Then reporter = utility.Progress.ProgressReporter.None
        Dim min, max As Double
        Dim buckets() As Integer = Nothing
        Geospatial.GDALAssist.GDALRaster.ReadCurrentHistogram(vrtFilename, min, max, buckets, Nothing)
        ' A stored histogram is taken as is, with the VRT's cell area used for the Histogram.
        If buckets IsNot Nothing AndAlso buckets.Count > 0 Then
            Dim cellArea As Double
            Using rasterGDal As New GDALRaster(vrtFilename)
                cellArea = rasterGDal.GetCellSizeX() * rasterGDal.GetCellSizeY()
            End Using
            reporter.ReportProgress(100)
            Return New Histogram(min, max, buckets, cellArea)
        Else  'No stats; compute it
            Dim progressShare As Double = 0
            Dim sourceFilenames() As String = Geospatial.GDALAssist.GDALRaster.GetVRTSources(vrtFilename)
            Dim hists As New List(Of Histogram)
            For Each singleSourceFilename In sourceFilenames
                ' The VRT's own name is skipped if it appears among its sources.
                If singleSourceFilename <> vrtFilename Then
                    Dim cellArea As Double
                    Using rasterGDal As New GDALRaster(singleSourceFilename)
                        cellArea = rasterGDal.GetCellSizeX() * rasterGDal.GetCellSizeY()
                    End Using
                    Dim sourceBuckets() As Integer = Nothing
                    Dim minV As Double
                    Dim maxV As Double
                    Dim meanV As Double
                    Dim stdevV As Double
                    Dim noDataV As Double
                    ' The min and max read here set the bin range of each source histogram. A
                    ' source without a stored histogram stops the whole computation with an
                    ' exception.
                    TiffAssist.TiffReader(Of Single).ReadGDALStats(singleSourceFilename, 0, minV, maxV, meanV, stdevV, noDataV)
                    sourceBuckets = TiffAssist.TiffReader(Of Single).GetHistogram(singleSourceFilename)
                    If sourceBuckets Is Nothing OrElse sourceBuckets.Count = 0 Then
                        Throw New Exception("Histogram not set for " & singleSourceFilename)
                    Else
                        hists.Add(New Histogram(minV, maxV, sourceBuckets, cellArea))
                    End If
                End If
                progressShare += 1 / vrtFilename.Length
            Next
            Dim mergedHist As Histogram = Histogram.MergeHistograms(hists)
            Dim destCellArea As Double
            Using destRaster As New GDALRaster(vrtFilename)
                destCellArea = destRaster.GetCellSizeX() * destRaster.GetCellSizeY()
            End Using
            ' Each merged bin value is divided by the VRT's cell area before being narrowed to
            ' 32-bit counts.
            Dim compressed(mergedHist.BinCount - 1) As Long 'Counts converted to floating point integers per unit area
            For i = 0 To mergedHist.BinCount - 1
                compressed(i) = CLng(mergedHist(i) / destCellArea)
            Next
            Dim destBucket(mergedHist.BinCount - 1) As Integer 'Final output bucket counts (this will have been rescaled to the size of Int32
            Dim maxCount As Long = compressed.Max
            ' If the largest count exceeds Int32.MaxValue, all bins are scaled proportionally so
            ' the largest becomes Int32.MaxValue. A bin of 2,147,483,647 with a maximum of
            ' 4,294,967,294 becomes about 1,073,741,823.
            If maxCount > Int32.MaxValue Then
                For i = 0 To destBucket.Count - 1
                    destBucket(i) = Math.Min(Int32.MaxValue, CInt((CDbl(compressed(i)) * Int32.MaxValue / CDbl(maxCount))))
                Next
            Else
                For i = 0 To destBucket.Count - 1
                    destBucket(i) = CInt(compressed(i))
                Next
            End If
            ' The stored histogram uses the area-divided, possibly rescaled counts, while the
            ' caller receives the merged Histogram as built.
            Geospatial.GDALAssist.GDALRaster.SetHistogram(vrtFilename, mergedHist.Minimum, mergedHist.Maximum, destBucket)
            Return mergedHist
        End If

    End Function

    ''' <summary>
    ''' Writes values as a raw .flt file, whatever extension the filename had, followed by a header
    ''' with NoData written by the raster.
    ''' </summary>
    Public Shared Sub WriteFLT(filename As String, raster As RasterM, values As Single())
        filename = System.IO.Path.ChangeExtension(filename, "flt")
        ' FileMode.CreateNew fails when the file exists, so any existing file is deleted first.
        System.IO.File.Delete(filename)
        Dim bytes = New Byte(values.Length * 4 - 1) {}
        ' Copies the Singles' in-memory bytes, 4 per cell in row-major order, without any
        ' byte-order conversion.
        Buffer.BlockCopy(values, 0, bytes, 0, bytes.Length)
        Dim fs As New System.IO.FileStream(filename, System.IO.FileMode.CreateNew, System.IO.FileAccess.Write)
        fs.Write(bytes, 0, bytes.Length)
        fs.Close()
        raster.WriteFloatHeaderfile(filename, NoData)
    End Sub

    ''' <summary>
    ''' For a .vrt file (extension matched case-insensitively) returns its GDAL source files; any
    ''' other name is returned as a one-element array.
    ''' </summary>
    Public Shared Function SourceFilenames(filename As String) As String()
        If System.IO.Path.GetExtension(filename).ToLower = ".vrt" Then
            Return Geospatial.GDALAssist.GDALRaster.GetVRTSources(filename)
        Else
            Return {filename}
        End If
    End Function

#End Region

    ''' <summary>
    ''' Uses the "grid" image as the layer's icon.
    ''' </summary>
    Protected Overrides Function CreateIcon() As Bitmap
        Return Me.CreateImageIcon("grid")
    End Function

End Class
