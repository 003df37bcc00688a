' Describes the output profiles of one results block in an HDF5 results file: their names,
' optional simulation times and OLE-automation dates, and compute step durations. The Shared Read
' functions build an instance from the steady, unsteady or uncertainty layouts. The
' Get*DatasetPath functions compose HDF5 paths beneath the block, and ClosestProfileIndex maps a
' requested profile name to an index or to a Max/Min sentinel. StreamOut and StreamIn serialise
' the name and time arrays in a fixed order.
Imports Utility.Extensions
Imports Utility.Extensions.BinaryReaderWriterExtensions
Imports Utility.Systems
Imports System.Runtime.InteropServices
Imports System.IO

Public Class TimeProfile
    Implements IStreamableObject
    'For a specific RAS Mapper map layer
    Public BlockName As String 'in 2D, this is the mesh name or the SA/2D Connection name
    Public SimulationTimes As Double() 'Times in hours or days since the simulation start date (depends on the sim)
    Public ProfileDates As Double() 'OAdates, if any
    Public ProfileNames As String() 'Date profiles, string, unique 
    Public ComputeTimeSteps As Single() 'Duration of compute at each profile (for units of wall time)
    ''' <summary>
    ''' Zero when ProfileNames has not been read.
    ''' </summary>
    Public ReadOnly Property ProfileCount As Integer
        Get
            If ProfileNames Is Nothing Then Return 0
            Return ProfileNames.Length
        End Get
    End Property
    ''' <summary>
    ''' Gives one date per profile name, each being simStart plus SimulationTimes(i) taken as days,
    ''' so 1.5 is a day and twelve hours later. If SimulationTimes is empty, the dates keep their
    ''' default value; otherwise SimulationTimes needs at least as many entries as ProfileNames.
    ''' </summary>
    Public Function GetDateTimes(simStart As Date) As Date()
        Dim datesLen As Integer = 0
        If ProfileNames IsNot Nothing Then datesLen = ProfileNames.Length
        Dim d As Date() = New Date(datesLen - 1) {}
        If SimulationTimes.IsNullOrEmpty Then Return d
        For i As Integer = 0 To datesLen - 1
            d(i) = simStart + TimeSpan.FromDays(SimulationTimes(i))
        Next
        Return d
    End Function
    ''' <summary>
    ''' The special names are compared without regard to case: "Max" or "Max WS" gives
    ''' Integer.MaxValue and "Min" or "Min WS" gives Integer.MinValue, as sentinels rather than
    ''' indices. Without ProfileDates, an exact name match gives its index and an unknown name falls
    ''' back to 0. With dates, the DSS nearest-date lookup decides. No profiles gives -1.
    ''' </summary>
    Public Function ClosestProfileIndex(profileName As String) As Integer
        If ProfileNames.IsNullOrEmpty Then Return -1
        'special cases: Max and Min: return those
        If profileName.ToLowerInvariant <> "Max".ToLowerInvariant AndAlso profileName.ToLowerInvariant <> "Max WS".ToLowerInvariant Then
            If profileName.ToLowerInvariant <> "Min".ToLowerInvariant AndAlso profileName.ToLowerInvariant <> "Min WS".ToLowerInvariant Then
                If ProfileDates Is Nothing Then
                    Dim idx As Integer = Array.IndexOf(ProfileNames, profileName)
                    If idx = -1 Then Return 0
                    Return idx
                Else
                    'Typically, this is a transient profile (not steady state like Max or Min), so look for the closest date
                    Return RasMapperLib.Utilities.DSS.NearestDSSDateIndex(ProfileNames, profileName)
                End If
            Else
                Return Integer.MinValue
            End If
        Else
            Return Integer.MaxValue
        End If
    End Function
    ''' <summary>
    ''' The three path builders differ only in the results root chosen by compute method and in the
    ''' trailing element folder; an unknown method yields an empty string rather than an error.
    ''' </summary>
    Public Function GetXSDatasetPath(hydrType As RASResults.HydraulicsComputeMethod, varname As String) As String
        Select Case hydrType
            Case RASResults.HydraulicsComputeMethod.Steady
                Return "Results/Steady/Output/Output Blocks/" & BlockName & "/Unsteady Time Series/Cross Sections/" & varname
            Case RASResults.HydraulicsComputeMethod.Quasi
                Return "Results/Sediment/Output Blocks/" & BlockName & "/Unsteady Time Series/Cross Sections/" & varname
            Case RASResults.HydraulicsComputeMethod.Unsteady
                Return "Results/Unsteady/Output/Output Blocks/" & BlockName & "/Unsteady Time Series/Cross Sections/" & varname
            Case Else : Return ""
        End Select
    End Function
    Public Function GetSADatasetPath(hydrType As RASResults.HydraulicsComputeMethod, varname As String) As String
        Select Case hydrType
            Case RASResults.HydraulicsComputeMethod.Steady
                Return "Results/Steady/Output/Output Blocks/" & BlockName & "/Unsteady Time Series/Storage Areas/" & varname
            Case RASResults.HydraulicsComputeMethod.Quasi
                Return "Results/Sediment/Output Blocks/" & BlockName & "/Unsteady Time Series/Storage Areas/" & varname
            Case RASResults.HydraulicsComputeMethod.Unsteady
                Return "Results/Unsteady/Output/Output Blocks/" & BlockName & "/Unsteady Time Series/Storage Areas/" & varname
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>
    ''' Only unsteady results have 2D series here, as in GetSA2DDatasetPath; steady and quasi
    ''' methods throw NotSupportedException.
    ''' </summary>
    Public Function Get2DDatasetPath(hydrType As RASResults.HydraulicsComputeMethod, meshName As String, varname As String) As String
        Select Case hydrType
            Case RASResults.HydraulicsComputeMethod.Steady
                Throw New NotSupportedException
            Case RASResults.HydraulicsComputeMethod.Quasi
                Throw New NotSupportedException
            Case RASResults.HydraulicsComputeMethod.Unsteady
                Return "Results/Unsteady/Output/Output Blocks/" & BlockName & "/Unsteady Time Series/2D Flow Areas/" & meshName & "/" & varname
            Case Else : Return ""
        End Select
    End Function
    Public Function GetSA2DDatasetPath(hydrType As RASResults.HydraulicsComputeMethod, sa2DConnectionName As String, varname As String) As String
        Select Case hydrType
            Case RASResults.HydraulicsComputeMethod.Steady
                Throw New NotSupportedException
            Case RASResults.HydraulicsComputeMethod.Quasi
                Throw New NotSupportedException
            Case RASResults.HydraulicsComputeMethod.Unsteady
                Return "Results/Unsteady/Output/Output Blocks/" & BlockName & "/Unsteady Time Series/SA 2D Area Conn/" & sa2DConnectionName & "/" & varname
            Case Else : Return ""
        End Select
    End Function
    ''' <summary>
    ''' Returns Nothing when timeFolder is not a group; otherwise a profile is returned, possibly
    ''' with no names.
    ''' </summary>
    Public Shared Function ReadUnsteadyTimeProfile(hr As H5Assist.VB.H5Reader, timeFolder As String, blockName As String) As TimeProfile
        'timefolder should be "Results/Unsteady/Output/Output Blocks/Base Output/Unsteady Time Series/"
        If Not hr.ExistsAsGroup(timeFolder) Then Return Nothing

        Dim prof As New TimeProfile
        prof.BlockName = blockName
        Dim dataTimeStamp As String = timeFolder & "/" & "Time Date Stamp"
        Dim dataTimeStamp_ms As String = timeFolder & "/" & "Time Date Stamp (ms)"
        Dim dataTimeStep As String = timeFolder & "/" & "Time Step"
        ' A one-element placeholder: if neither timestamp dataset is read, it still holds a single
        ' Nothing, which the check below turns into an empty array.
        prof.ProfileNames = New String(0) {}
        If hr.ExistsAsDataset(dataTimeStamp_ms) Then
            H5ReadStringColumn(hr, dataTimeStamp_ms, prof.ProfileNames)
            ' The flag becomes True as soon as a non-empty name of at least four characters does
            ' not end in ":000". Only when no such name exists are the millisecond stamps replaced
            ' by the plain "Time Date Stamp" dataset, if that dataset is present.
            Dim allEndIn_000 As Boolean = False
            For i As Integer = 0 To prof.ProfileNames.Length - 1
                Dim nm = prof.ProfileNames(i)
                If Not String.IsNullOrEmpty(nm) Then
                    If nm.Length >= 4 Then
                        If nm.Substring(nm.Length - 4, 4) <> ":000" Then
                            allEndIn_000 = True
                        End If
                    End If
                End If
            Next
            If Not allEndIn_000 AndAlso hr.ExistsAsDataset(dataTimeStamp) Then
                H5ReadStringColumn(hr, dataTimeStamp, prof.ProfileNames)
            End If
        ElseIf hr.ExistsAsDataset(dataTimeStamp) Then
            H5ReadStringColumn(hr, dataTimeStamp, prof.ProfileNames)
        End If
        If hr.ExistsAsDataset(dataTimeStep) Then hr.ReadDataset(dataTimeStep, prof.ComputeTimeSteps)

        If (prof.ProfileNames.Count = 1 AndAlso prof.ProfileNames(0) Is Nothing) Then
            prof.ProfileNames = New String() {}
        End If

        'For transient results, this dataset is the time since the sim's start date. Steady/Base results will not exist.
        Dim profTimeHours As String = timeFolder & "/" & "Time"
        ' A single-zero placeholder. It stays that way when the "Time" dataset is absent or there
        ' are no names, and ProfileDates then stays Nothing, which ClosestProfileIndex treats as
        ' lookup by name only.
        prof.SimulationTimes = New Double(0) {}
        If hr.ExistsAsDataset(profTimeHours) Then
            If Not prof.ProfileNames.IsNullOrEmpty Then
                hr.ReadDataset(profTimeHours, prof.SimulationTimes)

                ' Each ProfileDates entry is the first profile's parsed date as an OA date in days
                ' plus SimulationTimes(i) in days; e.g. 0.25 gives six hours after the first
                ' profile's date. The loop expects the Time dataset to have at least one entry per
                ' profile name.
                Dim firstDateOA As Double = Utilities.DSS.ConvertFromDSSDateTime(prof.ProfileNames.First).ToOADate
                ReDim prof.ProfileDates(prof.ProfileNames.Count - 1)
                For i = 0 To prof.ProfileNames.Count - 1
                    prof.ProfileDates(i) = firstDateOA + prof.SimulationTimes(i)
                Next
            End If
        End If
        Return prof
    End Function
    ''' <summary>
    ''' The result is keyed by output block group name. Blocks without an "Unsteady Time Series"
    ''' group are skipped, and Nothing is returned only when outputBlockFolder itself is missing.
    ''' </summary>
    Public Shared Function ReadAllUnsteady(hr As H5Assist.VB.H5Reader, outputBlockFolder As String) As Dictionary(Of String, TimeProfile)
        If Not hr.ExistsAsGroup(outputBlockFolder) Then Return Nothing
        Dim d As New Dictionary(Of String, TimeProfile)
        'SUBSTITUTE THE OUTPUT BLOCK FOR BASE OUTPUT
        Dim outputBlocks As List(Of String) = hr.GetGroupNames(outputBlockFolder) 'expecting Base Ouput to be the only member here.
        For Each ob In outputBlocks
            Dim timesFolder As String = outputBlockFolder & "/" & ob & "/" & "Unsteady Time Series"
            If Not hr.ExistsAsGroup(timesFolder) Then Continue For
            Dim prof As TimeProfile = ReadUnsteadyTimeProfile(hr, timesFolder, ob)
            If prof IsNot Nothing Then d(ob) = prof
        Next
        Return d
    End Function
    ''' <summary>
    ''' Only the profile names are set; times, dates and compute steps stay Nothing. Returns Nothing
    ''' when there is no "Profile Names" dataset.
    ''' </summary>
    Public Shared Function ReadSteady(hr As H5Assist.VB.H5Reader, baseFolder As String) As TimeProfile
        Dim profile As New TimeProfile

        'This is all there is for Max/Min WS: This dataset contains the Max WS and Min WS profile names.
        Dim dataPNs As String = baseFolder & "/" & "Profile Names"
        If hr.ExistsAsDataset(dataPNs) Then
            H5ReadStringColumn(hr, dataPNs, profile.ProfileNames)
            Return profile
        End If
        Return Nothing
    End Function
    Public Shared Function ReadUncertainty(hr As H5Assist.VB.H5Reader, uncertaintyDataset As String) As TimeProfile
        Dim profile As New TimeProfile

        'All we need to read is the first dimension of the "Hydraulic Variables" dataset. 
        'The number of runs in the file.
        If Not hr.ExistsAsDataset(uncertaintyDataset) Then Return Nothing
        Dim dims = hr.GetDatasetDimensions(uncertaintyDataset)
        ' One made-up name per run along the first dimension, numbered from zero: Run0, Run1 and
        ' so on.
        profile.ProfileNames = New String(CInt(dims(0)) - 1) {}
        For i As Integer = 0 To profile.ProfileNames.Count - 1
            profile.ProfileNames(i) = "Run" & Format(i)
        Next
        Return profile
    End Function

    ''' <summary>
    ''' Reads a string column from a 1-D dataset, or from the first row of a 2-D dataset, trimming
    ''' each entry; any other rank leaves col unchanged.
    ''' </summary>
    Private Shared Sub H5ReadStringColumn(hr As H5Assist.VB.H5Reader, ds As String, ByRef col As String())
        Dim nDims = hr.GetDatasetNDims(ds)
        If nDims = 1 Then
            ReDim col(0)
            hr.ReadDataset(ds, col)
            For i As Integer = 0 To col.Count - 1
                col(i) = col(i).Trim
            Next
        ElseIf nDims = 2 Then
            Dim data(0, 0) As String
            hr.ReadDataset(ds, data)
            ReDim col(data.GetUpperBound(1))
            For i As Integer = 0 To data.GetUpperBound(1)
                col(i) = data(0, i).Trim
            Next
        End If
    End Sub

    ''' <summary>
    ''' Only the times, dates and names are written, in this order, and StreamIn must read them back
    ''' in the same order; BlockName and ComputeTimeSteps are not carried.
    ''' </summary>
    Public Sub StreamOut(bw As BinaryWriter) Implements IStreamableObject.StreamOut
        Utility.Systems.Pipe.WriteArray(bw, SimulationTimes)
        Utility.Systems.Pipe.WriteArray(bw, ProfileDates)
        bw.WriteArrayString(ProfileNames)
    End Sub

    Public Sub StreamIn(br As BinaryReader) Implements IStreamableObject.StreamIn
        SimulationTimes = Utility.Systems.Pipe.ReadArray(Of Double)(br)
        ProfileDates = Utility.Systems.Pipe.ReadArray(Of Double)(br)
        ProfileNames = br.ReadArrayString
    End Sub
End Class
