Imports System.Runtime.InteropServices

Namespace Progress
    ''' <summary>
    ''' Just the basic operations for lifecycle to be run generically
    ''' These operations can be invoked and managed by the RunWithProgress object or a big sequence of many IAmComputables
    ''' </summary>
    <ComVisible(False)>
    Public Interface IAmComputable

        ''' <summary>
        ''' Setup for ability to write messages to progress window
        ''' </summary>
        ''' <remarks></remarks>
        Sub Initialize(cw As IDisplayProgress)

        ''' <summary>
        ''' Do the work
        ''' </summary>
        ''' <remarks></remarks>
        Sub Run(reporter As Utility.Progress.ProgressReporter)

        ''' <summary>
        ''' Resolve any data structures and report that process is completed
        ''' </summary>
        ''' <remarks></remarks>
        Sub Complete()

    End Interface

    ''' <summary>
    ''' Generic interface for writing text messages to console or other progress form
    ''' </summary>
    ''' <remarks>
    ''' May need to expand this out with more methods in the future.
    ''' </remarks>
    Public Interface IDisplayProgress

        ''' <summary>
        ''' This one method takes care of building ProgressAndCancel formats and running computable asynchronously in one step
        ''' </summary>
        ''' <param name="computable"></param>
        ''' <remarks></remarks>
        Sub Run(ByVal computable As IAmComputable)

        ''' <summary>
        ''' color is a nullable Color. Nothing means no colour was given.
        ''' </summary>
        Sub AddLine(ByVal line As String, Optional ByVal color As Color? = Nothing)
        Sub AddChar(ByVal c As Char, Optional ByVal color As Color? = Nothing)
        ''' <summary>
        ''' Takes the progress value as a whole integer.
        ''' </summary>
        Sub PercentProgress(ByVal prog As Integer)
        Sub GDALProgressReporter(ByVal c As Char)
        Sub CleanFilesPrintStatus(ByVal files As List(Of String))
        Sub SetHeaderText(ByVal text As String)
        Sub AddBarrier()
        Sub AddTimeFormattedLine(ByVal desc As String, ByVal timeMsg As String, Optional ByVal color As Color? = Nothing)
        ''' <summary>
        ''' StepStart and StepStop take a Stopwatch. Pass the same instance to both.
        ''' </summary>
        Sub StepStart(ByVal sw As Stopwatch, ByVal text As String)
        Sub StepStop(ByVal sw As Stopwatch)
        ''' <summary>
        ''' Runs the action under the given label.
        ''' </summary>
        Sub TimeIt(ByVal label As String, ByVal action As Action)
        ''' <summary>
        ''' Sets the active Process for progress reporting.
        ''' </summary>
        Sub SetActiveProcess(proc As Process)

    End Interface

End Namespace
