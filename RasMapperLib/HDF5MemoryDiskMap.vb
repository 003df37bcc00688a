' Maps DataTable columns to the fields of a one-dimensional HDF5 compound dataset, both for
' loading and for saving. Each Add call records closures: one for reading and, index-aligned
' across three lists, a disk column name, a schema step and a data step for writing. Write first
' runs every schema step to build the compound type, then creates the dataset and runs the data
' steps in the same order. Types outside the built-in numeric, Boolean and String set go to disk
' as strings through serializers registered in shared dictionaries, which must be registered
' before the matching Add call.
Imports System.Runtime.CompilerServices
Imports H5Assist
Imports H5Assist.Identifiers

Public Class HDF5MemoryDiskMap
    ''' <summary>
    ''' Read closures are kept apart from the write lists, so a map can load columns without having
    ''' the same write layout.
    ''' </summary>
    Private ReadOnly _readExecutions As New List(Of Action(Of DataTable, Dictionary(Of CompoundFieldDefinition, Array)))
    ''' <summary>
    ''' Entry i here, in _writeExecutions and in _writeColumnNames all describe the same disk
    ''' column, and Merge and Write rely on that alignment.
    ''' </summary>
    Private ReadOnly _preWriteExecutions As New List(Of Action(Of DataTable, CompoundTypeDefinition))
    Private ReadOnly _writeExecutions As New List(Of Action(Of VB.CompoundWriter, DataTable, Type))
    Private ReadOnly _writeColumnNames As New List(Of String)

    ''' <summary>
    ''' These registries are shared by every map instance and keyed by the in-memory column type, so
    ''' one registration affects all maps.
    ''' </summary>
    Private Shared _serializers As New Dictionary(Of Type, Func(Of Object, String))
    Private Shared _deserializers As New Dictionary(Of Type, Func(Of String, Object))
    Private Shared _maxStringLengths As New Dictionary(Of Type, Integer)

    Public Shared Sub SetTypeConverter(Of TMemory, TDisk As Structure)()
        Throw New NotImplementedException
    End Sub

    Public Shared Sub SetTypeSerializer(Of TMemory)(serializer As Func(Of Object, String),
                                                    deserializer As Func(Of String, Object),
                                                    Optional maxStrLen As Integer = -1)
        SetTypeSerializer(GetType(TMemory), serializer, deserializer, maxStrLen)
    End Sub

    Public Shared Sub SetTypeSerializer(t As Type, serializer As Func(Of Object, String),
                                        deserializer As Func(Of String, Object),
                                        Optional maxStrLen As Integer = -1)
        ' Registering the same type again replaces the earlier functions.
        _serializers(t) = serializer
        _deserializers(t) = deserializer
        ' A length of zero or less is not stored, so MaxStringLength measures the serialized
        ' values for that type on each save.
        If maxStrLen > 0 Then
            _maxStringLengths(t) = maxStrLen
        End If
    End Sub

    Public Sub Add(memoryColumnName As String,
                   diskColumnName As String,
                   colType As Type,
                   outputMessageIfNotFound As Boolean)

        ' Create an execution for reading the disk column on load
        _readExecutions.Add(Sub(dt, columns) TryFillField(dt, columns, memoryColumnName, diskColumnName, outputMessageIfNotFound))

        ' Create execution for writing the disk column on save
        _writeColumnNames.Add(diskColumnName)

        ' The type given here fixes the disk type. Nulls are written as 0 or False for integer and
        ' Boolean types, but as NaN for Single and Double, which TryFillField turns back into
        ' DBNull on load.
        If colType = GetType(Int32) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of Integer)(diskColumnName))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteField(Of Integer)(dt, hcw, memoryColumnName, diskColumnName, 0))
        ElseIf colType = GetType(Int16) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of Short)(diskColumnName))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteField(Of Short)(dt, hcw, memoryColumnName, diskColumnName, 0))
        ElseIf colType = GetType(Byte) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of Byte)(diskColumnName))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteField(Of Byte)(dt, hcw, memoryColumnName, diskColumnName, 0))
        ElseIf colType = GetType(Boolean) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of Boolean)(diskColumnName))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteField(Of Boolean)(dt, hcw, memoryColumnName, diskColumnName, False))
        ElseIf colType = GetType(Int64) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of Long)(diskColumnName))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteField(Of Long)(dt, hcw, memoryColumnName, diskColumnName, 0))
        ElseIf colType = GetType(Single) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of Single)(diskColumnName))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteField(Of Single)(dt, hcw, memoryColumnName, diskColumnName, Single.NaN))
        ElseIf colType = GetType(Double) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of Double)(diskColumnName))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteField(Of Double)(dt, hcw, memoryColumnName, diskColumnName, Double.NaN))
        ElseIf colType = GetType(String) Then
            ' The string field width is measured from the table at save time, not when Add is
            ' called.
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddStringField(diskColumnName, MaxStringLength(dt, memoryColumnName)))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteStringField(dt, hcw, memoryColumnName, diskColumnName))
        ElseIf _serializers.ContainsKey(colType) Then
            _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddStringField(diskColumnName, MaxStringLength(dt, memoryColumnName)))
            _writeExecutions.Add(Sub(hcw, dt, type) TryWriteStringField(dt, hcw, memoryColumnName, diskColumnName))
        Else
            ' Any other type throws here instead of being mapped.
            Throw New NotImplementedException
        End If
    End Sub

    Private Sub AutoInitializeSerializableEnums(colType As Type)

    End Sub

    Public Sub AddWriteOnly(Of T As Structure)(diskColumnName As String, writeValue As Func(Of Integer, T))
        _writeColumnNames.Add(diskColumnName)

        _preWriteExecutions.Add(Sub(dt, ctd) ctd.AddField(Of T)(diskColumnName))
        _writeExecutions.Add(
                Sub(hcw, dt, type)
                    ' A disk column missing from the compound type is skipped silently.
                    Dim columnIndex = hcw.DataType.ColumnIndex(diskColumnName)
                    If columnIndex = -1 Then Return

                    ' writeValue receives the row index, from 0 to Rows.Count - 1, and the array
                    ' length matches the dataset length given in Write.
                    Dim results(0 To dt.Rows.Count - 1) As T
                    For i = 0 To dt.Rows.Count - 1
                        results(i) = writeValue(i)
                    Next

                    hcw.WriteColumn(columnIndex, results)
                End Sub
            )
    End Sub

    Public Sub AddStringWriteOnly(diskColumnName As String, writeValue As Func(Of Integer, String))
        _writeColumnNames.Add(diskColumnName)

        _preWriteExecutions.Add(
                Sub(dt, ctd)
                    ' writeValue is called once here to size the field and again when writing, so
                    ' it must give strings of the same length, and never Nothing, on both passes.
                    Dim maxLen = 0
                    For i = 0 To dt.Rows.Count - 1
                        maxLen = Math.Max(maxLen, writeValue(i).Length)
                    Next

                    ctd.AddStringField(diskColumnName, maxLen)
                End Sub
            )
        _writeExecutions.Add(
                Sub(hcw, dt, type)
                    Dim columnIndex = hcw.DataType.ColumnIndex(diskColumnName)
                    If columnIndex = -1 Then Return

                    Dim results(0 To dt.Rows.Count - 1) As String
                    For i = 0 To dt.Rows.Count - 1
                        results(i) = writeValue(i)
                    Next

                    hcw.WriteColumn(columnIndex, results)
                End Sub
            )
    End Sub

    Public Sub Read(hr As VB.H5Reader, dataset As String, dt As DataTable)
        If _readExecutions.Count = 0 Then Return
        ' Rows are created only when the table starts empty. A table that already has rows is
        ' filled up to the shorter of the two lengths.
        Dim startRowCount = dt.Rows.Count
        Dim columns = hr.ReadCompoundElements(dataset)
        If columns.Count > 0 Then
            ' The length of the first disk array is taken as the row count for all fields. For
            ' example, reading 120 records into an empty table adds 120 blank rows before any
            ' field is filled.
            Dim diskColumnCount = columns.First().Value.Length
            If diskColumnCount <> startRowCount AndAlso startRowCount = 0 Then
                For i = 0 To diskColumnCount - 1
                    dt.Rows.Add(dt.NewRow)
                Next
            End If
        End If

        For i = 0 To _readExecutions.Count - 1
            _readExecutions(i).Invoke(dt, columns)
        Next
    End Sub

    Public Sub Write(hw As VB.H5Writer, dataset As String, dt As DataTable)
        If dt.Rows.Count = 0 Then Return
        ' The table must have rows, because an empty table returns before any dataset is created.
        If _preWriteExecutions.Count = 0 AndAlso _writeExecutions.Count = 0 Then Return
        Dim ctd As New CompoundTypeDefinition
        For i = 0 To _preWriteExecutions.Count - 1
            _preWriteExecutions(i).Invoke(dt, ctd)
        Next

        ' The dataset is created with the full compound type before the writer opens it, so every
        ' schema step must have run first.
        hw.Create1DCompoundDataset(dataset, dt.Rows.Count, ctd)

        Using hcw As New VB.CompoundWriter(hw, dataset, dt.Rows.Count)
            For i = 0 To _writeExecutions.Count - 1
                ' Field i of the compound type corresponds to data step i because both lists are
                ' filled by the same calls.
                _writeExecutions(i).Invoke(hcw, dt, ctd.Fields(i).Type)
            Next
        End Using
    End Sub

    Private Function TryFillField(dt As DataTable,
                                  columns As Dictionary(Of CompoundFieldDefinition, Array),
                                  dtColumnName As String,
                                  diskColumnName As String,
                                  outputMessageIfNotFound As Boolean) As Boolean

        Dim iColumn = dt.Columns.IndexOf(dtColumnName)
        If iColumn = -1 Then Return False

        Dim dtColumnType = dt.Columns(iColumn).DataType

        ' Look for the column in the table
        For Each kvp In columns
            ' Disk fields are matched by name, and the first match is the only one used.
            If kvp.Key.Name <> diskColumnName Then Continue For

            ' If found fill it
            Dim arr = kvp.Value
            ' Taking the minimum avoids indexing past either the disk array or the table. For
            ' example, 10 disk values and 8 rows fill 8 rows.
            Dim rowCount = Math.Min(arr.Length, dt.Rows.Count)
            ' Floating-point NaN is read back as DBNull, reversing the NaN fallback used when
            ' writing.
            If kvp.Key.Type Is GetType(Single) Then
                For iRow = 0 To rowCount - 1
                    Dim s = CSng(arr.GetValue(iRow))
                    If Single.IsNaN(s) Then
                        dt.Rows(iRow)(iColumn) = DBNull.Value
                    Else
                        dt.Rows(iRow)(iColumn) = s
                    End If
                Next
            ElseIf kvp.Key.Type Is GetType(Double) Then
                For iRow = 0 To rowCount - 1
                    Dim s = CDbl(arr.GetValue(iRow))
                    If Double.IsNaN(s) Then
                        dt.Rows(iRow)(iColumn) = DBNull.Value
                    Else
                        dt.Rows(iRow)(iColumn) = s
                    End If
                Next
            ElseIf _serializers.ContainsKey(dtColumnType) Then
                Dim deserializer = _deserializers(dtColumnType)
                For iRow = 0 To rowCount - 1
                    Dim s = CStr(arr.GetValue(iRow))
                    dt.Rows(iRow)(iColumn) = deserializer.Invoke(s)
                Next
            Else
                For iRow = 0 To rowCount - 1
                    dt.Rows(iRow)(iColumn) = arr.GetValue(iRow)
                Next
            End If
            ' Returns after the first matching field, so any later fields with the same name are
            ' ignored.
            Return True
        Next

        If outputMessageIfNotFound And Not SharedData.IsTestingUtility Then
        End If

        Return False
    End Function

    Private Function TryWriteField(Of T As Structure)(dt As DataTable,
                                                      hcw As VB.CompoundWriter,
                                                      dtColumnName As String,
                                                      diskColumnName As String,
                                                      Optional fallBackValue As T = Nothing) As Boolean

        Dim dtColumnIndex = dt.Columns.IndexOf(dtColumnName)

        If dtColumnIndex = -1 Then Return False

        Dim iDiskCol = hcw.DataType.ColumnIndex(diskColumnName)
        If iDiskCol = -1 Then Return False

        ' Create a typed array for the column data
        Dim arr(0 To dt.Rows.Count - 1) As T

        ' Fill data from datatable
        For iRow = 0 To dt.Rows.Count - 1
            Dim value = dt.Rows(iRow)(dtColumnIndex)
            ' Nothing and DBNull both become the fallback value, because an array of a structure
            ' type cannot hold a null.
            If value Is Nothing OrElse IsDBNull(value) Then
                arr(iRow) = fallBackValue
            Else
                arr(iRow) = CType(dt.Rows(iRow)(dtColumnIndex), T)
            End If
        Next

        ' Write column
        hcw.WriteColumn(Of T)(iDiskCol, arr)

        Return True
    End Function

    Private Function TryWriteStringField(dt As DataTable,
                                         hcw As VB.CompoundWriter,
                                         dtColumnName As String,
                                         diskColumnName As String) As Boolean
        Dim dtColumnIndex = dt.Columns.IndexOf(dtColumnName)
        If dtColumnIndex = -1 Then Return False

        Dim iDiskCol = hcw.DataType.ColumnIndex(diskColumnName)
        If iDiskCol = -1 Then Return False

        Dim colType = dt.Columns(dtColumnIndex).DataType
        Dim serializer As Func(Of Object, String) = Nothing
        If _serializers.ContainsKey(colType) Then
            serializer = _serializers(colType)
        End If

        Dim arr(0 To dt.Rows.Count - 1) As String
        For iRow = 0 To dt.Rows.Count - 1
            Dim value = dt.Rows(iRow)(dtColumnIndex)
            If serializer IsNot Nothing Then
                ' For an enum column the stored value is rebuilt as an enum instance, so the
                ' serializer receives the enum type rather than the raw number. DBNull is passed
                ' to it as Nothing.
                If colType.IsEnum Then
                    If IsDBNull(value) Then
                        value = Nothing
                    Else
                        Dim serializable = [Enum].ToObject(colType, value)
                        value = serializable
                    End If
                End If
                arr(iRow) = serializer.Invoke(value)
            Else
                ' Without a serializer, a value that is not a String, DBNull included, is written
                ' as Nothing.
                arr(iRow) = TryCast(value, String)
            End If

        Next

        hcw.WriteColumn(iDiskCol, arr)
        Return True
    End Function

    Private Function MaxStringLength(dt As DataTable, colName As String) As Integer
        Dim columnIndex = dt.Columns.IndexOf(colName)
        If columnIndex = -1 Then Return 0
        Dim colType = dt.Columns(columnIndex).DataType
        Dim serializer As Func(Of Object, String) = Nothing
        If _serializers.ContainsKey(colType) Then
            ' A fixed length registered for the type takes priority over measuring the data.
            If _maxStringLengths.ContainsKey(colType) Then
                Return _maxStringLengths(colType)
            End If
            serializer = _serializers(colType)
        End If

        Dim maxLength = 0
        For iRow = 0 To dt.Rows.Count - 1
            Dim value = dt.Rows(iRow)(columnIndex)
            ' Null cells add nothing to the width, so a column that is entirely null, or a table
            ' with no rows, gives 0.
            If value Is Nothing OrElse IsDBNull(value) Then Continue For
            Dim str = ""
            If serializer Is Nothing Then
                str = CStr(value)
            Else
                str = serializer.Invoke(value)
            End If
            maxLength = Math.Max(maxLength, str.Length)
        Next
        Return maxLength
    End Function

    Public Function Merge(other As HDF5MemoryDiskMap) As HDF5MemoryDiskMap
        Dim m As New HDF5MemoryDiskMap
        ' Only write mappings are copied, with this map's entries first. A disk column name
        ' already present keeps its first mapping. The new map has no read closures, so Read on it
        ' returns at once.
        For i = 0 To _writeColumnNames.Count - 1
            If m._writeColumnNames.Contains(_writeColumnNames(i)) Then Continue For
            m._writeColumnNames.Add(_writeColumnNames(i))
            m._preWriteExecutions.Add(_preWriteExecutions(i))
            m._writeExecutions.Add(_writeExecutions(i))
        Next
        For i = 0 To other._writeColumnNames.Count - 1
            If m._writeColumnNames.Contains(other._writeColumnNames(i)) Then Continue For
            m._writeColumnNames.Add(other._writeColumnNames(i))
            m._preWriteExecutions.Add(other._preWriteExecutions(i))
            m._writeExecutions.Add(other._writeExecutions(i))
        Next

        Return m
    End Function

End Class
