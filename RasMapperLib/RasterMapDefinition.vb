' Describes one raster map by a variable name, the short ID of the plan whose results feed it, a
' map type, a profile index and an animation behaviour. A definition round-trips through a "name =
' ID | type | index | behaviour" string and through RasterMap XML elements. Only the short ID is
' stored; the RASResults object is resolved from the running mapper on demand.
Imports System.Xml
Imports RasMapperLib.Mapping

Public Class RasterMapDefinition

    ''' <summary>
    ''' These strings are both the serialized and the displayed form of each behaviour, and
    ''' BehaviorType parses them back.
    ''' </summary>
    Public Const sDynamicBehavior As String = "Dynamic"
    Public Const sStaticBehavior As String = "Fixed Profile"
    Public Const sDynamicLagBehavior As String = "Dynamic with Offset"

    Public VariableName As String = ""
    Public MapType As MapTypes
    Public ProfileIndex As Integer
    Public MapBehavior As RasterMapBehavior
    Private _resultShortID As String
    Private _result As RASResults

    ''' <summary>
    ''' Resolves and caches the first result whose plan short ID matches. With no mapper or no match
    ''' it returns Nothing without caching, so a later call tries again.
    ''' </summary>
    Public ReadOnly Property Result As RASResults
        Get
            If _result Is Nothing Then
                Dim mapper As RASMapper = SharedData.RasMapper
                If mapper Is Nothing Then Return Nothing
                Dim results = mapper.ResultsGroup.FindAllResults()
                _result = results.FirstOrDefault(Function(res) res.PlanAttributes.PlanShortID = _resultShortID)
            End If
            Return _result
        End Get
    End Property

    Public ReadOnly Property ResultShortID As String
        Get
            Return _resultShortID
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(varName As String, result As RASResults, mt As MapTypes, pfIdx As Integer, b As RasterMapBehavior)
        MyBase.New()
        VariableName = varName
        _result = result
        _resultShortID = result.PlanAttributes.PlanShortID
        MapType = mt
        ProfileIndex = pfIdx
        MapBehavior = b
    End Sub

    Public Function GetRasterInfoForUser() As String
        ' Both this and Serialize read through Result, so the plan must resolve. This one shows
        ' the map type's display name and the profile name, while Serialize writes the XML name
        ' and numeric index that Deserialize reads back.
        Return VariableName & " = " & Result.PlanAttributes.PlanShortID & " | " & MapType.DefaultLayerName & " | " & Result.ProfileName(ProfileIndex) & " | " & BehaviorString()
    End Function

    Public Function Serialize() As String
        Return VariableName & " = " & Result.PlanAttributes.PlanShortID & " | " & MapType.XMLName & " | " & ProfileIndex.ToString() & " | " & BehaviorString()
    End Function

    ''' <summary>
    ''' The part after "=" is split on "|" into four fields: short ID, map type XML name, profile
    ''' index and behaviour. Integer.TryParse accepts surrounding spaces and leaves ProfileIndex at
    ''' 0 when the field is not a number.
    ''' </summary>
    Public Sub Deserialize(rmdInfo As String)
        ' sample rmdInfo: "xVariableName = Variable_Name | WSEL Max WS | 10 | Dynamic"
        Dim mainSplit = rmdInfo.Split("="c)
        Me.VariableName = Trim(mainSplit(0))
        Dim rmdInfo2 = mainSplit(1).Split("|"c)
        _resultShortID = Trim(rmdInfo2(0))
        MapType = MapTypes.LoadFromXMLName(Trim(rmdInfo2(1)))
        Integer.TryParse(rmdInfo2(2), ProfileIndex)
        MapBehavior = BehaviorType(Trim(rmdInfo2(3)))
    End Sub

    Public Function TryGetPlan(plan As String) As String
        Return Result.PlanAttributes.PlanShortID
    End Function

    Public Function BehaviorString() As String
        Return BehaviorString(MapBehavior)
    End Function

    ''' <summary>
    ''' Other and any unlisted value give an empty string, which BehaviorType maps back to Other.
    ''' </summary>
    Public Shared Function BehaviorString(rmb As RasterMapBehavior) As String
        Select Case rmb
            Case RasterMapBehavior.Dynamic
                Return sDynamicBehavior
            Case RasterMapBehavior.Fixed
                Return sStaticBehavior
            Case RasterMapBehavior.DynamicLag
                Return sDynamicLagBehavior
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Matching is exact and case-sensitive against the three constants.
    ''' </summary>
    Public Shared Function BehaviorType(behaviorStr As String) As RasterMapBehavior
        If String.IsNullOrEmpty(behaviorStr) Then Return RasterMapBehavior.Other
        If behaviorStr = sDynamicBehavior Then
            Return RasterMapBehavior.Dynamic
        ElseIf behaviorStr = sStaticBehavior Then
            Return RasterMapBehavior.Fixed
        ElseIf behaviorStr = sDynamicLagBehavior Then
            Return RasterMapBehavior.DynamicLag
        Else
            Return RasterMapBehavior.Other
        End If
    End Function

    ''' <summary>
    ''' Appends one RasterMap element per call and writes the stored short ID, so saving does not
    ''' need the result to resolve.
    ''' </summary>
    Public Sub XMLSave(doc As XmlDocument, xmlLayer As XmlElement)
        Dim xmlElevMap = doc.CreateElement("RasterMap")
        xmlLayer.AppendChild(xmlElevMap)

        xmlElevMap.SetAttribute("Result", _resultShortID)
        xmlElevMap.SetAttribute("MapType", MapType.XMLName)
        xmlElevMap.SetAttribute("AnimationBehavior", BehaviorString(MapBehavior))
        xmlElevMap.SetAttribute("ProfileIndex", ProfileIndex.ToString())
    End Sub

    Public Sub XMLLoad(xmlLayer As XmlElement)
        If xmlLayer Is Nothing Then Exit Sub
        _resultShortID = Utilities.XML.StringAttribute(xmlLayer, "Result", "")
        MapType = MapTypes.LoadFromXMLName(Utilities.XML.StringAttribute(xmlLayer, "MapType", ""))
        MapBehavior = BehaviorType(Utilities.XML.StringAttribute(xmlLayer, "AnimationBehavior", ""))
        ' A missing ProfileIndex attribute leaves Integer.MinValue, and a missing or unknown
        ' AnimationBehavior gives Other.
        ProfileIndex = Utilities.XML.IntegerAttribute(xmlLayer, "ProfileIndex", Integer.MinValue)
    End Sub

    Public Shared Sub XMLSaveAll(rmdList As List(Of RasterMapDefinition), doc As XmlDocument, xmlLayer As XmlElement)
        For Each rmd In rmdList
            rmd.XMLSave(doc, xmlLayer)
        Next
    End Sub

    ''' <summary>
    ''' "RasterMap" selects only direct child elements of xmlLayer, and each is loaded into a new
    ''' definition in document order.
    ''' </summary>
    Public Shared Function XMLLoadAll(xmlLayer As XmlElement) As List(Of RasterMapDefinition)
        Dim nodes = xmlLayer.SelectNodes("RasterMap")
        Dim L = New List(Of RasterMapDefinition)
        For Each rmdNode In nodes
            Dim rmd = New RasterMapDefinition()
            rmd.XMLLoad(rmdNode)
            L.Add(rmd)
        Next
        Return L
    End Function

End Class
