' Wraps an image layer whose pixels hold integer class values, read from the layer's source file
' through GDAL. TryGetNoDataValue reads the raster's first no-data entry once and caches the
' outcome in three fields, so later calls return the cached answer without reopening the file. The
' instance Rasterize checks that the source file exists, opens it and passes it to the shared
' overload, turning any exception into the layer's ErrorMessage. The shared overload reports
' failures through its optional errorMessage argument instead.
Imports Geospatial.GDALAssist
Imports RasMapperLib.Utilities
Imports Utility
Imports Utility.Extensions

Public Class DiscreteValueLayer : Inherits ImageLayer
    Private Const DefaultLayerName As String = "Discrete Layer"

    Protected _mapValues() As Integer

    ''' <summary>
    ''' Cache for TryGetNoDataValue: _checkedNoData marks that the file has been read, _hasNoData
    ''' holds the result, and _noDataValue only means something when _hasNoData is True.
    ''' </summary>
    Private _hasNoData As Boolean, _noDataValue As Integer, _checkedNoData As Boolean

    ''' <summary>
    ''' Uses the default layer name.
    ''' </summary>
    Public Sub New()
        Me.New(DefaultLayerName)
    End Sub

    Public Sub New(name As String)
        MyBase.New(name)
    End Sub

    Public Sub New(name As String, filename As String)
        MyBase.New(name, filename)
    End Sub

    ''' <summary>
    ''' Tries to get the no data value.
    ''' </summary>
    ''' <param name="noData"></param>
    ''' <returns></returns>
    Public Overridable Function TryGetNoDataValue(ByRef noData As Integer) As Boolean

        ' After the first read, noData is set from the cache even when the result is False, and in
        ' that case it receives the field's default of zero.
        If _checkedNoData Then
            noData = _noDataValue
            Return _hasNoData
        End If

        ' A missing file returns False before the flag is set, so the read is tried again on the
        ' next call.
        If Not IO.File.Exists(SourceFilename) Then
            Return False
        End If

        ' Set before reading so that an exception inside the Try, which returns False, is not
        ' retried; _hasNoData then stays False.
        _checkedNoData = True
        Try

            Using gdr As New GDALRaster(SourceFilename)
                Dim noDataValues() As Double = gdr.GetNoData()

                If noDataValues.IsNullOrEmpty Then
                    _hasNoData = False
                    Return False
                Else
                    ' Only the first entry of the returned array is used.
                    Dim noDataRaw As Double = noDataValues(0)
                    If Double.IsNaN(noDataRaw) Then
                        _hasNoData = False
                        Return False
                    Else
                        ' Values outside the Int32 range cannot be kept, so for example a no-data
                        ' value of 1E+10 is treated as no no-data value at all.
                        If noDataRaw > Integer.MaxValue OrElse noDataRaw < Integer.MinValue Then
                            _hasNoData = False
                            Return False
                        Else
                            ' CInt rounds half to even, so -9999.5 becomes -10000.
                            _noDataValue = CInt(noDataRaw)
                            _hasNoData = True
                            noData = _noDataValue
                            Return True
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Errors go to the layer's ErrorMessage property, and the GDALRaster is disposed once the
    ''' shared overload returns.
    ''' </summary>
    Public Function Rasterize(raster As RasterM, ByRef values() As Integer, ByRef validRegion As Geospatial.Rasters.PixelRange) As Boolean
        Try
            If Not IO.File.Exists(SourceFilename) Then
                ErrorMessage = "Unable to find file:'" & SourceFilename & "'"
                Return False
            End If
            Using gdr As New GDALRaster(SourceFilename)
                Return Rasterize(gdr, raster, values, validRegion)
            End Using
        Catch Ex As Exception
            ' The exception message is appended directly after the quoted file name, with no
            ' separator.
            ErrorMessage = "Error getting data from file: " & SourceFilename.InSingleQuotes() & Ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Works from a GDALRaster that is already open and is owned and disposed by the caller; on an
    ''' exception the message is written to errorMessage.
    ''' </summary>
    Public Shared Function Rasterize(gdr As GDALRaster, raster As RasterM, ByRef values() As Integer, ByRef validRegion As Geospatial.Rasters.PixelRange, Optional ByRef errorMessage As String = "") As Boolean
        Try
            Dim proj = SharedData.SRSProjection
            Dim boundary = Utilities.Converter.Convert(raster)
            Return False
        Catch ex As Exception
            errorMessage = "Error getting data from file: " & gdr.Filename.InSingleQuotes() & ex.Message
            Return False
        End Try
    End Function

End Class
