''' <summary>
''' Describes one saved profile stored as a contiguous block of rows in a dataset of an HDF5 file,
''' and reads it only when GetProfile is called. Only the start row, row count, file name and
''' dataset name are kept, plus the first and last station. A stationing offset set through
''' SetStationingOffset shifts both the reported station range and the profile that is read.
''' </summary>
Public Class SavedProfileInfo
    Implements IProfileInfo
    Dim _filename As String
    Dim _valuesDataset As String
    Dim _pfStartIndex As Integer
    Dim _firstStation As Single
    Dim _lastStation As Single
    ''' <summary>
    ''' Zero means stations are reported exactly as stored.
    ''' </summary>
    Dim _stationOffset As Single = 0.0
    Dim _Count As Integer

    Public ReadOnly Property Count As Integer Implements IProfileInfo.Count
        Get
            Return _Count
        End Get
    End Property

    Public ReadOnly Property FirstStation As Single Implements IProfileInfo.FirstStation
        Get
            ' Example: a stored first station of 100 with an offset of -100 is reported as 0.
            Return _firstStation + _stationOffset
        End Get
    End Property

    Public ReadOnly Property LastStation As Single Implements IProfileInfo.LastStation
        Get
            Return _lastStation + _stationOffset
        End Get
    End Property

    Public ReadOnly Property ShouldAdjustToZeroStationing As Boolean Implements IProfileInfo.ShouldAdjustToZeroStationing
        Get
            Return True
        End Get
    End Property

    Public Sub New(ByVal startIndex As Integer, ByVal count As Integer, ByVal firstStation As Single, ByVal lastStation As Single,
                   ByVal filename As String, ByVal valuesDataset As String)
        _pfStartIndex = startIndex
        _Count = count
        _firstStation = firstStation
        _lastStation = lastStation
        _filename = filename
        _valuesDataset = valuesDataset
    End Sub

    Public Sub SetStationingOffset(ByVal offsetValue As Single) Implements IProfileInfo.SetStationingOffset
        _stationOffset = offsetValue
    End Sub

    Public Function GetProfile() As Profile Implements IProfileInfo.GetProfile
        Dim results As New Profile(SharedData.LengthUnits, SharedData.LengthUnits)
        ' A zero count or a missing file gives an empty Profile, not Nothing.
        If Me.Count = 0 Then Return results
        If Not IO.File.Exists(_filename) Then Return results
        Try
            Using hr As New H5Assist.VB.H5Reader(_filename)
                Dim out(0, 0) As Single
                Dim d As String = _valuesDataset
                ' If the dataset is absent, the empty profile is returned with no error.
                If hr.ExistsAsDataset(d) Then
                    ' Reads Count rows starting at the stored start row, so the block must lie
                    ' inside the dataset.
                    hr.ReadRows(d, _pfStartIndex, Me.Count, out)
                    results.AddRange(out, 0, 1)
                End If
            End Using
            'Adjust Stationing
            If Not _stationOffset = 0.0 Then results.AdjustStationing(_stationOffset)
            Return results
        Catch ex As Exception
            ' Any read failure returns Nothing, so callers must handle both an empty profile and
            ' Nothing.
            Return Nothing
        End Try
    End Function

    Public Overrides Function ToString() As String
        ' Example: a 25-row block prints "(25 Points)".
        Return "(" & Count.ToString & " Points)"
    End Function
End Class
