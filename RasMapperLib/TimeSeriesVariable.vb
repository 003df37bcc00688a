Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer

''' <summary>
''' Describes a variable result name and its units
''' </summary>
<DebuggerDisplay("({VariableName} - {Units})")>
Public Class TimeSeriesVariable
    ''' <summary>
    ''' One variable with its units and its column of values.
    ''' </summary>
    Public VariableName As String
    Public Units As String
    Public TimeSeries As Single()

    ''' <summary>
    ''' Creates a new TimeSeriesVariable object
    ''' </summary>
    Public Sub New(name As String, units As String, ts As Single())
        VariableName = name
        Me.Units = units
        TimeSeries = ts
    End Sub

    ''' <summary>
    ''' Parses the Variable/Unit dataset from an HDF5 file
    ''' </summary>
    ''' <param name="h5Filename">An HDF5 filename</param>
    ''' <returns>A list of variables and units</returns>
    Public Shared Function Parse(h5Filename As String, dset As String) As List(Of TimeSeriesVariable)
        ' The reader is disposed when parsing ends.
        Using h5 As New H5Reader(h5Filename)
            Return Parse(h5, dset)
        End Using
    End Function

    ''' <summary>
    ''' Parses the Variable/Unit dataset from an HDF5 file
    ''' </summary>
    ''' <param name="h5r">A H5Reader object open against a specific file</param>
    ''' <returns>A list of variables and units</returns>
    Public Shared Function Parse(h5r As H5Reader, dset As String) As List(Of TimeSeriesVariable)
        If Not h5r.ExistsAsDataset(dset) Then Return Nothing
        If Not h5r.ExistsAsAttribute(dset, "Variable_Unit") Then Return Nothing

        Dim X As Single(,) = Nothing
        h5r.ReadDataset(dset, X)

        Dim Y As String(,) = Nothing
        h5r.ReadAttribute(dset, "Variable_Unit", Y)
        If Y Is Nothing Then Return Nothing

        Dim T As Integer = X.GetLength(1)

        If Y.GetLength(1) <> 2 Then Return Nothing
        If Y.GetLength(0) <> T Then Return Nothing
        Dim ret As New List(Of TimeSeriesVariable)
        ' Each column is copied out. Example: a 100x3 dataset with a 3x2 attribute gives three
        ' variables of 100 values each.
        For iV As Integer = 0 To T - 1
            Dim v(X.GetLength(0) - 1) As Single
            For i As Integer = 0 To v.Length - 1
                v(i) = X(i, iV)
            Next
            ret.Add(New TimeSeriesVariable(Y(iV, 0).Trim, Y(iV, 1).Trim, v))
        Next

        Return ret
    End Function

End Class
