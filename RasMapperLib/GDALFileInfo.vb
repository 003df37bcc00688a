' Runs the GDAL command-line info tools on a file and classifies it from their text output. The
' constructor does all the work: vector extensions go to ogrinfo and are never marked valid
' rasters, while other files go to gdalinfo. Its error stream decides validity, and its first band
' line decides the raster kind. The output is kept as lines for FindLine and FindLineIndex, and
' the Is methods read the kind fixed at construction.
Imports Geospatial.GDALAssist
Imports System.IO
Public Class GDALFileInfo

    Private Enum RasterType
        None
        Interpolated
        DiscreteByte
        Image
        Unknown
    End Enum

    Private _filename As String
    Private _lines() As String
    Private _stdOut As String = ""
    Private _stdErr As String = ""
    Private _rasterType As RasterType
    Private _IsValidRaster As Boolean = False

    Public BandCount As Integer

    Public Sub New(filename As String)
        _filename = filename
        Dim Extension As String = Path.GetExtension(filename).ToLower
        If Extension = ".shp" OrElse Extension = ".gml" OrElse Extension = ".kml" Then
            Geospatial.GDALAssist.Executables.OgrInfo(" -al -so """ & filename & """", _stdOut, _stdErr)
            _IsValidRaster = False
        Else
            Geospatial.GDALAssist.Executables.GdalInfo("""" & filename & """", _stdOut, _stdErr)
            Dim s = _stdErr.ToLower
            ' Validity rests on text alone: empty error output, a message containing "no errors",
            ' or one without the word "error" all count as valid.
            If s = "" OrElse s.Contains("no errors") OrElse Not s.Contains("error") Then _IsValidRaster = True
        End If
        ' Splitting on carriage return alone leaves any line feed at the start of the next line;
        ' searches use Contains, so matches are unaffected.
        _lines = _stdOut.Split(Chr(13))
        ' Invalid files return here, leaving BandCount at 0 and skipping the GDALRaster open
        ' below.
        If Not _IsValidRaster Then
            _rasterType = RasterType.None
            Exit Sub
        End If
        Dim BandOneLine = FindLine("Band 1 Block=")
        If BandOneLine = "" Then
            _rasterType = RasterType.None
        ElseIf BandOneLine.Contains("Type=Float32") OrElse BandOneLine.Contains("Type=Int16") OrElse
                BandOneLine.Contains("Type=Int32") OrElse BandOneLine.Contains("Type=Float64") Then
            _rasterType = RasterType.Interpolated
        ElseIf BandOneLine.Contains("Type=Byte") Then
            ' A byte raster with a third band is classed Image; one or two byte bands are
            ' DiscreteByte.
            If FindLine("Band 3 Block=") = "" Then
                _rasterType = RasterType.DiscreteByte
            Else
                _rasterType = RasterType.Image
            End If
        Else
            _rasterType = RasterType.Unknown
        End If
        Using rastObj As New GDALRaster(filename)
            BandCount = rastObj.GetBandCount
        End Using
    End Sub

    Public ReadOnly Property IsValidRaster As Boolean
        Get
            Return _IsValidRaster
        End Get
    End Property

    ''' <summary>
    ''' A linear search that returns the first line holding key as a substring, or -1 when none
    ''' does; FindLine turns -1 into an empty string.
    ''' </summary>
    Public Function FindLineIndex(key As String) As Integer
        For i = 0 To _lines.Count - 1
            If _lines(i).Contains(key) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Function FindLine(key As String) As String
        Dim lineIndex = FindLineIndex(key)
        If lineIndex > -1 Then
            Return _lines(lineIndex)
        End If
        Return ""
    End Function

    Public Function IsWMSLayer() As Boolean
        ' Only the first output line is checked for the service name.
        Return _lines(0).Contains("WMS/OGC Web Map Service")
    End Function

    Public Function IsImage() As Boolean
        Return _rasterType = RasterType.Image
    End Function

    Public Function IsDiscreteByte() As Boolean
        Return _rasterType = RasterType.DiscreteByte
    End Function

    Public Function IsInterpolated() As Boolean
        Return _rasterType = RasterType.Interpolated
    End Function

End Class
