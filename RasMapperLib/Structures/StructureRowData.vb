Imports H5Assist.Identifiers
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer

Namespace Structures
''' <summary>
''' One row of a per-structure table of the geometry file. Every field of the row is kept as read,
''' so the table is written back whole; the "Structure ID" field ties the row to its structure.
''' </summary>
Public MustInherit Class StructureRowData
    Private Const StructIDColumn = "Structure ID"

    Public ReadOnly Property Fields As New List(Of CompoundFieldDefinition)
    Public ReadOnly Property Values As New List(Of Object)

    ''' <summary>
    ''' Rows grouped by structure ID, in file order. A missing table gives an empty dictionary.
    ''' </summary>
    Protected Shared Function ReadRows(Of T As {StructureRowData, New})(hr As H5Reader, path As String) As Dictionary(Of Integer, List(Of T))
        Dim result As New Dictionary(Of Integer, List(Of T))
        If Not hr.ExistsAsDataset(path) Then Return result
        Dim columns = hr.ReadCompoundElements(path)
        Dim ids = columns.FirstOrDefault(Function(kv) kv.Key.Name = StructIDColumn).Value
        If ids Is Nothing Then Return result
        For i = 0 To ids.Length - 1
            Dim row As New T()
            For Each kv In columns
                row.Fields.Add(kv.Key)
                row.Values.Add(kv.Value.GetValue(i))
            Next
            Dim sID = CInt(ids.GetValue(i))
            Dim rows As List(Of T) = Nothing
            If Not result.TryGetValue(sID, rows) Then
                rows = New List(Of T)
                result(sID) = rows
            End If
            rows.Add(row)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes the rows of every structure, the position in rowMap being the structure ID. With no
    ''' rows the old table is removed.
    ''' </summary>
    Protected Shared Sub WriteRows(Of T As StructureRowData)(hw As H5Writer, h5Group As String, path As String, rowMap() As List(Of T))
        If hw.ExistsAsDataset(path) Then hw.Delete(path)
        Dim first = rowMap.Where(Function(l) l IsNot Nothing).SelectMany(Function(l) l).FirstOrDefault()
        If first Is Nothing Then Return
        If Not hw.ExistsAsGroup(h5Group) Then hw.CreateGroup(h5Group)
        Dim def As New CompoundTypeDefinition
        For Each f In first.Fields
            def.AddField(f)
        Next
        hw.Create1DCompoundDataset(path, 10, def)
        Dim idIndex = def.ColumnIndex(StructIDColumn)
        For iStructure = 0 To rowMap.Length - 1
            If rowMap(iStructure) Is Nothing Then Continue For
            For Each row In rowMap(iStructure)
                Dim vals = row.Values.ToArray()
                If idIndex >= 0 Then vals(idIndex) = iStructure
                hw.AddCompoundElement(path, vals)
            Next
        Next
    End Sub
End Class

''' <summary>
''' Pier rows of a structure ("Pier Attributes" under the structures group).
''' </summary>
Public Class PierData : Inherits StructureRowData
    Private Const AttributesDatasetName = "Pier Attributes"

    Public Shared Function ReadCollection(hr As H5Reader, h5Group As String) As Dictionary(Of Integer, List(Of PierData))
        Return ReadRows(Of PierData)(hr, $"{h5Group}/{AttributesDatasetName}")
    End Function

    Public Shared Sub WriteCollection(hw As H5Writer, h5Group As String, pierMap() As List(Of PierData))
        WriteRows(hw, h5Group, $"{h5Group}/{AttributesDatasetName}", pierMap)
    End Sub
End Class

''' <summary>
''' Bridge coefficient rows of a structure ("Bridge Coefficient Attributes" under the structures group).
''' </summary>
Public Class BridgeCoefficientData : Inherits StructureRowData
    Private Const AttributesDatasetName = "Bridge Coefficient Attributes"

    Public Shared Function ReadCollection(hr As H5Reader, h5Group As String) As Dictionary(Of Integer, List(Of BridgeCoefficientData))
        Return ReadRows(Of BridgeCoefficientData)(hr, $"{h5Group}/{AttributesDatasetName}")
    End Function

    Public Shared Sub WriteCollection(hw As H5Writer, h5Group As String, coefMap() As List(Of BridgeCoefficientData))
        WriteRows(hw, h5Group, $"{h5Group}/{AttributesDatasetName}", coefMap)
    End Sub
End Class
End Namespace
