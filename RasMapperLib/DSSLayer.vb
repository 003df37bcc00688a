' Presents a DSS file as a layer with two child layers, one for rasters and one for time series,
' both built from SourceFilename and added to Nodes once by EnsureDataLoaded. The filename
' constructor builds them at once. The parameterless one leaves them Nothing until XML loading
' calls EnsureDataLoaded, and child XML is then applied to those existing nodes.
Imports Garnemex.Dss
Imports System.Xml
Imports RasMapperLib.Utilities
Imports System.IO
Public Class DSSLayer : Inherits Layer
    ''' <summary>
    ''' Guards EnsureDataLoaded so that repeated calls from the constructor and both XML hooks add
    ''' the children to Nodes only once.
    ''' </summary>
    Private _hasLoaded As Boolean = False
    Public Shared TimeSeriesRecordTypes As Garnemex.Dss.RecordType() = {RecordType.TimeSeries, RecordType.RegularTimeSeries}
    Public Shared PairedDataRecordTypes As Garnemex.Dss.RecordType() = {RecordType.PairedData}
    Public Shared GridRecordTypes As Garnemex.Dss.RecordType() = {RecordType.Grid}
    Public RasterLayer As DSSRasterLayer
    Public PointLayer As DSSPointLayer

    Public Sub New()

    End Sub

    Public Sub New(srcFilename As String)
        MyBase.New(System.IO.Path.GetFileNameWithoutExtension(srcFilename), srcFilename)
        EnsureDataLoaded()
    End Sub

    Private Sub EnsureDataLoaded()
        If _hasLoaded = False Then
            RasterLayer = New DSSRasterLayer("Rasters", SourceFilename)
            PointLayer = New DSSPointLayer("Time Series", SourceFilename)

            Nodes.Add(RasterLayer)
            Nodes.Add(PointLayer)

            _hasLoaded = True
        End If
    End Sub

    Protected Overrides Sub XMLLoadMetadata(xmlNode As XmlElement)
        MyBase.XMLLoadMetadata(xmlNode)
        ' Runs after the base metadata load, so the children are built with whatever
        ' SourceFilename the base holds at that point.
        EnsureDataLoaded()
    End Sub

    Protected Overrides Function XMLLoadChild(xmlEl As XmlElement) As Boolean

        EnsureDataLoaded()
        ' Every child element is handed to the two pre-built nodes instead of creating new layers,
        ' and True is returned in all cases.
        LoadXmlIntoExistingNodes(xmlEl, False)

        Return True
    End Function

End Class
