' Reads and writes the upstream and downstream abutment profiles of structures in an HDF group,
' using two datasets. One is an attributes table with one row per abutment; the other is a single
' two-column Single array holding the points of every profile. Each attributes row names its
' structure ID and the start index and point count of its upstream and downstream profiles within
' that array. On write, all upstream profiles come first and downstream profiles follow, with
' downstream start indices shifted past the upstream block. On read, rows are grouped into lists
' by structure ID in row order, so one structure can hold several abutments.
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility.Extensions

Namespace Structures
''' <summary>
''' Read and Write abutment profiles related to a structure
''' </summary>
''' <remarks>
''' This is how abutments are currently stored in the Rashdf.cpp file
''' </remarks>
Public Class AbutmentData
    Private Const AttributesDatasetName = "Abutment Attributes"
    Private Const ProfilesDatasetName = "Abutment Data"
    Private Const StructIDColumn = "Structure ID"
    Private Const UpstreamStartColumn = "US Profile (Index)"
    Private Const UpstreamCountColumn = "US Profile (Count)"
    Private Const DownstreamStartColumn = "DS Profile (Index)"
    Private Const DownstreamCountColumn = "DS Profile (Count)"

    ''' <summary>
    ''' Either profile may be Nothing when ReadCollection finds no profile dataset.
    ''' </summary>
    Public UpstreamProfile As Profile
    Public DownstreamProfile As Profile

    Public Sub New(usPf As Profile, dsPf As Profile)
        UpstreamProfile = usPf
        DownstreamProfile = dsPf
    End Sub

    ''' <summary>
    ''' Read abutment profiles from the HDF structures/abutments
    ''' </summary>
    ''' <param name="h5Group">The group containing both the attributes table and the profile dataset</param>
    Public Shared Function ReadCollection(hr As H5Reader, h5Group As String) As Dictionary(Of Integer, List(Of AbutmentData))
        Dim abutmentCollection As New Dictionary(Of Integer, List(Of AbutmentData))
        Dim attrPath = $"{h5Group}/{AttributesDatasetName}"
        Dim profilePath = $"{h5Group}/{ProfilesDatasetName}"
        ' A missing attributes table yields an empty dictionary, while a table lacking any of the
        ' five columns makes the function return Nothing, so callers must handle both results.
        If Not hr.ExistsAsDataset(attrPath) Then Return abutmentCollection
        Dim attrTable = hr.ReadCompoundDataset(attrPath)
        Dim StructIDs = attrTable.GetColumn(Of Integer)(StructIDColumn)
        Dim upstreamStartIDs = attrTable.GetColumn(Of Integer)(UpstreamStartColumn)
        Dim upstreamCounts = attrTable.GetColumn(Of Integer)(UpstreamCountColumn)
        Dim downstreamStartIDs = attrTable.GetColumn(Of Integer)(DownstreamStartColumn)
        Dim downstreamCounts = attrTable.GetColumn(Of Integer)(DownstreamCountColumn)

        If StructIDs Is Nothing OrElse
            upstreamStartIDs Is Nothing OrElse
            upstreamCounts Is Nothing OrElse
            downstreamStartIDs Is Nothing OrElse
            downstreamCounts Is Nothing Then Return Nothing

        Dim profileVals As Single(,) = Nothing
        Dim upstreamProfiles As List(Of Profile) = Nothing
        Dim downstreamProfiles As List(Of Profile) = Nothing
        If hr.ExistsAsDataset(profilePath) Then
            hr.ReadDataset(profilePath, profileVals)
            ' The same point array is sliced twice, once by the upstream start/count columns and
            ' once by the downstream ones, and each result is indexed by attributes row below.
            upstreamProfiles = Profile.FromInfoValues(profileVals, upstreamStartIDs, upstreamCounts)
            downstreamProfiles = Profile.FromInfoValues(profileVals, downstreamStartIDs, downstreamCounts)
        End If

        For i = 0 To StructIDs.Length - 1
            Dim StructID = StructIDs(i)
            Dim usProfile As Profile = Nothing
            Dim dsProfile As Profile = Nothing
            ' Row i of the attributes table pairs the i-th upstream profile with the i-th
            ' downstream profile.
            If upstreamProfiles IsNot Nothing Then usProfile = upstreamProfiles.Item(i)
            If downstreamProfiles IsNot Nothing Then dsProfile = downstreamProfiles.Item(i)
            Dim abutData = New AbutmentData(usProfile, dsProfile)
            Dim structureAbutments As List(Of AbutmentData) = Nothing
            ' Rows that share a structure ID are appended to one list in table order; e.g. rows
            ' with IDs 4, 4, 7 give key 4 with two abutments and key 7 with one.
            If Not abutmentCollection.TryGetValue(StructID, structureAbutments) Then
                structureAbutments = New List(Of AbutmentData)
                abutmentCollection.Item(StructID) = structureAbutments
            End If
            structureAbutments.Add(abutData)
        Next
        Return abutmentCollection
    End Function

    ''' <summary>
    ''' Write the abutment profiles to the HDF structures/abutments.
    ''' </summary>
    ''' <param name="h5Group">The group path to write to.</param>
    ''' <param name="abutmentMap">Abutment profiles in an array that maps to the structures.</param>
    Public Shared Sub WriteCollection(hw As H5Writer, h5Group As String, abutmentMap() As List(Of AbutmentData))
        ' The index into abutmentMap is written as the structure ID, and Nothing or empty entries
        ' contribute no rows.
        Dim attrPath = $"{h5Group}/{AttributesDatasetName}"
        Dim profilePath = $"{h5Group}/{ProfilesDatasetName}"

        ' Both early exits use this, so writing an empty collection removes earlier abutment
        ' datasets instead of leaving them in the group.
        Dim removeDatasets = Sub()
                                 If hw.ExistsAsDataset(attrPath) Then hw.Delete(attrPath)
                                 If hw.ExistsAsDataset(profilePath) Then hw.Delete(profilePath)
                             End Sub

        If abutmentMap.Length = 0 Then
            removeDatasets.Invoke
            Return
        End If
        ' The list is flattened in structure order and then abutment order. The attribute loop at
        ' the end walks the same order, so its i_abutment index lines up with the start and length
        ' arrays built from this list.
        Dim allAbutments = abutmentMap.Where(Function(ab) ab IsNot Nothing).SelectMany(Of AbutmentData)(Function(s) s).ToList
        If allAbutments.Count = 0 Then
            removeDatasets.Invoke
            Return
        End If
        If Not hw.ExistsAsGroup(h5Group) Then
            hw.CreateGroup(h5Group)
        End If

        Dim upstreamProfiles = allAbutments.Select(Function(ab) ab.UpstreamProfile).ToList
        Dim usInfoProfileVals As Single(,) = Nothing
        Dim usStartIDs() As Integer = Nothing
        Dim usLengths() As Integer = Nothing
        Profile.ToInfoValues(upstreamProfiles, usStartIDs, usLengths, usInfoProfileVals)

        Dim downstreamProfiles = allAbutments.Select(Function(ab) ab.DownstreamProfile).ToList
        Dim dsInfoProfileVals As Single(,) = Nothing
        Dim dsStartIDs() As Integer = Nothing
        Dim dsLengths() As Integer = Nothing
        Profile.ToInfoValues(downstreamProfiles, dsStartIDs, dsLengths, dsInfoProfileVals)

        ' Downstream start indices are shifted past the upstream block, which ends at the last
        ' upstream start plus its length. E.g. upstream starts 0 and 3 with lengths 3 and 4 end at
        ' 7, so downstream starts 0 and 5 become 7 and 12.
        Dim usStartOffset As Integer = 0
        If usStartIDs.Length > 0 Then
            usStartOffset = usStartIDs.Last + usLengths.Last
        End If

        For i = 0 To dsStartIDs.Count - 1
            dsStartIDs(i) += usStartOffset
        Next

        Dim usValueCount = usInfoProfileVals.GetLength(0)
        Dim dsValueCount = dsInfoProfileVals.GetLength(0)
        ' The combined array has one row per profile point, upstream points first and then
        ' downstream, and each row's two Single columns are copied unchanged.
        Dim allProfileVals(usValueCount + dsValueCount - 1, 1) As Single

        For i = 0 To usValueCount - 1
            allProfileVals(i, 0) = usInfoProfileVals(i, 0)
            allProfileVals(i, 1) = usInfoProfileVals(i, 1)
        Next
        For i = 0 To dsValueCount - 1
            allProfileVals(i + usValueCount, 0) = dsInfoProfileVals(i, 0)
            allProfileVals(i + usValueCount, 1) = dsInfoProfileVals(i, 1)
        Next

        ' The profile dataset is written only when there is at least one point.
        If allProfileVals.GetLength(0) > 0 Then
            hw.WriteArray(profilePath, allProfileVals)
        End If

        Dim attrTableDef As New Identifiers.CompoundTypeDefinition
        attrTableDef.AddField(Of Integer)(StructIDColumn)
        attrTableDef.AddField(Of Integer)(UpstreamStartColumn)
        attrTableDef.AddField(Of Integer)(UpstreamCountColumn)
        attrTableDef.AddField(Of Integer)(DownstreamStartColumn)
        attrTableDef.AddField(Of Integer)(DownstreamCountColumn)
        ' The attributes table is created here and then filled one element at a time in the loop
        ' below.
        hw.Create1DCompoundDataset(attrPath, 10, attrTableDef)

        Dim i_abutment = 0
        For iStructure = 0 To abutmentMap.Length - 1
            Dim abutments = abutmentMap(iStructure)
            If abutments.IsNullOrEmpty Then Continue For
            For iAbutment = 0 To abutments.Count - 1
                Dim curAbutment = abutments.Item(iAbutment)
                ' Each row stores the structure's index in abutmentMap as its ID, followed by the
                ' upstream and downstream start and count for this abutment.
                hw.AddCompoundElement(attrPath, iStructure, usStartIDs(i_abutment), usLengths(i_abutment), dsStartIDs(i_abutment), dsLengths(i_abutment))
                i_abutment += 1
            Next
        Next
    End Sub
End Class
End Namespace
