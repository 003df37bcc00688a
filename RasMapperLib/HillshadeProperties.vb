' Holds one immutable set of hillshade display settings (on/off, azimuth, zenith, Z factor) and
' moves it to and from XML through both the XmlDocument and LINQ to XML APIs. It follows the same
' save, compare and load pattern as ContourProperties, but its DefaultHillshade is on. With no
' HillShade child, loading gives DefaultHillshade. A present element without an On attribute,
' however, loads as off, so the default and a sparse element disagree.
Imports RasMapperLib.Utilities
Imports System.ComponentModel
Imports System.Linq
Imports System.Xml
Public Structure HillshadeProperties
    Private Const HillshadeTag As String = "HillShade"
    Private Const OnTag As String = "On"
    Private Const AzimuthTag As String = "Azimuth"
    Private Const ZenithTag As String = "Zenith"
    Private Const ZFactorTag As String = "ZFactor"

    Public ReadOnly PlotHillshade As Boolean
    Public ReadOnly Azimuth As Single
    Public ReadOnly Zenith As Single
    Public ReadOnly ZFactor As Single


    ''' <summary>
    ''' These use constants declared further down, which works because Const values are fixed at
    ''' compile time and do not depend on initializer order. The literal 3.0F equals ZfactorDefault.
    ''' </summary>
    Public Shared ReadOnly DefaultHillshadeOn As New HillshadeProperties(True, AzimuthDefault, ZenithDefault, 3.0F)
    Public Shared ReadOnly DefaultHillshadeOff As New HillshadeProperties(False, AzimuthDefault, ZenithDefault, 3.0F)

    ''' <summary>
    ''' Must stay below DefaultHillshadeOn because shared initializers run in textual order. Placed
    ''' above it, this would copy an all-default structure that is off with zero angles.
    ''' </summary>
    Public Shared ReadOnly DefaultHillshade As HillshadeProperties = DefaultHillshadeOn

    Public Const AzimuthDefault As Single = 315
    Public Const ZenithDefault As Single = 45
    Public Const ZfactorDefault As Single = 3.0F

    Public Sub New(plotHillshade As Boolean, azimuth As Single, zenith As Single, zFactor As Single)

        Me.PlotHillshade = plotHillshade
        Me.Azimuth = azimuth
        Me.Zenith = zenith
        Me.ZFactor = zFactor

    End Sub

    ''' <summary>
    ''' All three Single fields are compared exactly, so a zenith of 45 and one of 45.0001 count as
    ''' different.
    ''' </summary>
    Public Function Matches(hsOther As HillshadeProperties) As Boolean

        If Me.PlotHillshade <> hsOther.PlotHillshade Then Return False
        If Me.Azimuth <> hsOther.Azimuth Then Return False
        If Me.Zenith <> hsOther.Zenith Then Return False
        If Me.ZFactor <> hsOther.ZFactor Then Return False

        Return True
    End Function

    ''' <summary>
    ''' True only for on, azimuth 315, zenith 45 and Z factor 3.
    ''' </summary>
    Public Function MatchesDefault() As Boolean
        Return Me.Matches(DefaultHillshade)
    End Function

    Public Function XMLSave(doc As XmlDocument) As XmlElement

        Dim hillshadeEl = doc.CreateElement(HillshadeTag)

        ' "True" and invariant numbers here. The XElement overload writes "true" and
        ' invariant numbers for the same value.
        hillshadeEl.SetAttribute(OnTag, PlotHillshade.ToString)
        hillshadeEl.SetAttribute(AzimuthTag, Azimuth.ToString(System.Globalization.CultureInfo.InvariantCulture))
        hillshadeEl.SetAttribute(ZenithTag, Zenith.ToString(System.Globalization.CultureInfo.InvariantCulture))
        hillshadeEl.SetAttribute(ZFactorTag, ZFactor.ToString(System.Globalization.CultureInfo.InvariantCulture))

        Return hillshadeEl

    End Function

    ''' <summary>
    ''' Returns Nothing when nothing differs from base, so callers must test before appending.
    ''' XMLLoad(parentNode, base) then restores base when the element was left out.
    ''' </summary>
    Public Function XMLSaveIfDifferent(doc As XmlDocument, base As HillshadeProperties) As XmlElement

        If Me.Matches(base) Then Return Nothing

        Return Me.XMLSave(doc)

    End Function

    ''' <summary>
    ''' Returns a detached element, with attribute values formatted by LINQ to XML rather than by
    ''' ToString.
    ''' </summary>
    Public Function XMLSave() As XElement
        Dim hillshadeEl = New XElement(HillshadeTag)
        hillshadeEl.SetAttributeValue(OnTag, PlotHillshade)
        hillshadeEl.SetAttributeValue(AzimuthTag, Azimuth)
        hillshadeEl.SetAttributeValue(ZenithTag, Zenith)
        hillshadeEl.SetAttributeValue(ZFactorTag, ZFactor)
        Return hillshadeEl
    End Function

    ''' <summary>
    ''' Only the first HillShade child is read, and none gives DefaultHillshade, which is on.
    ''' </summary>
    Public Shared Function XMLLoad(parentElement As XElement) As HillshadeProperties
        Return XMLLoadInternal(parentElement.Element(HillshadeTag))
    End Function

    ''' <summary>
    ''' Gives one result per HillShade child in document order, and an empty list when there are
    ''' none.
    ''' </summary>
    Public Shared Function XMLLoadMultiple(parentElement As XElement) As List(Of HillshadeProperties)
        Dim nodes = parentElement.Elements(HillshadeTag)
        Return nodes.Select(Function(node As XElement) XMLLoadInternal(node)).ToList()
    End Function

    ''' <summary>
    ''' Any exception while reading falls to the final return, replacing every field with
    ''' DefaultHillshade, not only the bad one.
    ''' </summary>
    Private Shared Function XMLLoadInternal(node As XElement) As HillshadeProperties
        If node Is Nothing Then
            Return DefaultHillshade
        End If
        Try
            ' The fallback here is False even though DefaultHillshade is on, so <HillShade
            ' Azimuth="300"/> loads as off with azimuth 300.
            Dim onValue = node.GetAttribute(OnTag, False)
            Dim azimuthValue = node.GetAttribute(AzimuthTag, AzimuthDefault)
            Dim zenithValue = node.GetAttribute(ZenithTag, ZenithDefault)
            Dim zFactorValue = node.GetAttribute(ZFactorTag, 3.0F)

            Return New HillshadeProperties(onValue, azimuthValue, zenithValue, zFactorValue)

        Catch ex As Exception

        End Try

        Return DefaultHillshade

    End Function

    ''' <summary>
    ''' There is no try block here, so an exception from the attribute helpers reaches the caller.
    ''' The missing-attribute defaults match the XElement path, including On falling back to False.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As XmlNode) As HillshadeProperties

        Dim hillNode As XmlNode = parentNode.SelectSingleNode(HillshadeTag)
        If hillNode Is Nothing Then Return DefaultHillshade

        Dim onValue As Boolean = BooleanAttribute(hillNode, OnTag, False)
        Dim azimuthValue As Single = SingleAttribute(hillNode, AzimuthTag, AzimuthDefault)
        Dim zenithValue As Single = SingleAttribute(hillNode, ZenithTag, ZenithDefault)
        Dim zFactorValue As Single = SingleAttribute(hillNode, ZFactorTag, 3.0F)

        Return New HillshadeProperties(onValue, azimuthValue, zenithValue, zFactorValue)

    End Function

    ''' <summary>
    ''' base applies only when the element is absent. A present element with missing attributes
    ''' takes the fixed defaults, not base's values.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As XmlNode, base As HillshadeProperties) As HillshadeProperties
        If parentNode.SelectSingleNode(HillshadeTag) Is Nothing Then Return base

        Return XMLLoad(parentNode)

    End Function

End Structure
