' Base for renderers over Monte Carlo runs. The constructor takes the last two dot-separated parts
' of the results filename as a suffix, so "plan.p01.hdf" gives ".p01.hdf". It then scans the "run"
' folder beside that file, and each subfolder N contributes "runN" plus the suffix if that file
' exists. It throws when the name has fewer than three parts or the folder is missing.
Imports H5Assist.Caching.VB
Imports Utility.Extensions
Imports RasMapperLib.Mapping
Imports RasMapperLib.Mesh
Imports System.IO
Namespace Render
Public Class MCRenderer : Inherits Renderer
    Protected _suffix As String
    Protected _mcRuns As New List(Of MCRun)

    Protected Sub New(res As RASResults, Optional cache As CacheCollection = Nothing)
        MyBase.New(res, cache, False, False)
        'Find all the runs
        Dim result As String = _hdfFilename
        Dim parts = result.Split("."c)
        If parts.Count < 3 Then Throw New Exception("Bad results filename: " & result)
        _suffix = "." & parts(parts.Count - 2) & "." & parts(parts.Count - 1)
        Dim runsStr = Path.GetDirectoryName(result) & Path.DirectorySeparatorChar & "run"
        If Directory.Exists(runsStr) = False Then Throw New Exception("No Monte Carlo runs found")
        Dim dirs = Directory.GetDirectories(runsStr)
        For Each dir As String In dirs
            Dim dirInfo = New DirectoryInfo(dir)
            Dim runNum = dirInfo.Name
            Dim resFile = dir & Path.DirectorySeparatorChar & "run" & runNum & _suffix
            If File.Exists(resFile) Then _mcRuns.Add(New MCRun(resFile))
        Next

    End Sub
    ''' <summary>
    ''' One run's file path and its loaded results.
    ''' </summary>
    Protected Class MCRun
        Public OutputFile As String
        Public Result As RASResults

        Public Sub New(filename As String)
            OutputFile = filename
            Result = New RASResults(filename)
        End Sub

    End Class

End Class
End Namespace
