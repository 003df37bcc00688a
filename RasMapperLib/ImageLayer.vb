' Displays a raster file as a map layer, opening it through GDALRaster whenever its extent,
' projection or grid is needed. The extent is cached together with the shared SRS projection it
' was computed for, and it is recomputed when that projection changes. Native extent and
' projection are cached on first success. NeedNewBitmap and NewProjection decide whether a render
' must redraw, and the resample method is checked against the GDAL names on every set and load.
' WarpData resamples one grid into another by fitting a polynomial through eight projected
' boundary points.
Imports System.Drawing
Imports System.Xml
Imports Geospatial.GDALAssist
Imports Geospatial.Vectors
Imports RasMapperLib.Utilities

Public Class ImageLayer
Inherits Layer
    Private _bmp As Bitmap = Nothing
    Private _nativeExtent As Extent
    ''' <summary>
    ''' Projection recorded by the last NewProjection call that found a change; Nothing until then.
    ''' </summary>
    Private _lastRenderedProjection As Projection = Nothing

#Region "Layer Members"
    Protected _resampleMethod As String

    Public Property ResampleMethod As String
        Get
            Return _resampleMethod
        End Get
        Set(value As String)
            _resampleMethod = value
            ' A value not in GDALResampleNames, such as a misspelt name, falls back to the first
            ' name in the list, so the property always holds a listed method.
            If Not SharedData.GDALResampleNames.Contains(_resampleMethod) Then
                _resampleMethod = SharedData.GDALResampleNames.First()
            End If
        End Set
    End Property

    Private _LayerPropertiesText As String = "Image Display Properties"
    Public ReadOnly Overrides Property LayerPropertiesText As String
        Get
            Return _LayerPropertiesText
        End Get
    End Property

    ''' <summary>
    ''' 255 is fully opaque; subclasses override this to draw semi-transparent by default.
    ''' </summary>
    Public Overridable ReadOnly Property DefaultAlphaValue As Byte
        Get
            Return CByte(255)
        End Get
    End Property

    Public Overrides ReadOnly Property Extent As Extent
        Get
            ' A missing file also clears the cache, so the extent is rebuilt from scratch once the
            ' file appears.
            If Not SourceFileExists Then
                _extent = Nothing
                Return _extent
            End If

            Dim myproj As Projection = SharedData.SRSProjection
            ' Recomputes when nothing is cached, or when a shared projection is set and differs
            ' from the one the cached extent was built with. With no shared projection, a cached
            ' extent is kept whatever projection built it.
            If _extent Is Nothing OrElse (myproj IsNot Nothing AndAlso Not myproj.Equals(_extentComputedWithLocalProjection)) Then
                Try
                    Using gr = New Geospatial.GDALAssist.GDALRaster(GetGDRName)
                        ' The extent is projected into the shared projection only when the
                        ' raster's projection validation is NONE or MISMATCH; in every other case
                        ' the native extent is used.
                        If myproj IsNot Nothing AndAlso (gr.GetProjection.IsValid = Geospatial.GDALAssist.SRSValidation.NONE Or gr.GetProjection.IsValid = Geospatial.GDALAssist.SRSValidation.MISMATCH) Then ' don't waste time if raster projection is not defined
                            _extent = Converter.Convert(gr.GetProjectedExtents(myproj))
                        Else
                            _extent = Converter.Convert(gr.GetFullNativeExtents)
                        End If
                    End Using
                    ' Stores the projection the cache now belongs to; this is what the test above
                    ' compares against on the next read.
                    _extentComputedWithLocalProjection = myproj
                Catch ex As Exception
                    ' A failed open leaves the cache empty, so the next read tries again.
                    _extent = Nothing
                End Try
            End If
            Return _extent
        End Get
    End Property

    ''' <summary>
    ''' Extent and the three TryGetNative methods all open the dataset through this name, so an
    ''' override changes what they read.
    ''' </summary>
    Public Overridable Function GetGDRName() As String
        Return SourceFilename
    End Function

    ' To be transitioned to better concept
    Private _extentComputedWithLocalProjection As Projection
    Private _nativeProjection As Projection
    ''' <summary>
    ''' Returns extent of image. If SourceFile does not exist, then returns null
    ''' </summary>
    Public Overridable ReadOnly Property NativeExtent As Extent
        Get
            If Not SourceFileExists Then
                _nativeExtent = Nothing
                Return _nativeExtent
            End If
            ' Only a successful lookup is kept; after a failure the value stays Nothing and the
            ' next read retries.
            If _nativeExtent Is Nothing Then
                If Not TryGetNativeExtent(_nativeExtent) Then
                    _nativeExtent = Nothing
                End If
            End If
            Return _nativeExtent
        End Get
    End Property

    ''' <summary>
    ''' Returns projection of image. If SourceFile does not exist, then returns null
    ''' </summary>
    Public Overridable ReadOnly Property NativeProjection As Projection
        Get
            If Not SourceFileExists Then
                _nativeProjection = Nothing
                Return _nativeProjection
            End If
            ' Same caching rule as NativeExtent: only a successful lookup is kept.
            If _nativeProjection Is Nothing Then
                If Not TryGetNativeProjection(_nativeProjection) Then
                    _nativeProjection = Nothing
                End If
            End If
            Return _nativeProjection
        End Get
    End Property
    Public Overridable Function TryGetNativeExtent(ByRef ext As Extent) As Boolean
        ' On a missing file ext keeps whatever the caller passed in; only an exception sets it to
        ' Nothing.
        If Not SourceFileExists Then
            Return False
        End If
        Try
            Using gr = New Geospatial.GDALAssist.GDALRaster(GetGDRName)
                ext = Converter.Convert(gr.GetFullNativeExtents)
                Return True
            End Using
        Catch ex As Exception
            ext = Nothing
            Return False
        End Try
    End Function
    Public Overridable Function TryGetNativeRaster(ByRef raster As RasterM) As Boolean
        If Not SourceFileExists Then
            Return False
        End If
        Try
            Using gr = New Geospatial.GDALAssist.GDALRaster(GetGDRName)
                ' The RasterM is built while the dataset is still open, before Using disposes it.
                raster = New RasterM(gr)
                Return True
            End Using
        Catch ex As Exception
            raster = Nothing
            Return False
        End Try
    End Function

    Public Overridable Function TryGetNativeProjection(ByRef proj As Projection) As Boolean
        If Not SourceFileExists Then
            Return False
        End If
        Try
            Using gr = New Geospatial.GDALAssist.GDALRaster(GetGDRName)
                proj = gr.GetProjection
                Return True
            End Using
        Catch ex As Exception
            proj = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Grid of the last render; NeedNewBitmap compares the incoming raster against it.
    ''' </summary>
    Public Property CurrentPlottedRaster As RasterM

    ''' <summary>
    ''' Set to make the next render draw a new bitmap even when the raster and projection are unchanged.
    ''' </summary>
    Public Property ResetBitmap As Boolean

#End Region


    Public Sub New()
        Me.New("Image Layer")
    End Sub

    Public Sub New(name As String)
        MyBase.new(name)
        Initialize()
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.new(name, filename)
        Initialize()
    End Sub

    Public Sub Initialize()
        ' The constructors call this so the resample method is a listed name before any XML is
        ' loaded.
        _resampleMethod = SharedData.GDALResampleNames.First()
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlLayer As XmlElement)
        MyBase.XMLLoadMetadata(xmlLayer)
        _resampleMethod = XML.StringTextElement(xmlLayer, "ResampleMethod")
        ' An absent or unrecognised saved value falls back to the first name, as the property
        ' setter does.
        If Not SharedData.GDALResampleNames.Contains(_resampleMethod) Then
            _resampleMethod = SharedData.GDALResampleNames.First()
        End If
    End Sub

    Protected Overrides Sub XMLSaveMetadata(doc As XmlDocument, xmlLayer As XmlElement)
        MyBase.XMLSaveMetadata(doc, xmlLayer)
        XML.AddTextElement(doc, xmlLayer, "ResampleMethod", _resampleMethod)
    End Sub

    ''' <summary>
    ''' Checks run in order: no bitmap, ResetBitmap, a different raster, then a projection change.
    ''' NewProjection is reached only when the first three pass, so a redraw caused by an earlier
    ''' check does not record the projection, and the next call may report a change again.
    ''' </summary>
    Protected Overridable Function NeedNewBitmap(raster As RasterM) As Boolean
        If _bmp Is Nothing Then
            Return True
        Else
            If ResetBitmap = True Then
                Return True
            Else
                If Not raster.EqualRasterM(_CurrentPlottedRaster) Then
                    Return True
                Else
                    If NewProjection() Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
        End If
    End Function

    Protected Overridable Function NewProjection() As Boolean
        ' Returns True and records the shared projection the first time and on any change. If the
        ' shared projection is Nothing, Nothing is recorded and every later call returns True
        ' again.
        If _lastRenderedProjection IsNot Nothing AndAlso _lastRenderedProjection.Equals(SharedData.SRSProjection) Then
            Return False
        Else
            _lastRenderedProjection = SharedData.SRSProjection
            Return True
        End If
    End Function

    ''' <summary>
    ''' Rows and columns come from the pixel size and the extent from the file's native extent; any
    ''' failure gives Nothing.
    ''' </summary>
    Public Shared Function ComputeRasterM(filename As String) As RasterM
        Try
            Using gr As New Geospatial.GDALAssist.GDALRaster(filename)
                Dim cols As Integer = gr.PixelsWide
                Dim rows As Integer = gr.PixelsTall
                Dim ext As Extent = Converter.Convert(Geospatial.GDALAssist.GDALRaster.GetFullNativeExtents(filename))
                Return New RasterM(rows, cols, ext)
            End Using
        Catch
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Opens SourceFilename directly rather than GetGDRName, so an override of GetGDRName does not
    ''' change this result.
    ''' </summary>
    Public Overridable Function GetSourceProjection() As Projection
        If Not System.IO.File.Exists(SourceFilename) Then
            Return Nothing
        End If
        Try
            Using gr As New Geospatial.GDALAssist.GDALRaster(SourceFilename)
                Return gr.GetProjection
            End Using
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    'Class for solving quadratic warp
    Private Structure TransformCoefficients77
        Public A, B, C, D, E, F, G, H As Single
        Sub New(rhs(,) As Double, m As Integer)
            A = CSng(rhs(0, m))
            B = CSng(rhs(1, m))
            C = CSng(rhs(2, m))
            D = CSng(rhs(3, m))
            E = CSng(rhs(4, m))
            F = CSng(rhs(5, m))
            G = CSng(rhs(6, m))
            H = CSng(rhs(7, m))
        End Sub
        ''' <summary>
        ''' Fixes row tr and regroups the polynomial as a quadratic in the column: intercept +
        ''' coefSC·c + coefSC2·c². For example, the constant part is A + C·tr + F·tr², written in
        ''' nested form.
        ''' </summary>
        Public Sub RasterRowCoefficients(tr As Single, ByRef intercept As Single, ByRef coefSC As Single, ByRef coefSC2 As Single)
            intercept = A + (C + F * tr) * tr
            coefSC = B + (D + H * tr) * tr
            coefSC2 = E + G * tr
        End Sub
    End Structure
    ''' <summary>
    ''' Fills targetData by nearest-cell lookup in sourceData. Target cells that map outside the
    ''' source grid are left unchanged. Source values equal to srcNoData are written as -9999.
    ''' </summary>
    Public Shared Sub WarpData(sourceProjection As Projection, sourceRaster As RasterM, sourceData As Single(),
                               targetProjection As Projection, targetRaster As RasterM, targetData As Single(),
                               Optional srcNoData As Single = -9999)
        Dim tglX0, tglX1, tglX, tglY0, tglY1, tglY As Double
        With targetRaster
            tglX0 = .CellCenterX(0)
            tglX1 = .CellCenterX(.Cols - 1)
            tglX = (tglX0 + tglX1) * 0.5
            tglY0 = .CellCenterY(.Rows - 1)
            tglY1 = .CellCenterY(0)
            tglY = (tglY0 + tglY1) * 0.5
        End With
        '                                    SW   SC   SE   EC   NE   NC   NW   WC
        Dim targetColsOrig(7), targetRowsOrig(7), targetRowsPrj(7) As Double
        ' The eight points are the corners and edge midpoints of the target's cell-centre box, in
        ' the order SW, SC, SE, EC, NE, NC, NW, WC.
        targetColsOrig(0) = tglX0
        targetRowsOrig(0) = tglY0
        targetColsOrig(1) = tglX
        targetRowsOrig(1) = tglY0
        targetColsOrig(2) = tglX1
        targetRowsOrig(2) = tglY0
        targetColsOrig(3) = tglX1
        targetRowsOrig(3) = tglY
        targetColsOrig(4) = tglX1
        targetRowsOrig(4) = tglY1
        targetColsOrig(5) = tglX
        targetRowsOrig(5) = tglY1
        targetColsOrig(6) = tglX0
        targetRowsOrig(6) = tglY1
        targetColsOrig(7) = tglX0
        targetRowsOrig(7) = tglY
        Dim targetColsPrj(7), targetRowsPrj2(7) As Double
        ' The copies are transformed into the source projection so the Orig arrays keep target
        ' coordinates for the fit below.
        Array.Copy(targetColsOrig, targetColsPrj, 8)
        Array.Copy(targetRowsOrig, targetRowsPrj2, 8)
        Projector.TransformPoints(targetProjection, sourceProjection, targetColsPrj, targetRowsPrj2, targetRowsPrj)
        ' With one cell, all eight points coincide with its centre, so only the first projected
        ' point is looked up. Here a no-data value is copied as it is.
        If targetRaster.CellCount = 1 Then
            Dim centerPt As New PointM(targetColsPrj(0), targetRowsPrj2(0))
            If sourceRaster.Contains(centerPt) Then
                targetData(0) = sourceData(sourceRaster.CellIndex(centerPt))
            End If
        Else
            Dim sourceColsPrj(7), sourceRowsPrj(7) As Double
            For i = 0 To 7
                ' Converts projected points to fractional source column and row positions, which
                ' become the fit's right-hand sides.
                sourceColsPrj(i) = sourceRaster.ColD(targetColsPrj(i))
                sourceRowsPrj(i) = sourceRaster.RowD(targetRowsPrj2(i))
            Next
            'Compute Cubic Polynomial (Linear) warp from targetRasterM to sourceRasterM
            Dim rhs(7, 7) As Double
            ' Row i of the 8×8 matrix holds the eight monomials of point i's fractional target
            ' column and row, matching the term order of TransformCoefficients77.
            For i = 0 To 7
                Dim tc As Double = targetRaster.ColD(targetColsOrig(i))
                Dim tr As Double = targetRaster.RowD(targetRowsOrig(i))
                rhs(i, 0) = 1
                rhs(i, 1) = tc
                rhs(i, 2) = tr
                rhs(i, 3) = tc * tr
                rhs(i, 4) = tc * tc
                rhs(i, 5) = tr * tr
                rhs(i, 6) = tc * tc * tr
                rhs(i, 7) = tr * tr * tc
            Next
            Dim coeffs(7, 1) As Double
            For i = 0 To 7
                coeffs(i, 0) = sourceColsPrj(i)
                coeffs(i, 1) = sourceRowsPrj(i)
            Next
            ' Solves the system so that coeffs column 0 holds the source-column polynomial and
            ' column 1 the source-row polynomial, as the next two lines read them.
            Utilities.Math.GaussJordan(rhs, coeffs, False)
            Dim xc = New TransformCoefficients77(coeffs, 0)
            Dim yc = New TransformCoefficients77(coeffs, 1)
            Dim maxCol = sourceRaster.Cols - 1
            Dim maxRow = sourceRaster.Rows - 1
            ' Each target row writes only its own slice of targetData, so rows can run in parallel
            ' without shared writes. For example, with 100 columns, row 3 writes indices 300 to
            ' 399.
            Parallel.For(0, targetRaster.Rows,
                         Sub(tr As Integer)
                             Dim xi0, xi1, xi2 As Single
                             xc.RasterRowCoefficients(tr, xi0, xi1, xi2)
                             Dim yi0, yi1, yi2 As Single
                             yc.RasterRowCoefficients(tr, yi0, yi1, yi2)
                             ' Evaluating per row lets each cell cost only a quadratic in tc.
                             Dim targetCellIndex As Integer = tr * targetRaster.Cols
                             For tc = 0 To targetRaster.Cols - 1
                                 ' CInt rounds to the nearest integer, with halves going to the
                                 ' even number, so 2.5 gives 2 and 3.5 gives 4. A position of -0.4
                                 ' rounds to 0 and is still inside the grid.
                                 Dim sc As Integer = CInt(xi0 + (xi1 + xi2 * tc) * tc)
                                 If sc >= 0 AndAlso sc <= maxCol Then
                                     Dim sr As Integer = CInt(yi0 + (yi1 + yi2 * tc) * tc)
                                     If sr >= 0 AndAlso sr <= maxRow Then
                                         Dim srcCellIndex As Integer = sourceRaster.CellIndex(sr, sc)
                                         Dim elevation As Single = sourceData(srcCellIndex)
                                         If elevation = srcNoData Then
                                             elevation = -9999
                                         End If
                                         targetData(targetCellIndex) = elevation
                                     End If
                                 End If
                                 targetCellIndex += 1
                             Next
                         End Sub)
        End If
    End Sub


    Protected Overridable Function CreateIcon() As Bitmap
        Return CreateImageIcon("img")
    End Function

    Protected Function CreateImageIcon(txt As String) As Bitmap
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a grid with one cell per level-0 TIFF tile, starting from the image's top-left
    ''' corner. Each cell is square, with a side of tile width times the larger of the x and y pixel
    ''' sizes.
    ''' </summary>
    Public Shared Function TiffTileRaster(tr As TiffAssist.TiffReaderBase) As RasterM
        Dim ext As Geospatial.Vectors.Extent = Geospatial.GDALAssist.GDALRaster.GetFullNativeExtents(tr.Filename)
        Dim ext2 As New Extent(ext.Right, ext.Left, ext.Top, ext.Bottom)
        Dim totDeltaX = ext2.DeltaX
        Dim totDeltaY = ext2.DeltaY
        Dim dxPerPixel = totDeltaX / tr.GetImageWidth(0)
        Dim dyPerPixel = totDeltaY / tr.GetImageHeight(0)
        Dim dxdyPerPixel = System.Math.Max(dxPerPixel, dyPerPixel)
        ' For example, an extent 1000 units wide over 500 pixels gives 2 units per pixel, and
        ' 256-pixel tiles then span 512 units. With 3 tiles across, the grid is 1536 units wide,
        ' reaching past the image's right edge.
        Dim width = tr.GetTileWidth(0) * dxdyPerPixel
        Dim numTilesWide = tr.GetNumTilesWide(0)
        Dim numTilesTall = tr.GetNumTilesTall(0)
        Dim left = ext2.MinX
        Dim top = ext2.MaxY
        Return New RasterM(numTilesTall, numTilesWide, left + numTilesWide * width, left, top, top - numTilesTall * width)
    End Function

End Class
