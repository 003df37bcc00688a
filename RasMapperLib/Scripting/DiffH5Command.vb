' Compares two HDF5 files by passing their names and any extra arguments to H5Diff.Diff, either in
' this process through Execute or ExecuteWith, or in a separate console through
' ExecuteWithRasProcess. ExecuteWith fills BaseFilename, NewFilename and ExtraArgs from positional
' arguments. Both in-process paths run ValidateArguments before ExecuteInternal, so the diff runs
' only when both files exist.
Imports H5Assist.Differences
Imports Utility.Extensions
Imports Utility.Progress

Namespace Scripting
Public Class DiffH5Command
    Inherits Command

    Public Const CommandNameConst As String = "DiffH5"
    Private _CommandName As String = CommandNameConst

    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Property BaseFilename As String
    Public Property NewFilename As String

    ''' <summary>
    ''' Options that follow the two file names. ExecuteWith replaces the whole list when it gets
    ''' three or more positional arguments; otherwise the list is kept as it was.
    ''' </summary>
    Public Property ExtraArgs As New List(Of String)

    Public Shared Sub ExecuteWithRasProcess(baseFilename As String, testFilename As String)
        Try
            'ras.exe DiffH5 Baseline.h5 "WIP model.h5"
            Dim args As String = RASProcessEXE.InDoubleQuotes + " DiffH5 " +
                baseFilename.InDoubleQuotes + " " + testFilename.InDoubleQuotes
            ' The command line is wrapped in one extra pair of quotes so that cmd /c strips that
            ' pair and keeps the quoted paths intact. PAUSE runs after the command, so the console
            ' stays open until a key is pressed.
            Process.Start("cmd.exe", "/c """ & args & """ & PAUSE")
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None()

        If Not ValidateArguments(prog) Then
            prog.ReportMessage("Validation failed")
            Exit Sub
        End If

        ExecuteInternal(prog)
    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None()

        ' With fewer than two positional arguments, both names stay as previously set. Example:
        ' a.h5 b.h5 -x -y gives BaseFilename a.h5, NewFilename b.h5 and ExtraArgs -x, -y.
        If otherArgs.Count >= 2 Then
            BaseFilename = otherArgs(0)
            NewFilename = otherArgs(1)
        End If
        If otherArgs.Count >= 3 Then
            ExtraArgs = otherArgs.GetRange(2, otherArgs.Count - 2).ToList
        End If

        If Not ValidateArguments(prog) Then
            prog.ReportMessage("Validation failed")
            Exit Sub
        End If

        ExecuteInternal(prog)
    End Sub

    Private Sub ExecuteInternal(ByVal prog As ProgressReporter)
        H5Diff.Diff(BaseFilename, NewFilename, prog, ExtraArgs)
    End Sub

    Protected Overrides Sub XMLSaveTags(ByVal ele As System.Xml.Linq.XElement)

    End Sub

    Protected Overrides Sub XMLLoadTags(ByVal ele As System.Xml.Linq.XElement)

    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        If prog Is Nothing Then prog = ProgressReporter.None()

        ' File.Exists returns False for a null or empty path, so unset names fail here. Only the
        ' first missing file is reported.
        If Not IO.File.Exists(BaseFilename) Then
            prog.ReportMessage(BaseFilename.InDoubleQuotes() & " does not exist.")
            Return False
        End If

        If Not IO.File.Exists(NewFilename) Then
            prog.ReportMessage(NewFilename.InDoubleQuotes() & " does not exist.")
            Return False
        End If

        Return True
    End Function

End Class
End Namespace
