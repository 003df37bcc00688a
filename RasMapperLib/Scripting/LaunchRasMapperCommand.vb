' Launches the RAS Mapper program as a separate process and passes it a list of files. LaunchWith
' builds a command, adds the files and runs Execute. The Files list is written to and read from
' XML as one File element per entry.
Imports Geospatial.GDALAssist
Imports Utility.Extensions
Imports Utility.Progress

Namespace Scripting
''' <summary>
''' Starts rasmapper.exe, found beside this assembly, with the listed files as its arguments.
''' </summary>
Public Class LaunchRasMapperCommand
    Inherits Command

    Private _CommandName As String = "LaunchRasMapper"
    Public Overrides ReadOnly Property CommandName As String
        Get
            Return _CommandName
        End Get
    End Property
    Public Property Files As New List(Of String)

    Public Overrides Sub Execute(Optional prog As ProgressReporter = Nothing)
        Dim pro As New Process
        ' The program is looked for in the directory of RASProcessEXE, with the .exe suffix only
        ' on Windows. Each file is double-quoted and joined with spaces, so a.shp and my b.tif
        ' become "a.shp" "my b.tif".
        pro.StartInfo = New ProcessStartInfo(IO.Path.Combine(IO.Path.GetDirectoryName(RASProcessEXE), If(OperatingSystem.IsWindows(), "rasmapper.exe", "rasmapper")), String.Join(" ", Files.Select(Function(str) str.InDoubleQuotes)))
        pro.StartInfo.CreateNoWindow = True
        pro.StartInfo.UseShellExecute = False
        pro.Start()
        ' Dispose only releases this Process object. The started program keeps running and is not
        ' waited for.
        pro.Dispose()
    End Sub

    Public Shared Sub LaunchWith(files As IEnumerable(Of String))
        Dim lrm As New LaunchRasMapperCommand
        lrm.Files.AddRange(files)
        lrm.Execute()
    End Sub

    Protected Overrides Sub XMLSaveTags(ele As XElement)
        For Each item In Files
            ele.Add(New XElement("File", item))
        Next
    End Sub

    Protected Overrides Sub XMLLoadTags(ele As XElement)
        ' Entries are appended, so files already in the list are kept.
        For Each item In ele.Elements("File")
            Files.Add(item.Value)
        Next
    End Sub

    Public Overrides Sub ExecuteWith(kvpArgs As Dictionary(Of String, String), otherArgs As List(Of String), Optional prog As ProgressReporter = Nothing)
        Throw New NotImplementedException()
    End Sub

    Public Overrides Function ValidateArguments(Optional prog As ProgressReporter = Nothing) As Boolean
        Return True
    End Function
End Class
End Namespace
