Imports System.Collections.Generic

''' <summary>
''' Maps between the terrain-modification texts shown to the user and ElevationModificationType. The
''' keys are those exact display strings.
''' </summary>
Public Module ElevationStringToModtype
    ''' <summary>
    ''' gets the modification type from the text show to the user. Does not do any error checking except
    ''' using the 'dictionary.item()' function to retrieve the value.
    ''' </summary>
    Public Function GetModEnum(description As String) As ElevationModificationType
        ' An unknown or differently worded description throws KeyNotFoundException from the
        ' dictionary indexer.
        Return modType(description)
    End Function

    ''' <summary>
    ''' returns the list of elevation modification types text in a list
    ''' </summary>
    Public Function GetDescriptions() As List(Of String)
        Return New List(Of String)(modType.Keys)
    End Function

    ''' <summary>
    ''' given an elevation modification type enum, it returns what the user explicitly will see as text.
    ''' </summary>
    Public Function GetDescription(ByVal mt As ElevationModificationType) As String
        ' This is a linear reverse lookup. An enum value with no entry returns String.Empty.
        For Each entry In modType
            If entry.Value = mt Then Return entry.Key
        Next
        Return String.Empty
    End Function

    Private modType As New Dictionary(Of String, ElevationModificationType)

    ''' <summary>
    ''' Runs once before the module is first used. Adding a duplicate text would throw here.
    ''' </summary>
    Sub New()
        modType.Add("Replace Terrain Value", ElevationModificationType.SetValue)
        modType.Add("Higher (Terrain/User) Value", ElevationModificationType.TakeHigher)
        modType.Add("Lower (Terrain/User) Value", ElevationModificationType.TakeLower)
        modType.Add("Add Value to Terrain", ElevationModificationType.AddValue)

    End Sub
End Module
