' Hands a polygon binary file to ContourBandRaster.ExternalProcessMerge, either in this process or
' through the base class's out-of-process run. The shared helpers build a command for the given
' file and call the instance Execute or ExecuteOutOfProcess. PolygonBinaryFile is saved to and
' restored from a PolygonBinaryFile XML element.
Imports Geospatial.GDALAssist
Imports Utility.Extensions
Imports Utility.Progress

Namespace Scripting
Public Class MergePolygonCommand
    Inherits Command

    Private _CommandName As String = "MergePolygon"
    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Property PolygonBinaryFile As String

    Public Sub New()
    End Sub

    Public Sub New(xyBinFile As String)
        PolygonBinaryFile = xyBinFile
    End Sub

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        ' prog is not passed on, and no validation runs before the merge.
        ContourBandRaster.ExternalProcessMerge(PolygonBinaryFile)
    End Sub

    Public Overloads Shared Sub Execute(xyBinFile As String, Optional prog As ProgressReporter = Nothing)
        Dim mpc As New MergePolygonCommand(xyBinFile)
        mpc.Execute(prog)
    End Sub

    Public Overloads Shared Sub ExecuteOutOfProcess(xyBinFile As String)
        Dim mpc As New MergePolygonCommand(xyBinFile)
        mpc.ExecuteOutOfProcess(False, Nothing)
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As System.Xml.Linq.XElement)
        If Not String.IsNullOrEmpty(PolygonBinaryFile) Then
            ele.Add(New XElement("PolygonBinaryFile", PolygonBinaryFile))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As System.Xml.Linq.XElement)
        Dim ePBF As XElement = ele.Element("PolygonBinaryFile")
        If ePBF IsNot Nothing Then
            PolygonBinaryFile = ePBF.Value
        End If
    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        If Not IO.File.Exists(PolygonBinaryFile) Then
            ' The null-conditional call lets validation run without a reporter. File.Exists is
            ' False for a null or empty name, so an unset file fails here.
            prog?.ReportError(PolygonBinaryFile.InSingleQuotes() + " does not exist.")
            Return False
        End If

        Return True
    End Function

End Class
End Namespace
