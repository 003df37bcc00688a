' Presents a GDAL file with several subdatasets as a parent layer whose child nodes are one
' MultiBandInterpolatedLayer per subdataset. The filename constructor loads the children at once.
' EnsureDataLoaded builds them only once, and LoadData clears Nodes first so a reload never
' duplicates children.
Imports Geospatial.GDALAssist
Imports System.Xml



''' <summary>
''' Represents an File with potentially many datasets inside.  Not geared towards animation.
''' </summary>
Public Class MultiDatasetInterpolatedLayer
    Inherits Layer

    Private _subdatasets As List(Of MultiBandInterpolatedLayer)

    Public Sub New()
        MyBase.New("Complex Dataset")
    End Sub


    Public Sub New(lyrName As String, filename As String)
        MyBase.New(lyrName, filename)
        EnsureDataLoaded()
    End Sub


    Protected Overrides Sub XMLLoadMetadata(xmlNode As XmlElement)
        MyBase.XMLLoadMetadata(xmlNode)
    End Sub

    Protected Overrides Sub XMLLoadChildren(xmlEl As XmlElement)
        MyBase.XMLLoadChildren(xmlEl)
    End Sub

    Public Sub EnsureDataLoaded()
        If _subdatasets Is Nothing Then
            LoadData()
        End If
    End Sub

    Private Sub LoadData()
        _subdatasets = New List(Of MultiBandInterpolatedLayer)
        Nodes.Clear()

        If SourceFileExists Then
            Using gdr As New GDALRaster(SourceFilename)
                Dim subs = gdr.GetSubDatasets()
                For Each kvp In subs
                    ' The dictionary value becomes the child's layer name and the key its
                    ' subdataset, which the child constructor resolves to a GDAL open name.
                    Dim ly As New MultiBandInterpolatedLayer(kvp.Value, SourceFilename, kvp.Key)
                    _subdatasets.Add(ly)
                    Nodes.Add(ly)
                Next
            End Using
        End If
    End Sub


End Class
