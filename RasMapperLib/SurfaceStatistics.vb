' Holds fixed summary values for a surface (maximum, minimum, mean, standard deviation, area and
' quantile values) and round-trips them through XML. XMLSave writes each value as a named text
' child of a new SurfaceStatistics element. XMLLoad reads the same names back and passes them to
' the constructor. Values are set only in the constructor and are exposed read-only afterwards.
Option Explicit On
Option Strict On
Option Infer On

Imports Geospatial
Imports System.Xml

''' <summary>
''' Summary of surface statistics to expedite reporting repetitive calculations
''' </summary>
Public Class SurfaceStatistics

    ''' <summary>
    ''' The quantiles are copied into a private array, so later changes to the caller's array do not
    ''' show here. When quantiles is Nothing, a one-element array holding the minimum is stored, so
    ''' Quantiles never returns Nothing.
    ''' </summary>
    Public Sub New(maximum As Double, minimum As Double, mean As Double, standardDeviation As Double, area As Double, quantiles() As Double)
        _maximum = maximum
        _minimum = minimum
        _mean = mean
        _standardDeviation = standardDeviation
        _area = area
        If quantiles Is Nothing Then
            ReDim _quantiles(0)
            _quantiles(0) = _minimum
        Else
            ReDim _quantiles(quantiles.Count - 1)
            Array.Copy(quantiles, _quantiles, quantiles.Count)
        End If

    End Sub

    Public Shared Function XMLNodeName() As String
        Return "SurfaceStatistics"
    End Function

    ''' <summary>
    ''' A new child element is appended under sourceElement. Doubles are written with ToString() and
    ''' no format, so the text follows the current culture. Quantiles are joined into one string by
    ''' ArrayToCSS.
    ''' </summary>
    Public Sub XMLSave(doc As XmlDocument, sourceElement As XmlElement)
        Dim resultDoc As XmlNode = doc.CreateElement(XMLNodeName)
        sourceElement.AppendChild(resultDoc)

        Utilities.XML.AddTextElementSanitized(doc, resultDoc, "Maximum", _maximum.ToString)
        Utilities.XML.AddTextElementSanitized(doc, resultDoc, "Minimum", _minimum.ToString)
        Utilities.XML.AddTextElementSanitized(doc, resultDoc, "Mean", _mean.ToString)
        Utilities.XML.AddTextElementSanitized(doc, resultDoc, "StandardDeviation", _standardDeviation.ToString)
        Utilities.XML.AddTextElementSanitized(doc, resultDoc, "Area", _area.ToString)
        Utilities.XML.AddTextElementSanitized(doc, resultDoc, "Quantiles", Utilities.Form.ArrayToCSS(_quantiles))

    End Sub

    ''' <summary>
    ''' Reads the child elements written by XMLSave from the given node. If the quantile parse
    ''' yields Nothing, the constructor replaces it with a one-element array of the minimum.
    ''' </summary>
    Public Shared Function XMLLoad(statisticsNode As XmlNode) As SurfaceStatistics

        Dim Maximum = Utilities.XML.DoubleTextElement(statisticsNode, "Maximum")
        Dim Minimum = Utilities.XML.DoubleTextElement(statisticsNode, "Minimum")
        Dim Mean = Utilities.XML.DoubleTextElement(statisticsNode, "Mean")
        Dim StandardDeviation = Utilities.XML.DoubleTextElement(statisticsNode, "StandardDeviation")
        Dim Area = Utilities.XML.DoubleTextElement(statisticsNode, "Area")
        Dim Quantiles = Utilities.Form.CSSToDoubleArray(Utilities.XML.StringTextElement(statisticsNode, "Quantiles"))

        Return New SurfaceStatistics(Maximum, Minimum, Mean, StandardDeviation, Area, Quantiles)
    End Function

    Private _minimum As Double
    Private _maximum As Double
    Private _mean As Double
    Private _standardDeviation As Double
    Private _area As Double
    Private _quantiles() As Double

    Public ReadOnly Property Maximum() As Double
        Get
            Return _maximum
        End Get
    End Property

    Public ReadOnly Property Minimum() As Double
        Get
            Return _minimum
        End Get
    End Property

    Public ReadOnly Property Mean() As Double
        Get
            Return _mean
        End Get
    End Property

    Public ReadOnly Property StandardDeviation() As Double
        Get
            Return _standardDeviation
        End Get
    End Property

    Public ReadOnly Property Area() As Double
        Get
            Return _area
        End Get
    End Property

    ''' <summary>
    ''' Each call wraps the stored array in a new read-only view, so callers can index it but cannot
    ''' change the stored quantiles.
    ''' </summary>
    Public ReadOnly Property Quantiles() As IList(Of Double)
        Get
            Return Array.AsReadOnly(_quantiles)
        End Get
    End Property

End Class
