' Wraps a delegate and an optional title as an IAmComputable: Initialize keeps the progress
' display and shows the title as its header when one is given, Run hands the reporter straight to
' the delegate, and Complete does nothing.
Imports RasMapperLib.Progress
Imports Utility.Progress

Public Class Computable
    Implements IAmComputable

    Private _title As String
    Private _operation As Action(Of ProgressReporter)
    Private _cw As IDisplayProgress

    Public Sub New(operation As Action(Of ProgressReporter), title As String)
        _operation = operation
        _title = title
    End Sub

    Public Sub Initialize(cw As IDisplayProgress) Implements IAmComputable.Initialize
        _cw = cw
        If _title IsNot Nothing Then _cw.SetHeaderText(_title)
    End Sub

    Public Sub Run(reporter As ProgressReporter) Implements IAmComputable.Run
        _operation.Invoke(reporter)
    End Sub


    Public Sub Complete() Implements IAmComputable.Complete
    End Sub
End Class
