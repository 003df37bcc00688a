' Reads the metadata attributes of 2D flow-area result datasets in an HDF5 results file and turns
' each qualifying dataset into a Generic2DMapParameters record. The discovery functions build the
' path of an output block's 2D flow area and list its datasets. They screen each dataset with
' IsValid and hand it to Parse, which reads the attributes and maps the Location, Coverage and
' Orientation strings to enum values through the three Parse* helpers. AvailableGenericDatasets
' then buckets the parsed records by Group, so datasets that share a group come out together.
Imports H5Assist.VB
Imports RasMapperLib.Utilities
Imports System.Runtime.CompilerServices
Imports Utility.Extensions
Namespace Mapping
Public Class Generic2DMapParameters

  ''' <summary>
  ''' Attribute names looked up on each dataset; IsValid and Parse read attributes by these exact
  ''' strings.
  ''' </summary>
  Public Const sGroup As String = "Group"
  Public Const sName As String = "Name"
  Public Const sUnits As String = "Units"
  Public Const sLocation As String = "Location"
  Public Const sCoverage As String = "Coverage"
  Public Const sOrientation As String = "Orientation"
  Public Const sCanPlot As String = "Can Plot"
  Public Const sIndex As String = "Index"
  Public Const sMax As String = "Maximum Value of Data Set"
  Public Const sMin As String = "Minimum Value of Data Set"
  Public Const sCanInterpolate As String = "Can Interpolate"

  Public Group As String
  ''' <summary>
  ''' True only when the dataset carried a non-blank Group attribute; otherwise Parse fills Group
  ''' with the dataset's own name.
  ''' </summary>
  Public HasGroup As Boolean
  Public Name As String
  Public Units As String
  Public Location As Mapping.Location
  Public Coverage As Mapping.Coverage
  Public Orientation As Mapping.Orientation
  Public CanPlot As Boolean
  Public Index As Integer
  ''' <summary>
  ''' Set whenever both the min and max attributes exist, even if reading either one fails and
  ''' leaves its value at 0.
  ''' </summary>
  Public HasMinMax As Boolean
  Public Max As Single
  Public Min As Single
  Public CanInterpolate As Boolean
  ''' <summary>
  ''' Holds only the last path segment of the dataset, not the full path.
  ''' </summary>
  Public HDFDataset As String

  Public Sub New()

  End Sub

  Public Sub New(copy As Generic2DMapParameters)
    Group = copy.Group
    HasGroup = copy.HasGroup
    Name = copy.Name
    Units = copy.Units
    Location = copy.Location
    Coverage = copy.Coverage
    Orientation = copy.Orientation
    CanPlot = copy.CanPlot
    Index = copy.Index
    HasMinMax = copy.HasMinMax
    Max = copy.Max
    Min = copy.Min
    CanInterpolate = copy.CanInterpolate
    HDFDataset = copy.HDFDataset
  End Sub


  Public Shared Function AvailableGenericDatasets(hr As H5Reader, d2FlowAreaName As String) As Dictionary(Of String, List(Of Generic2DMapParameters))
    ' Shortcut fixed to the "Base Output" output block.
    Return AvailableGenericDatasets(hr, "Base Output", d2FlowAreaName)
  End Function

  Public Shared Function HasGenericDatasets(hr As H5Reader, outputBlockName As String, d2FlowAreaName As String) As Boolean
    Dim fullBlockname As String = $"Results/Unsteady/Output/Output Blocks/{outputBlockName}/Unsteady Time Series/2D Flow Areas/{d2FlowAreaName}"
    ' A missing flow-area group yields False before any dataset names are listed.
    If Not hr.ExistsAsGroup(fullBlockname) Then
      Return False
    End If
    Dim names = hr.GetDatasetNames(fullBlockname)
    For Each name As String In names
      Dim fullPath = fullBlockname & "/" & name
      ' Stops at the first dataset that has the three required attributes; Parse is not run, so a
      ' dataset whose attribute values would fail parsing still counts.
      If IsValid(hr, fullPath) Then
        Return True
      End If
    Next
    Return False
  End Function

  Public Shared Function AvailableGenericDatasets(hr As H5Reader, outputBlockName As String, d2FlowAreaName As String) As Dictionary(Of String, List(Of Generic2DMapParameters))
    Dim fullBlockname As String = $"Results/Unsteady/Output/Output Blocks/{outputBlockName}/Unsteady Time Series/2D Flow Areas/{d2FlowAreaName}"
    Dim results As New Dictionary(Of String, List(Of Generic2DMapParameters))
    Dim names = hr.GetDatasetNames(fullBlockname)
    For Each name As String In names
      Dim fullPath = fullBlockname & "/" & name
      If IsValid(hr, fullPath) Then
        Dim p As Generic2DMapParameters = Nothing
        ' Datasets with unrecognized Location, Coverage or Orientation values are skipped
        ' silently.
        If Not Parse(hr, fullPath, p) Then Continue For
        ' The key is Group, which Parse sets to the dataset name when there is no Group attribute;
        ' e.g. an ungrouped "Depth" dataset lands alone under key "Depth".
        If Not results.ContainsKey(p.Group) Then
          results(p.Group) = New List(Of Generic2DMapParameters)
        End If
        results(p.Group).Add(p)
      End If
    Next
    Return results
  End Function

  Public Shared Function Generic2DParametersFromDataSet(hr As H5Reader, outputBlockname As String, d2FlowAreaName As String, dataset As String) As Generic2DMapParameters
    Dim fullBlockname As String = $"Results/Unsteady/Output/Output Blocks/{outputBlockname}/Unsteady Time Series/2D Flow Areas/{d2FlowAreaName}"
    Dim results As New Dictionary(Of String, List(Of Generic2DMapParameters))
    Dim names = hr.GetDatasetNames(fullBlockname)
    For Each name As String In names
      Dim fullPath = fullBlockname & "/" & name
      ' Compares against the bare dataset name, not a full path; the first match returns, and
      ' Nothing is returned when no name matches.
      If name = dataset AndAlso IsValid(hr, fullPath) Then
        Dim p As Generic2DMapParameters = Nothing
        Parse(hr, fullPath, p)

        Return p
      End If
    Next
    Return Nothing
  End Function

  ''' <summary>
  ''' Only checks that the attributes exist; their values are checked later in Parse.
  ''' </summary>
  Private Shared Function IsValid(hr As H5Reader, fullDset As String) As Boolean
    ' Only requirement is that the dataset has Location, Coverage, and Orientation attributes.
    Return hr.ExistsAsAttribute(fullDset, sLocation) AndAlso hr.ExistsAsAttribute(fullDset, sCoverage) AndAlso hr.ExistsAsAttribute(fullDset, sOrientation)
  End Function

  Public Shared Function Parse(hr As H5Reader, datasetFullPath As String, ByRef mapParams As Generic2DMapParameters) As Boolean
    ' mapParams keeps its incoming value when the dataset does not exist; past this point it is
    ' replaced even if a later check returns False.
    If Not hr.ExistsAsDataset(datasetFullPath) Then Return False
    mapParams = New Generic2DMapParameters
    Dim location As String = hr.TryReadStringAttributeScalar(datasetFullPath, sLocation, "")
    Dim coverage As String = hr.TryReadStringAttributeScalar(datasetFullPath, sCoverage, "")
    Dim orientation As String = hr.TryReadStringAttributeScalar(datasetFullPath, sOrientation, "")
    ' Missing text attributes read as "" and are trimmed, so whitespace-only values count as
    ' blank.
    mapParams.Group = hr.TryReadStringAttributeScalar(datasetFullPath, sGroup, "").Trim
    mapParams.Name = hr.TryReadStringAttributeScalar(datasetFullPath, sName, "").Trim
    mapParams.Units = hr.TryReadStringAttributeScalar(datasetFullPath, sUnits, "").Trim

    ' An integer-valued index -- then we don't need names?
    Dim index As Integer = 0
    ' Index stays 0 when the attribute is absent or cannot be read as an integer.
    If hr.TryReadAttributeScalar(datasetFullPath, sIndex, index) Then
      mapParams.Index = index
    End If

    If hr.ExistsAsAttribute(datasetFullPath, sMax) AndAlso hr.ExistsAsAttribute(datasetFullPath, sMin) Then
      Dim max As Single = 0
      If hr.TryReadAttributeScalar(datasetFullPath, sMax, max) Then
        mapParams.Max = max
      End If
      Dim min As Single = 0
      If hr.TryReadAttributeScalar(datasetFullPath, sMin, min) Then
        mapParams.Min = min
      End If
      mapParams.HasMinMax = True
    Else
      mapParams.HasMinMax = False
    End If

    ' CanInterpolate defaults to True unless the attribute parses as a Boolean; e.g. "False" gives
    ' False, while "no" or a missing attribute gives True.
    If hr.ExistsAsAttribute(datasetFullPath, sCanInterpolate) Then
      Dim caninterp As String = hr.TryReadStringAttributeScalar(datasetFullPath, sCanInterpolate, "")
      Dim cip As Boolean = True
      If Boolean.TryParse(caninterp, cip) Then
        mapParams.CanInterpolate = cip
      Else
        mapParams.CanInterpolate = True
      End If
    Else
      mapParams.CanInterpolate = True
    End If

    ' e.g. ".../2D Flow Areas/Area 1/Depth" gives "Depth".
    mapParams.HDFDataset = datasetFullPath.Split("/"c, StringSplitOptions.None).Last
    If String.IsNullOrWhiteSpace(mapParams.Group) Then
      mapParams.Group = mapParams.HDFDataset
    Else
      mapParams.HasGroup = True
    End If

    ' Returns False at the first enum that comes back Unknown; CanPlot is filled only after all
    ' three pass, so a rejected record keeps CanPlot False.
    mapParams.Location = ParseLocation(location)
    If mapParams.Location = Mapping.Location.Unknown Then Return False
    mapParams.Coverage = ParseCoverage(coverage)
    If mapParams.Coverage = Mapping.Coverage.Unknown Then Return False
    mapParams.Orientation = ParseOrientation(orientation)
    If mapParams.Orientation = Mapping.Orientation.Unknown Then Return False


    ' Same rule as CanInterpolate: True unless the attribute parses as a Boolean.
    If hr.ExistsAsAttribute(datasetFullPath, sCanPlot) Then
      Dim canPlot As String = hr.TryReadStringAttributeScalar(datasetFullPath, sCanPlot, "")
      Dim cplot As Boolean = True
      If Boolean.TryParse(canPlot, cplot) Then
        mapParams.CanPlot = cplot
      Else
        mapParams.CanPlot = True
      End If
    Else
      mapParams.CanPlot = True
    End If


    Return True
  End Function


  Public Shared Function Parse(hr As H5Reader, d2FlowAreaName As String, dsetName As String, ByRef mapParams As Generic2DMapParameters) As Boolean
    ' Always targets the "Base Output" block.
    Dim datasetFullPath As String = $"Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/2D Flow Areas//{d2FlowAreaName}/{dsetName}"
    Return Parse(hr, datasetFullPath, mapParams)
  End Function

  Public Shared Function ParseLocation(str As String) As Mapping.Location
    ' Singular and plural spellings map to the same value; anything else, including "", gives
    ' Unknown, which makes Parse reject the dataset.
    If str.RoughlyEquals("cell") OrElse str.RoughlyEquals("cells") Then
      Return Mapping.Location.Cell
    ElseIf str.RoughlyEquals("face") OrElse str.RoughlyEquals("faces") Then
      Return Mapping.Location.Face
    ElseIf str.RoughlyEquals("subcell") OrElse str.RoughlyEquals("subcells") Then
      Return Mapping.Location.SubCell
    ElseIf str.RoughlyEquals("subface") OrElse str.RoughlyEquals("subfaces") Then
      Return Mapping.Location.SubFace
    End If
    Return Mapping.Location.Unknown
  End Function

  Public Shared Function ParseCoverage(str As String) As Mapping.Coverage
    ' Unrecognized text gives Unknown, which Parse treats as a failure.
    If str.RoughlyEquals("average") Then
      Return Mapping.Coverage.Average
    ElseIf str.RoughlyEquals("wet") Then
      Return Mapping.Coverage.Wet
    ElseIf str.RoughlyEquals("dry") Then
      Return Mapping.Coverage.Dry
    End If
    Return Mapping.Coverage.Unknown
  End Function

  Public Shared Function ParseOrientation(str As String) As Mapping.Orientation
    If str.RoughlyEquals("scalar") Then
      Return Mapping.Orientation.Scalar
    ElseIf str.RoughlyEquals("normal") Then
      Return Mapping.Orientation.Normal
    End If
    Return Mapping.Orientation.Unknown
  End Function

End Class

End Namespace
