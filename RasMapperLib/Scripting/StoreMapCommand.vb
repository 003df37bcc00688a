' Scripting command that writes a stored map of one map type from an identified results file, with
' an optional terrain override, profile and output base name. Execute resolves the results,
' chooses and checks the terrain, configures a RasResultsMap, and stores it inside a SetSRSHelper
' scope, recording success and the written filename. Shared factories build commands for common
' map types. XMLSaveTags and XMLLoadTags round-trip the settings as child elements, and
' ValidateArguments repeats the results lookup and checks for a profile.
Option Strict On
Imports Utility.Extensions

Namespace Scripting


    Public Class StoreMapCommand : Inherits Command

        ''' <summary>
        ''' The value returned by CommandName.
        ''' </summary>
        Private _CommandName As String = "StoreMap"

        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        ''' <summary>
        ''' MapType is an object reference: saving skips it when it is Nothing, and loading resolves
        ''' it from its XML name.
        ''' </summary>
        Public Property MapType As RasMapperLib.Mapping.MapTypes
        ''' <summary>
        ''' Passed to RASResults.TryIdentifyResultsFile by both Execute and ValidateArguments, and a
        ''' Nothing result makes each of them fail.
        ''' </summary>
        Public Property Result As String
        Public Property OutputBaseFilename As String
        ''' <summary>
        ''' When empty, Execute uses the results' own geometry terrain. Otherwise Execute builds a
        ''' TerrainLayer from this value.
        ''' </summary>
        Public Property Terrain As String

        Public Property ProfileName As String
        Public Property ArrivalStartProfile As String
        Public Property ArrivalEndProfile As String
        ''' <summary>
        ''' The default of None is also the value that XMLSaveTags leaves out.
        ''' </summary>
        Public Property TimeUnits As TimeUnits = TimeUnits.None

        ''' <summary>
        ''' Execute only ever sets these on success and does not clear them beforehand.
        ''' </summary>
        Public Property ComputeSuccessful As Boolean
        Public Property ActualOutputFilename As String

        Public Overrides Sub Execute(Optional prog As Utility.Progress.ProgressReporter = Nothing)

            ' The results are identified again here, whether or not ValidateArguments has already
            ' run.
            Dim results = RASResults.TryIdentifyResultsFile(Me.Result)
            If results Is Nothing Then
                Throw New Exception($"Result could not be identified {Result.InSingleQuotes()}")
            End If
            Dim terr As TerrainLayer
            If String.IsNullOrEmpty(Me.Terrain) Then
                terr = results.Geometry.Terrain
            Else
                terr = New TerrainLayer("Terrain", Me.Terrain)
                ' The override terrain is handed to the results' geometry through
                ' SetTerrainTemporary before the map is created from those results.
                results.Geometry.SetTerrainTemporary(terr)
            End If
            ' The terrain's source files are checked before any map object is built, so a missing
            ' file stops the command early.
            If terr.AllSourceFilesExist = False Then
                Throw New Exception($"Invalid terrain - required source files do not exist.")
            End If
            Dim map = New RasResultsMap(results, MapType)
            map.OutputMode = Mapping.OutputModes.StoredDefaultTerrain

            map.TrySetProfile(ProfileName)

            ' If OutputBaseFilename is empty, the map keeps its own output name.
            If Not String.IsNullOrEmpty(OutputBaseFilename) Then
                map.OverwriteOutputFilename = OutputBaseFilename
            End If
            ' Using disposes the helper even if StoreMap throws, and StoreMap runs entirely inside
            ' its scope.
            Using setter = New SetSRSHelper(terr, False)
                If map.StoreMap(prog, True) Then
                    ComputeSuccessful = True
                    ' The name is read from the map after storing, so it reflects the file
                    ' actually written rather than OutputBaseFilename.
                    ActualOutputFilename = map.SourceFilename
                End If
            End Using
        End Sub


        ''' <summary>
        ''' Depth and the four factories after it only fix the map type and forward to ProfileMap.
        ''' </summary>
        Public Shared Function Depth(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, RasMapperLib.Mapping.MapTypes.Depth, pfName, outputBaseFilename)
        End Function

        Public Shared Function Velocity(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, RasMapperLib.Mapping.MapTypes.Velocity, pfName, outputBaseFilename)
        End Function

        Public Shared Function DepthTimesVelocity(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, RasMapperLib.Mapping.MapTypes.DepthTimesVelocity, pfName, outputBaseFilename)
        End Function

        Public Shared Function DepthTimesVelocitySquared(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, RasMapperLib.Mapping.MapTypes.DepthTimesVelocitySquared, pfName, outputBaseFilename)
        End Function

        ''' <summary>
        ''' WSEL maps to MapTypes.Elevation.
        ''' </summary>
        Public Shared Function WSEL(resultFilename As String, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Return ProfileMap(resultFilename, RasMapperLib.Mapping.MapTypes.Elevation, pfName, outputBaseFilename)
        End Function

        ''' <summary>
        ''' Leaves Terrain empty, so Execute falls back to the results' terrain, and leaves
        ''' TimeUnits at None.
        ''' </summary>
        Public Shared Function ProfileMap(resultFilename As String, mapType As Mapping.MapTypes, pfName As String, Optional outputBaseFilename As String = Nothing) As StoreMapCommand
            Dim cmd = New StoreMapCommand() With {.MapType = mapType, .Result = resultFilename, .ProfileName = pfName, .OutputBaseFilename = outputBaseFilename}
            Return cmd
        End Function

        ''' <summary>
        ''' Writes one child element per set property. Empty strings and None are omitted, so
        ''' loading leaves those properties at their current values.
        ''' </summary>
        Protected Overrides Sub XMLSaveTags(ByVal ele As System.Xml.Linq.XElement)
            If Me.MapType IsNot Nothing Then
                ele.Add(New Xml.Linq.XElement("MapType", Me.MapType.XMLName))
            End If
            If Not String.IsNullOrEmpty(Me.Result) Then
                ele.Add(New Xml.Linq.XElement("Result", Me.Result))
            End If
            If Not String.IsNullOrEmpty(Me.Terrain) Then
                ele.Add(New Xml.Linq.XElement("Terrain", Me.Terrain))
            End If

            If Not String.IsNullOrEmpty(Me.OutputBaseFilename) Then
                ele.Add(New Xml.Linq.XElement("OutputBaseFilename", Me.OutputBaseFilename))
            End If

            If Not String.IsNullOrEmpty(ProfileName) Then
                ele.Add(New Xml.Linq.XElement("ProfileName", Me.ProfileName))
            End If
            If Not String.IsNullOrEmpty(ArrivalStartProfile) Then
                ele.Add(New Xml.Linq.XElement("ArrivalStartProfile", Me.ArrivalStartProfile))
            End If
            If Not String.IsNullOrEmpty(ArrivalEndProfile) Then
                ele.Add(New Xml.Linq.XElement("ArrivalEndProfile", Me.ArrivalEndProfile))
            End If
            If (Me.TimeUnits <> TimeUnits.None) Then
                ' TimeUnits is written as its enum name, which XMLLoadTags reads back with
                ' Enum.TryParse.
                ele.Add(New Xml.Linq.XElement("TimeUnits", Me.TimeUnits))
            End If
        End Sub

        ''' <summary>
        ''' Elements that are absent leave the matching properties unchanged.
        ''' </summary>
        Protected Overrides Sub XMLLoadTags(ele As Xml.Linq.XElement)
            Dim etmNm = ele.Element("MapType")
            If etmNm IsNot Nothing Then
                Me.MapType = Mapping.MapTypes.LoadFromXMLName(etmNm.Value)
            End If
            Dim etRes = ele.Element("Result")
            If etRes IsNot Nothing Then
                Me.Result = etRes.Value
            End If
            Dim etTerrain = ele.Element("Terrain")
            If etTerrain IsNot Nothing Then
                Me.Terrain = etTerrain.Value
            End If
            Dim etObfn = ele.Element("OutputBaseFilename")
            If etObfn IsNot Nothing Then
                Me.OutputBaseFilename = etObfn.Value
            End If
            Dim etPf = ele.Element("ProfileName")
            If etPf IsNot Nothing Then
                Me.ProfileName = etPf.Value
            End If
            Dim etArrStartPf = ele.Element("ArrivalStartProfile")
            If etArrStartPf IsNot Nothing Then
                Me.ArrivalStartProfile = etArrStartPf.Value
            End If

            Dim etArrEndPf = ele.Element("ArrivalEndProfile")
            If etArrEndPf IsNot Nothing Then
                Me.ArrivalEndProfile = etArrEndPf.Value
            End If

            Dim etTu = ele.Element("TimeUnits")
            If etTu IsNot Nothing Then
                ' If the text does not parse, TryParse still writes back the enum's default,
                ' because VB copies a ByRef property argument back after the call.
                [Enum].TryParse(etTu.Value, Me.TimeUnits)
            End If
        End Sub

        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As Utility.Progress.ProgressReporter = Nothing)
        End Sub

        ''' <summary>
        ''' Returns False on the first failed check, reporting through prog only when one is
        ''' supplied.
        ''' </summary>
        Public Overrides Function ValidateArguments(Optional prog As Utility.Progress.ProgressReporter = Nothing) As Boolean

            Dim results = RASResults.TryIdentifyResultsFile(Me.Result)
            If results Is Nothing Then
                prog?.ReportError($"No Result found from ResultIdentifier {Result.InSingleQuotes}")
                Return False
            End If
            ' A profile name is required only when the map type reports that it needs one.
            If Me.MapType.NeedsProfile Then
                If (String.IsNullOrEmpty(Me.ProfileName)) Then
                    prog?.ReportError("ProfileName was not provided.")
                    Return False
                End If
            End If
            Return True
        End Function
    End Class

    ''' <summary>
    ''' Groups arrival start and end names with time units, the same three values that
    ''' StoreMapCommand carries as properties.
    ''' </summary>
    Public Class ArrivalTimeParameters
        Public Property ArrivalStart As String
        Public Property ArrivalEnd As String
        Public Property TimeUnits As TimeUnits
    End Class

End Namespace
