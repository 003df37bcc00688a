' Makes sure the time-series post-process data for a results file exists by opening the file as
' RASResults and calling EnsurePostProcess on its PostProcessor. ExecuteWith only picks
' ResultFilename from the arguments and then hands over to Execute. Execute validates, runs the
' work, and reports any exception's message and stack trace instead of rethrowing. The XML tag
' methods save and restore the same ResultFilename element.
Imports System.Xml.Linq
Imports Utility.Extensions
Imports Utility.Progress
Imports Utility.Systems
Namespace Scripting
Public Class GeneratePostProcess
    Inherits Command

    Public Const sResultFilename As String = "ResultFilename"

    Private _CommandName As String = "GeneratePostProcess"

    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property
    Public Property ResultFilename As String

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None

        If Not ValidateArguments(prog) Then
            prog.ReportMessage("Error executing: " + CommandName)
            Exit Sub
        End If

        Try
            Dim rResults As New RASResults(ResultFilename)
            Dim pp As PostProcessor = rResults.GetPostProcessor
            pp.EnsurePostProcess(prog)
        Catch ex As Exception
            prog.ReportMessage("Error Generating Time Series Post Process file.")
            prog.ReportMessage(ex.Message)
            prog.ReportMessage(ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' A ResultFilename key takes priority, and the last match wins. Otherwise the first positional
    ''' argument that exists and ends in .hdf or .h5 is used. If neither gives a name, the empty
    ''' string is still assigned and Execute reports it through validation.
    ''' </summary>
    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        Dim rResults As String = ""
        For Each kvp In kvpArgs
            If kvp.Key.RoughlyEquals(sResultFilename) Then
                rResults = kvp.Value
            End If
        Next

        If String.IsNullOrEmpty(rResults) Then
            'check the otherArgs for results.
            For Each other In otherArgs
                If IO.File.Exists(other) Then
                    If other.RoughlyEndsWith(".hdf") OrElse other.RoughlyEndsWith(".h5") Then
                        rResults = other
                        Exit For
                    End If
                End If
            Next
        End If

        ResultFilename = rResults
        Execute(prog)
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        ' Nothing is written for an empty name, and loading XML without the element leaves
        ' ResultFilename unchanged.
        If Not String.IsNullOrEmpty(ResultFilename) Then
            ele.Add(New XElement(sResultFilename, ResultFilename))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        Dim eResults As XElement = ele.ElementCaseInsensitive(sResultFilename)
        If eResults IsNot Nothing Then
            ResultFilename = eResults.Value
        End If
    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None

        If String.IsNullOrEmpty(ResultFilename) Then
            prog.ReportError("Error: Results Filename was not specified.")
            Return False
        End If
        If Not IO.File.Exists(ResultFilename) Then
            prog.ReportError("Error: Results Filename " + ResultFilename.InDoubleQuotes + " does not exist.")
            Return False
        End If

        Return True
    End Function

End Class
End Namespace
