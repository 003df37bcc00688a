Option Explicit On
Option Strict On
Option Infer Off

''' <summary>
''' A class to hold a single string instance.  Prevents memory bloat when words are held to be common.
''' </summary>
Public Class SingleString

    Private _dictionary As New Dictionary(Of String, String)

    ''' <summary>
    ''' Returns the instance stored for the first equal string, and stores s when it is new. A null
    ''' s throws from the dictionary.
    ''' </summary>
    Public Function GetFirstInstance(s As String) As String
        Dim searched As String = s
        If _dictionary.TryGetValue(searched, s) Then
            Return s
        End If
        _dictionary.Add(searched, searched)
        Return searched

    End Function

End Class
