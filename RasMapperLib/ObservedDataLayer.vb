' Reads and prepares the observed stage, flow and rating-curve data that is stored in an
' event-conditions HDF file. Each of the three observed groups holds an "Attributes" compound
' table whose rows give a type, a display name and a dataset path. These rows are read lazily into
' three cached lists the first time any public reader runs. The public TryRead methods look up a
' name in the matching list and open the source file again to parse that one dataset.
' PrepareForComputations rewrites the stored series in place so that they fit the plan's
' simulation window, and it needs Results to be loaded first.
Imports Ras.Mapper
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility.Progress
Imports Utility.Extensions
''' <summary>
''' Every RASEventConditions has an ObservedDataLayer
''' </summary>
Public Class ObservedDataLayer
    ''' <summary>
    ''' HDF paths inside the source file. The three subgroups are the ones read lazily; the root
    ''' group is walked as a whole by PrepareForComputations.
    ''' </summary>
    Public Const HDFGroupName = "/Event Conditions/Observed Data"
    Public Const StageGroupName = "/Event Conditions/Observed Data/Stage"
    Public Const FlowGroupName = "/Event Conditions/Observed Data/Flow"
    Public Const RCGroupName = "/Event Conditions/Observed Data/Rating Curves"

    ''' <summary>
    ''' Value of a group's "Data Type" attribute that marks its datasets as time series to be
    ''' clipped to the plan window.
    ''' </summary>
    Private Const sTimeSeries = "Time Series"

    ''' <summary>
    ''' Owning event conditions, which supply the source file name, whether the file exists, and the
    ''' loaded Results.
    ''' </summary>
    Public EventConditions As RASEventConditions
    ''' <summary>
    ''' Lazy caches of the parsed attribute rows. A Nothing _stageEntries means nothing has been
    ''' loaded yet.
    ''' </summary>
    Private _stageEntries As List(Of ObservedDataEntry)
    Private _flowEntries As List(Of ObservedDataEntry)
    Private _rcEntries As List(Of ObservedDataEntry)

    Public ReadOnly Property Results As RASResults
        Get
            Return EventConditions.Results
        End Get
    End Property

    Public ReadOnly Property SourceFilename As String
        Get
            Return EventConditions.SourceFilename
        End Get
    End Property

    Public Sub New(ec As RASEventConditions)
        EventConditions = ec
    End Sub

    ''' <summary>
    ''' Only _stageEntries is tested, because LoadObservedEntries creates all three lists before
    ''' reading anything. After the first call none of them is Nothing, and they are not read again
    ''' for the life of this object.
    ''' </summary>
    Private Sub EnsureObservedEntriesLoaded()
        If _stageEntries Is Nothing Then
            LoadObservedEntries()
        End If
    End Sub

    ''' <summary>
    ''' If the source file does not exist, all three lists stay empty, so every lookup returns
    ''' Nothing instead of failing.
    ''' </summary>
    Private Sub LoadObservedEntries()
        _stageEntries = New List(Of ObservedDataEntry)
        _flowEntries = New List(Of ObservedDataEntry)
        _rcEntries = New List(Of ObservedDataEntry)
        If EventConditions.SourceFileExists Then
            Using hr = New H5Reader(SourceFilename)
                LoadFolder(hr, StageGroupName, _stageEntries)
                LoadFolder(hr, FlowGroupName, _flowEntries)
                LoadFolder(hr, RCGroupName, _rcEntries)
            End Using
        End If
    End Sub

    ''' <summary>
    ''' A missing group or a missing Attributes table adds nothing and raises no error.
    ''' </summary>
    Private Shared Sub LoadFolder(hr As H5Reader, folder As String, entries As List(Of ObservedDataEntry))
        If hr.ExistsAsGroup(folder) Then
            Dim s = folder & "/Attributes"
            If hr.ExistsAsDataset(s) Then
                LoadEntries(hr.ReadCompoundDataset(s), folder, entries)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rows are only added when all three columns are present. Row i of each column forms one
    ''' entry. The stored Dataset value is relative, so it is prefixed with the folder: "Gauge1" in
    ''' the Stage folder becomes "/Event Conditions/Observed Data/Stage/Gauge1".
    ''' </summary>
    Private Shared Sub LoadEntries(ds As CompoundDataset, folder As String, entries As List(Of ObservedDataEntry))
        Dim iTypes = ds.GetColumn(Of String)("Type")
        Dim iNames = ds.GetColumn(Of String)("Name")
        Dim iPaths = ds.GetColumn(Of String)("Dataset")
        If iTypes IsNot Nothing AndAlso iNames IsNot Nothing AndAlso iPaths IsNot Nothing Then
            ' The loop runs to the length of the Type column and indexes Name and Dataset by the
            ' same position, treating the columns as parallel.
            For i = 0 To iTypes.Length - 1
                entries.Add(New ObservedDataEntry(iTypes(i), iNames(i), folder & "/" & iPaths(i)))
            Next
        End If
    End Sub

    ''' <summary>
    ''' One row of an observed group's Attributes table. Dataset holds the full HDF path of the
    ''' data.
    ''' </summary>
    Private Class ObservedDataEntry
        Public Type As String
        Public Name As String
        Public Dataset As String
        Public Sub New(entryType As String, entryName As String, entryDataset As String)
            Me.Type = entryType
            Me.Name = entryName
            Me.Dataset = entryDataset
        End Sub
    End Class

    Public Function TryReadRefICPointStage(name As String) As MetTimeSeries
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        ' Point stage is looked up only in the stage entries, by exact name.
        Return TryReadRefICPointData(name, _stageEntries)
    End Function

    Private Function TryReadRefICPointData(name As String, entries As List(Of ObservedDataEntry)) As MetTimeSeries
        ' FirstOrDefault uses the first matching entry, so a repeated name shadows any later rows.
        ' An unknown name returns Nothing without opening the file.
        Dim entry = entries.FirstOrDefault(Function(e) e.Name = name)
        If entry Is Nothing Then Return Nothing
        ' A fresh reader is opened and closed for each lookup, so the file is not held open
        ' between calls.
        Using hr = New H5Reader(SourceFilename)
            Return MetParser.LoadProcessedTimeSeriesData(hr, entry.Dataset)
        End Using
    End Function

    Public Function TryReadRefBCLineStage(name As String) As MetTimeSeries
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Return TryReadRefBCLineData(name, _stageEntries)
    End Function

    Public Function TryReadRefBCLineFlow(name As String) As MetTimeSeries
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Return TryReadRefBCLineData(name, _flowEntries)
    End Function

    Public Function TryReadRefBCLineRatingCurve(name As String) As MetPairedData
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Return TryReadRefBCLinePairedData(name, _rcEntries)
    End Function

    ''' <summary>
    ''' Always returns a list with two elements, stage first and then flow; either element is
    ''' Nothing when that kind has no entry for the name.
    ''' </summary>
    Public Function TryReadRefBCLineTS(name As String) As List(Of MetTimeSeries)
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Dim tss = New List(Of MetTimeSeries)
        Return New List(Of MetTimeSeries) From {TryReadRefBCLineData(name, _stageEntries),
                                                TryReadRefBCLineData(name, _flowEntries)}
    End Function

    Private Function TryReadRefBCLineData(name As String, entries As List(Of ObservedDataEntry)) As MetTimeSeries
        Dim entry = entries.FirstOrDefault(Function(e) e.Name = name)
        If entry Is Nothing Then Return Nothing
        Using hr = New H5Reader(SourceFilename)
            Return MetParser.LoadProcessedTimeSeriesData(hr, entry.Dataset)
        End Using
    End Function

    ''' <summary>
    ''' The paired-data form of the lookup: the matched rating-curve dataset is parsed by
    ''' LoadProcessedPairedData instead of as a time series.
    ''' </summary>
    Private Function TryReadRefBCLinePairedData(name As String, entries As List(Of ObservedDataEntry)) As MetPairedData
        Dim entry = entries.FirstOrDefault(Function(e) e.Name = name)
        If entry Is Nothing Then Return Nothing
        Using hr = New H5Reader(SourceFilename)
            Return MetParser.LoadProcessedPairedData(hr, entry.Dataset)
        End Using
    End Function

    Public Function TryReadCrossSectionStage(riv As String, rch As String, rs As String) As MetTimeSeries
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Return TryReadCrossSectionData(riv, rch, rs, _stageEntries)
    End Function

    Public Function TryReadCrossSectionFlow(riv As String, rch As String, rs As String) As MetTimeSeries
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Return TryReadCrossSectionData(riv, rch, rs, _flowEntries)
    End Function

    Public Function TryReadCrossSectionRatingCurve(riv As String, rch As String, rs As String) As MetPairedData
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Return TryReadCrossSectionPairedData(riv, rch, rs, _rcEntries)
    End Function

    ''' <summary>
    ''' Result order is stage then flow, and each element may be Nothing, as in TryReadRefBCLineTS.
    ''' </summary>
    Public Function TryReadCrossSectionTS(riv As String, rch As String, rs As String) As List(Of MetTimeSeries)
        If Results Is Nothing Then Return Nothing ' Don't try to read data until results are loaded and ready
        EnsureObservedEntriesLoaded()
        Dim tss = New List(Of MetTimeSeries)
        Return New List(Of MetTimeSeries) From {TryReadCrossSectionData(riv, rch, rs, _stageEntries),
                                                TryReadCrossSectionData(riv, rch, rs, _flowEntries)}
    End Function

    Private Function TryReadCrossSectionData(riv As String, rch As String, rs As String, entries As List(Of ObservedDataEntry)) As MetTimeSeries
        ' Cross sections are keyed by a composed name. River "RiverA", reach "Reach1" and station
        ' "100.5" give "RiverA, Reach1 (100.5)", which must match the stored Name exactly.
        Dim name = $"{riv}, {rch} ({rs})"
        Dim entry = entries.FirstOrDefault(Function(e) e.Name = name)
        If entry Is Nothing Then Return Nothing
        Using hr = New H5Reader(SourceFilename)
            Return MetParser.LoadProcessedTimeSeriesData(hr, entry.Dataset)
        End Using
    End Function

    Private Function TryReadCrossSectionPairedData(riv As String, rch As String, rs As String, entries As List(Of ObservedDataEntry)) As MetPairedData
        Dim name = $"{riv}, {rch} ({rs})"
        Dim entry = entries.FirstOrDefault(Function(e) e.Name = name)
        If entry Is Nothing Then Return Nothing
        Using hr = New H5Reader(SourceFilename)
            Return MetParser.LoadProcessedPairedData(hr, entry.Dataset)
        End Using
    End Function

    ''' <summary>
    ''' Returns False only when the source file is missing or Results is not initialized. In every
    ''' other case, including a missing observed group or an unrecognized data type, it returns True
    ''' after reporting.
    ''' </summary>
    Public Function PrepareForComputations(prog As ProgressReporter) As Boolean
        If Not EventConditions.SourceFileExists Then
            prog.ReportWarning($"Source file {EventConditions.SourceFilename.InDoubleQuotes} does not exist.")
            Return False
        End If
        If EventConditions.Results Is Nothing Then
            prog.ReportError($"Results file {EventConditions.SourceFilename.InDoubleQuotes} not initialized.")
            Return False
        End If

        ' The plan's start and end times bound the window that each time series is clipped to.
        Dim st = Results.PlanAttributes.StartTime
        Dim en = Results.PlanAttributes.EndTime

        Using hw = New H5Writer(SourceFilename)
            If Not hw.ExistsAsGroup(HDFGroupName) Then Return True
            ' Every child group under the observed root is processed, not only Stage, Flow and
            ' Rating Curves. The handling of each group is chosen by its "Data Type" attribute.
            For Each child In hw.GetGroupNames(HDFGroupName)
                Dim BaseName = HDFGroupName & "/" & child
                Dim entries As New List(Of ObservedDataEntry)
                ' The entries are read through the open writer so that their dataset paths line up
                ' by index with the parsed results below.
                LoadFolder(hw, BaseName, entries)
                Dim dataType = hw.TryReadStringAttributeScalar(BaseName, "Data Type", "")
                If dataType = sTimeSeries Then
                    ' The parsed list is indexed in step with entries, so TS(i) belongs to
                    ' entries(i). A Nothing element skips that dataset.
                    Dim TS = MetParser.TryParsePointTimeSeries(hw, (From entry In entries Select entry.Dataset).ToList, prog)
                    For i = 0 To TS.Count - 1
                        Dim ts1 = TS(i)
                        If ts1 IsNot Nothing Then
                            Dim entry = entries(i)
                            Dim vals As List(Of Single) = Nothing
                            Dim dts As List(Of Date) = Nothing
                            ts1.GetTimeSeries(st, en, vals, dts)
                            ' If no sample falls inside the plan window, the dataset is deleted
                            ' from the file rather than left holding out-of-window values.
                            If dts Is Nothing OrElse dts.Count = 0 Then
                                prog.ReportMessage($"No observed data found for {entry.Name} within this time-window.")
                                hw.Delete(entry.Dataset)
                            Else
                                Dim dtStrs = (From dt In dts Select Utilities.DSS.ConvertToDSSDateTime(dt)).ToArray
                                ' Simulation Time is measured in days from the plan start. A
                                ' sample 36 hours after the start gives 1.5.
                                Dim tos = (From dt In dts Select (dt - st).TotalDays).ToArray
                                ' The dataset is rewritten in place. The old one is renamed to
                                ' "tmp", a new one is created at the same path, and "tmp" is kept
                                ' until its attributes have been copied across. This is why the
                                ' copy must come before the delete.
                                hw.Rename(entry.Dataset, "tmp")
                                Dim [cType] As New Identifiers.CompoundTypeDefinition
                                ' The Date field is sized to the longest converted date string, so
                                ' no string is truncated.
                                [cType].AddStringField("Date", (From dt In dtStrs Select dt.Length).Max)
                                [cType].AddField(Of Double)("Simulation Time")
                                [cType].AddField(Of Single)("Value")
                                ' The row count comes from vals, on the assumption that vals and
                                ' dts have the same length.
                                hw.Create1DCompoundDataset(entry.Dataset, vals.Count, [cType])
                                Using cw = New CompoundWriter(hw, entry.Dataset, vals.Count)
                                    cw.WriteColumn(0, dtStrs)
                                    cw.WriteColumn(1, tos)
                                    cw.WriteColumn(2, vals.ToArray)
                                End Using
                                hw.CopyAttributesTo("tmp", entry.Dataset)
                                hw.Delete("tmp")
                                ' Units and type are written after the copied attributes, so they
                                ' replace any stale values that came from "tmp".
                                hw.WriteAttribute(entry.Dataset, "Data Units", ts1.UnitString)
                                hw.WriteAttribute(entry.Dataset, "Data Type", ts1.DataType)
                            End If
                        End If
                    Next
                ElseIf dataType = "Paired Data" Then
                    Dim tS = MetParser.TryParsePointPairedData(hw, (From entry In entries Select entry.Dataset).ToList, prog)
                    For i = 0 To tS.Count - 1
                        Dim pd = tS(i)
                        If pd IsNot Nothing Then
                            Dim entry = entries(i)
                            ' Values are written only into a paired-data dataset that has zero
                            ' rows, which leaves existing rows untouched. The column units are
                            ' updated either way.
                            If hw.GetDatasetDimensions(entry.Dataset)(0) = 0 Then
                                Using cw = New CompoundWriter(hw, entry.Dataset, pd.TotalCount)
                                    cw.WriteColumn(0, pd.XValues.ToArray)
                                    cw.WriteColumn(1, pd.YValues.ToArray)
                                End Using
                            End If
                            hw.WriteAttribute(entry.Dataset, "Column Data Units", {pd.XUnitString, pd.YUnitString})
                        End If
                    Next
                ElseIf dataType = "Constant" Then
                    ' Do nothing
                Else
                    ' Unknown types are reported but do not stop the loop or change the True
                    ' result.
                    prog.ReportError($"{dataType.InSingleQuotes} data type not recognized.")
                End If
            Next
        End Using

        Return True
    End Function
End Class
