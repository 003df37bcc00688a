' Defines a command registered as ComputePropertyTables, which opens the geometry file at the
' Geometry path and has its 2D flow area ensure its property tables, storing that path as the only
' child element in its XML.
Imports Utility
Imports Utility.Extensions
Imports Utility.Progress

Namespace Scripting

    Public Class ComputePropertyTablesCommand : Inherits Command

        ''' <summary>
        ''' This value is the registry key and the XML Type attribute.
        ''' </summary>
        Private _CommandName As String = "ComputePropertyTables"

        Public Overrides ReadOnly Property CommandName As String
            Get
                Return _CommandName
            End Get
        End Property

        Public Property Geometry As String

        ''' <summary>
        ''' Needed by the base class, which builds every registered command through a public
        ''' parameterless constructor.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(geomFile As String)
            MyBase.New()
            Geometry = geomFile
        End Sub

        Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
            Dim geo As New RasGeometry(Geometry)
            geo.D2FlowArea.EnsurePropertyTables(True, True, False, Nothing)
        End Sub

        Protected Overrides Sub XMLSaveTags(ele As System.Xml.Linq.XElement)
            ' An empty path writes no element, so a reloaded command keeps Geometry as Nothing.
            If String.IsNullOrEmpty(Geometry) Then Return
            ele.Add(New Xml.Linq.XElement("Geometry", Geometry))
        End Sub

        Protected Overrides Sub XMLLoadTags(ele As System.Xml.Linq.XElement)
            Dim geoEle = ele.Element("Geometry")
            ' Reads as "is not Nothing", so a missing element leaves Geometry unchanged.
            If geoEle Is Nothing = False Then
                Geometry = geoEle.Value
            End If
        End Sub

        Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
            Throw New NotImplementedException()
        End Sub

        Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
            ' Execute does not call this check, so callers must run it first to get the error
            ' report.
            If IO.File.Exists(Geometry) Then Return True

            prog?.ReportError(Geometry.InSingleQuotes & " does not exist.")
            Return False
        End Function
    End Class

End Namespace
