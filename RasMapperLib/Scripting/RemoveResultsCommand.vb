' Writes a copy of an HDF5 file that leaves out the top-level Results group. ExecuteWith gathers
' the source and destination names and calls Execute. Execute validates them, copies every other
' root group and the root attributes, and then calls RASGeometry.UpdateAssociatedFilenames when
' the copy lands in a different folder. Errors during copying are reported as messages rather than
' thrown.
Imports System.IO
Imports Utility.Extensions
Imports Utility.Files
Imports Utility.Progress
Imports Utility.Systems

Namespace Scripting
Public Class RemoveResultsCommand
    Inherits Command

    Public Const sSource As String = "Source"
    Public Const sDestination As String = "Destination"

    Private _CommandName As String = "RemoveResults"
    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Property SourceFilename As String
    Public Property DestinationFilename As String

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        If prog Is Nothing Then prog = ProgressReporter.None

        If Not ValidateArguments(prog) Then
            prog.ReportMessage("Error executing: " + CommandName)
            Exit Sub
        End If

        prog.ReportMessage("Removing Results from file ...")

        Dim GroupList As List(Of String)
        Try
            Using Reader As New H5Assist.VB.H5Reader(SourceFilename)
                GroupList = Reader.GetGroupNames("/")

                ' The writer is nested inside the reader, so it closes before the reader and
                ' before the folder check below.
                Using Writer As New H5Assist.VB.H5Writer(DestinationFilename)
                    For Each g In GroupList
                        If g = "Results" Then Continue For  'Don't copy the plan results folder.
                        Reader.CopyTo(Writer, g, g)
                    Next
                    'Copy the root attributes, which includes the file description variable (Popup name in RasMapper)
                    Reader.CopyAttributesTo(Writer, "/", "/")
                End Using
            End Using

            ' Folders are compared case-insensitively through ToLower, and a copy within the same
            ' folder skips UpdateAssociatedFilenames. Both files are already closed at this point.
            If Not Path.GetDirectoryName(SourceFilename).ToLower = Path.GetDirectoryName(DestinationFilename).ToLower Then
                RASGeometry.UpdateAssociatedFilenames(SourceFilename, DestinationFilename)
            End If

        Catch ex As Exception
            prog.ReportMessage("Error executing: " + CommandName + ": " + ex.Message)
        End Try

    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        For Each kvp In kvpArgs
            If kvp.Key.RoughlyEquals(sSource) Then
                SourceFilename = kvp.Value
            ElseIf kvp.Key.RoughlyEquals(sDestination) Then
                DestinationFilename = kvp.Value
            End If
        Next

        ' Positional arguments are used only when a name is still missing and there are exactly
        ' two of them. In that case both names are replaced, so Source=a.hdf with positionals x
        ' and y gives source x and destination y.
        If (String.IsNullOrEmpty(SourceFilename) = True Or String.IsNullOrEmpty(DestinationFilename)) AndAlso otherArgs.Count = 2 Then
            'check the otherArgs for results.
            SourceFilename = otherArgs.First
            DestinationFilename = otherArgs.Last
        End If

        Execute(prog)
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        If Not String.IsNullOrEmpty(SourceFilename) Then
            ele.Add(New XElement(sSource, SourceFilename))
        End If
        If Not String.IsNullOrEmpty(DestinationFilename) Then
            ele.Add(New XElement(sDestination, DestinationFilename))
        End If
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        ' Both elements are looked up with ElementCaseInsensitive, and a missing element leaves
        ' its property unchanged.
        Dim eSource As XElement = ele.ElementCaseInsensitive(sSource)
        If eSource IsNot Nothing Then
            SourceFilename = eSource.Value
        End If

        Dim eDest As XElement = ele.ElementCaseInsensitive(sDestination)
        If eDest IsNot Nothing Then
            DestinationFilename = eDest.Value
        End If
    End Sub

    ''' <summary>
    ''' Requires an existing source and a non-empty destination that differs from the source,
    ''' ignoring case, and passes FileHelpers.IsValidPath. It reports nothing itself, so Execute
    ''' only logs a generic error.
    ''' </summary>
    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        Return Not String.IsNullOrEmpty(SourceFilename) AndAlso IO.File.Exists(SourceFilename) AndAlso
            Not String.IsNullOrEmpty(DestinationFilename) AndAlso SourceFilename.ToLower <> DestinationFilename.ToLower AndAlso FileHelpers.IsValidPath(DestinationFilename)
    End Function

End Class
End Namespace
