' Implements the progress display interface with members that do nothing, so code given this
' display runs without any output; TimeIt is the only member with a body.
Imports System.Drawing
Imports RasMapperLib.Progress

Namespace Progress
Public Class ConsoleDisplayProgress
    Implements RasMapperLib.Progress.IDisplayProgress

    ''' <summary>
    ''' The computable's Initialize, Run and Complete are not called here, so handing work to this
    ''' display does not run it.
    ''' </summary>
    Public Sub Run(computable As IAmComputable) Implements IDisplayProgress.Run
    End Sub

    Public Sub PercentProgress(prog As Integer) Implements IDisplayProgress.PercentProgress
    End Sub

    Public Sub GDALProgressReporter(c As Char) Implements IDisplayProgress.GDALProgressReporter
    End Sub

    Public Sub CleanFilesPrintStatus(files As List(Of String)) Implements IDisplayProgress.CleanFilesPrintStatus
    End Sub

    Public Sub SetHeaderText(text As String) Implements IDisplayProgress.SetHeaderText
    End Sub

    Public Sub AddBarrier() Implements IDisplayProgress.AddBarrier
    End Sub

    Public Sub AddTimeFormattedLine(desc As String, timeMsg As String, Optional color As Color? = Nothing) Implements IDisplayProgress.AddTimeFormattedLine
    End Sub

    Public Sub StepStart(sw As Stopwatch, text As String) Implements IDisplayProgress.StepStart
    End Sub

    Public Sub StepStop(sw As Stopwatch) Implements IDisplayProgress.StepStop
    End Sub

    Public Sub TimeIt(label As String, action As Action) Implements IDisplayProgress.TimeIt
        ' The action is still invoked, so work wrapped in TimeIt happens even though no time is
        ' measured or shown.
        action.Invoke()
    End Sub

    Public Sub SetActiveProcess(proc As Process) Implements IDisplayProgress.SetActiveProcess
    End Sub

    Public Sub AddLine(line As String, Optional color As Color? = Nothing) Implements IDisplayProgress.AddLine
    End Sub

    Public Sub AddChar(c As Char, Optional color As Color? = Nothing) Implements IDisplayProgress.AddChar
    End Sub
End Class
End Namespace
