''' <summary>
''' Holds a tables status with its message.
''' </summary>
Public Class PropertyTablesState

    Protected Class TableEntry
        Public AssociationName As String
        Public LayerName As String
        Public CanRecompute As Boolean
        ''' <summary>
        ''' Nullable, so besides True or False this can be left unset as Nothing.
        ''' </summary>
        Public ShouldRecompute As Boolean?
        Public Message As String

    End Class

    Public Status As TablesStatus
    Public Message As String

    ''' <summary>
    ''' Stores both arguments as given, with no checks; the fields stay public and can be changed
    ''' afterwards.
    ''' </summary>
    Public Sub New(status As TablesStatus, message As String)
        Me.Status = status
        Me.Message = message
    End Sub

End Class
