' Defines the ExportGeometry scripting command as a subclass of Command. Its CommandName override
' returns the private _CommandName field, and the class supplies the Execute, ExecuteWith,
' validation and XML tag overrides that the base class requires.
Imports Utility.Progress

Namespace Scripting
Public Class ExportGeometryCommand
    Inherits Command

    Private _CommandName As String = "ExportGeometry"

    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        Throw New NotImplementedException()
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        Throw New NotImplementedException()
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        Throw New NotImplementedException()
    End Function


End Class
End Namespace
