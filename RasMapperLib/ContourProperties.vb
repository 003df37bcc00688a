' Holds one immutable set of contour display settings (on/off, interval, packed ARGB color) and
' moves it to and from XML through both the XmlDocument and the LINQ to XML APIs. Settings are
' compared field by field. XMLSaveIfDifferent works with XMLLoad(parentNode, base): only settings
' that differ from a base are written, and an absent element restores that base. Every load path
' returns DefaultContour, which is off, when no Contour child exists, and the XElement path also
' returns it when reading throws.
Imports RasMapperLib.Utilities
Imports System.ComponentModel
Imports System.Linq
Imports System.Xml
Public Structure ContourProperties
    Private Const ContourTag As String = "Contour"
    Private Const OnTag As String = "On"
    Private Const IntervalTag As String = "Interval"
    Private Const ColorARGBTag As String = "Color"

    Public Const IntervalDefault As Single = 5.0

    ''' <summary>
    ''' Rebuilt from ColorARGB on every read, so the integer field is the only stored form of the
    ''' color.
    ''' </summary>
    Public ReadOnly Property Color() As Color
        Get
            Return RasMapperLib.Color.FromArgb(ColorARGB)
        End Get
    End Property

    ''' <summary>
    ''' As a signed Int32 this is hex FF000000, which is alpha byte 255 with red, green and blue
    ''' bytes 0.
    ''' </summary>
    Public Const ColorARGBDefault As Integer = -16777216 ' Black

    Public ReadOnly PlotContours As Boolean
    Public ReadOnly Interval As Single
    Public ReadOnly ColorARGB As Integer

    Public Shared ReadOnly DefaultContourOn As New ContourProperties(True, IntervalDefault, ColorARGBDefault)
    Public Shared ReadOnly DefaultContourOff As New ContourProperties(False, IntervalDefault, ColorARGBDefault)

    ''' <summary>
    ''' Shared initializers run in textual order, so this must stay below DefaultContourOff. Placed
    ''' above it, it would copy an all-default structure (False, 0, 0).
    ''' </summary>
    Public Shared ReadOnly DefaultContour As ContourProperties = DefaultContourOff

    Public Sub New(plotContours As Boolean, interval As Single, colorARGB As Integer)

        Me.PlotContours = plotContours
        Me.Interval = interval
        Me.ColorARGB = colorARGB
    End Sub

    ''' <summary>
    ''' Single values are compared exactly, so an interval of 5 and one of 5.0000001 count as
    ''' different, and a loaded value matches a base only if it parses back to the identical number.
    ''' </summary>
    Public Function Matches(contourOther As ContourProperties) As Boolean
        If Me.PlotContours <> contourOther.PlotContours Then Return False
        If Me.Interval <> contourOther.Interval Then Return False
        If Me.ColorARGB <> contourOther.ColorARGB Then Return False

        Return True

    End Function

    ''' <summary>
    ''' DefaultContour is off, so contours switched on with the default interval and color still
    ''' return False.
    ''' </summary>
    Public Function MatchesDefault() As Boolean
        Return Matches(ContourProperties.DefaultContour)
    End Function
    ''' <summary>
    ''' The element is created by doc but not attached, so the caller must append it where it
    ''' belongs.
    ''' </summary>
    Public Function XMLSave(doc As XmlDocument) As XmlElement

        Dim contourEl = doc.CreateElement(ContourTag)

        ' Boolean ToString gives "True", unlike the XElement overload below; the interval is
        ' written culture-invariant.
        contourEl.SetAttribute(OnTag, PlotContours.ToString)
        contourEl.SetAttribute(IntervalTag, Interval.ToString(System.Globalization.CultureInfo.InvariantCulture))
        contourEl.SetAttribute(ColorARGBTag, ColorARGB.ToString)

        Return contourEl
    End Function

    Public Function XMLSave() As XElement

        Dim contourEl = New XElement(ContourTag)
        contourEl.SetAttributeValue(OnTag, PlotContours)
        contourEl.SetAttributeValue(IntervalTag, Interval)
        contourEl.SetAttributeValue(ColorARGBTag, ColorARGB)

        Return contourEl
    End Function

    ''' <summary>
    ''' Returns Nothing when nothing differs from base, so callers must test for Nothing before
    ''' appending.
    ''' </summary>
    Public Function XMLSaveIfDifferent(doc As XmlDocument, base As ContourProperties) As XmlElement

        If Me.Matches(base) Then Return Nothing

        Return Me.XMLSave(doc)
    End Function

    ''' <summary>
    ''' Element returns only the first Contour child or Nothing, and Nothing becomes DefaultContour.
    ''' </summary>
    Public Shared Function XMLLoad(parentElement As XElement) As ContourProperties
        Return XMLLoadInternal(parentElement.Element(ContourTag))
    End Function

    ''' <summary>
    ''' Gives one result per Contour child in document order, and an empty list when there are no
    ''' such children.
    ''' </summary>
    Public Shared Function XMLLoadMultiple(parentElement As XElement) As List(Of ContourProperties)
        Dim nodes = parentElement.Elements(ContourTag)
        Return nodes.Select(Function(node As XElement) XMLLoadInternal(node)).ToList()
    End Function

    ''' <summary>
    ''' Any exception while reading lands at the final return, so one bad attribute resets all three
    ''' fields to DefaultContour, not only the bad one.
    ''' </summary>
    Private Shared Function XMLLoadInternal(node As XElement) As ContourProperties
        If node Is Nothing Then
            Return DefaultContour
        End If
        Try
            Dim onValue = node.GetAttribute(OnTag, False)
            Dim intervalValue = node.GetAttribute(IntervalTag, IntervalDefault)
            Dim colorValue = node.GetAttribute(ColorARGBTag, ContourProperties.ColorARGBDefault)

            Return New ContourProperties(onValue, intervalValue, colorValue)

        Catch ex As Exception

        End Try

        Return DefaultContour

    End Function

    ''' <summary>
    ''' SelectSingleNode with "Contour" picks the first direct child element of that name. There is
    ''' no try block here, so an exception from the attribute helpers reaches the caller.
    ''' </summary>
    Public Shared Function XMLLoad(xmlLayer As XmlNode) As ContourProperties

        Dim cNode As XmlNode = xmlLayer.SelectSingleNode(ContourTag)
        If cNode Is Nothing Then Return DefaultContour

        Dim onValue As Boolean = BooleanAttribute(cNode, OnTag, False)
        ' Missing attributes here give the same defaults the XElement path uses.
        Dim intervalValue As Single = SingleAttribute(cNode, IntervalTag, IntervalDefault)
        Dim colorValue As Integer = IntegerAttribute(cNode, ColorARGBTag, ContourProperties.ColorARGBDefault)

        Return New ContourProperties(onValue, intervalValue, colorValue)

    End Function

    ''' <summary>
    ''' base is used only when the Contour element is absent. When the element is present, missing
    ''' attributes take the fixed defaults, so with a base interval of 10, &lt;Contour
    ''' On="True"/&gt; loads interval 5.
    ''' </summary>
    Public Shared Function XMLLoad(parentNode As XmlNode, base As ContourProperties) As ContourProperties
        If parentNode.SelectSingleNode(ContourTag) Is Nothing Then Return base

        Return XMLLoad(parentNode)

    End Function
End Structure
