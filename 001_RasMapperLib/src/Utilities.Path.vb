Namespace Utilities

    Public Class Path

        ''' <summary>
        ''' filename (relative to the folder of baseFilename, or rooted) as a full path.
        ''' </summary>
        Public Shared Function MakeAbsolute(filename As String, baseFilename As String) As String
            Return Utility.Files.FileHelpers.MakeAbsoluteOLD(filename, baseFilename)
        End Function

        ''' <summary>
        ''' filename relative to the folder of baseFilename.
        ''' </summary>
        Public Shared Function MakeRelative(filename As String, baseFilename As String) As String
            Return Utility.Files.FileHelpers.MakeRelativeOLD(filename, baseFilename)
        End Function

        ''' <summary>
        ''' Replaces characters a file name cannot hold with underscores.
        ''' </summary>
        Public Shared Function EnsureFileCharacters(name As String) As String
            If name Is Nothing Then Return ""
            For Each c In IO.Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c})
                name = name.Replace(c, "_"c)
            Next
            Return name
        End Function

        Public Shared Function FolderName(filename As String) As String
            Return IO.Path.GetDirectoryName(filename)
        End Function

        ''' <summary>
        ''' World file beside a raster: the extension's first and last letters with "w", e.g.
        ''' a.tif gives a.tfw.
        ''' </summary>
        Public Shared Function CreateWorldFilename(filename As String) As String
            Dim ext = IO.Path.GetExtension(filename).TrimStart("."c)
            If ext.Length < 2 Then Return IO.Path.ChangeExtension(filename, ext & "w")
            Return IO.Path.ChangeExtension(filename, ext.First & ext.Last & "w")
        End Function

    End Class

    Partial Public Class Math

        Public Shared Sub GaussJordan(a As Double(,), b As Double(,), makeInverse As Boolean)
            Utility.MathHelpers.GaussJordan(a, b, makeInverse)
        End Sub

    End Class

End Namespace
