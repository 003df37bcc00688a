' Opens a geometry file as RASGeometry and runs LoadSaveAllLayers on it. ExecuteWith chooses the
' file and calls Execute only when ValidateArguments passes; Execute itself does no checking. The
' file name is held in the public GeometryFilename field and stored in XML as a Filename element.
Imports System.Xml.Linq
Imports Utility.Extensions
Imports Utility.Progress

Namespace Scripting
Public Class LoadSaveGeometryCommand
    Inherits Command

    Public GeometryFilename As String

    Public Const CommandNameConst As String = "LoadSaveGeometry"
    Private _CommandName As String = CommandNameConst

    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Sub New()
    End Sub

    Public Sub New(geomFilename As String)
        GeometryFilename = geomFilename
    End Sub

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        Dim geom As New RASGeometry(GeometryFilename)
        geom.LoadSaveAllLayers()
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(GeometryFilename) Then
            ele.Add(New XElement("Filename", GeometryFilename))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        ' Element matches the name Filename exactly, whereas the key lookup in ExecuteWith uses
        ' RoughlyEquals.
        Dim eFname As XElement = ele.Element("Filename")
        If eFname IsNot Nothing Then
            GeometryFilename = eFname.Value
        End If
    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        Dim rGeom As String = ""
        For Each kvp In kvpArgs
            If kvp.Key.RoughlyEquals("Filename") Then
                rGeom = kvp.Value
            End If
        Next

        ' Without a Filename key, the first positional argument that names an existing file is
        ' used, whatever its extension.
        If String.IsNullOrEmpty(rGeom) Then
            'check the otherArgs for results.
            For Each other In otherArgs
                If IO.File.Exists(other) Then
                    rGeom = other
                    Exit For
                End If
            Next
        End If

        GeometryFilename = rGeom
        If ValidateArguments(prog) Then Execute(prog)
    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        ' Nothing is reported through prog, so ExecuteWith simply does nothing when the name is
        ' empty or the file is absent.
        If String.IsNullOrEmpty(GeometryFilename) Then Return False
        If Not IO.File.Exists(GeometryFilename) Then Return False

        Return True
    End Function

End Class
End Namespace
