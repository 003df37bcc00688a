' Builds a point layer from the time-series records of a DSS file and keeps each record's path,
' record type, data type and series in grayed-out attribute columns. LoadDefaultAttributeColumns
' must create these columns before LoadFeatureTable fills them through the Set methods, which find
' a cell by feature index and by the column-name constants. Every feature sits at the placeholder
' location (0, 0), so its position carries no meaning.
Imports Garnemex.Dss

Public Class DSSPointLayer

    Inherits PointFeatureLayer

    Public Sub New()

        MyBase.New()

    End Sub

    Public Sub New(lyrName As String, srcFile As String)

        MyBase.New(lyrName, srcFile)

    End Sub

    Public Const sPath As String = "Path"
    Public Const sRecordType As String = "Record Type"
    Public Const sDataType As String = "Data Type "
    Public Const sTimeSeries As String = "Time Series"

    Protected Overrides Sub LoadDefaultAttributeColumns()

        MyBase.LoadDefaultAttributeColumns()

        ' Base columns are added first, then these four, all grayed out and with no default value.
        AddAttributeColumn(sPath, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sRecordType, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sDataType, GetType(String), Nothing, DataColumnViewState.GrayedOut)
        AddAttributeColumn(sTimeSeries, GetType(Garnemex.Dss.TimeSeries), Nothing, DataColumnViewState.GrayedOut)

    End Sub

    Protected Overrides Sub LoadFeatureTable()

        ' A missing source file leaves the table empty without setting ErrorMessage.
        If Not SourceFileExists Then
            Return
        End If

        Try
            Using rd As New DssReader(SourceFilename, 3)
                Dim cat As DssPathCollection = rd.GetCatalog
                For Each p As DssPath In cat
                    ' Only records whose type is in DSSLayer.TimeSeriesRecordTypes become
                    ' features; all other catalog entries are skipped.
                    Dim candidateRT As RecordType = p.RecordType
                    'select only supported path types
                    If DSSLayer.TimeSeriesRecordTypes.Contains(p.RecordType) Then
                        AddFeature(New Point(0, 0))
                        ' AddFeature appends, so the new feature is the last one; with one feature
                        ' already present, the new fid is 1.
                        Dim fid As Integer = FeatureCount() - 1
                        SetPathName(fid, p.FullPath)
                        SetRecordType(fid, candidateRT)
                        SetDataType(fid, "UNKNOWN")
                        'For now we will simply use the entire timeseries object but it would make sense to store only the part of the timeseries that
                        'exists within the visualization library
                        Dim dssTS As TimeSeries = rd.GetTimeSeries(p, DateTime.MinValue, DateTime.MinValue, TimeWindow.TimeWindowBehavior.StrictlyInside, TimeWindow.ConsecutiveValueCompression.None)
                        ' Only the Times and Values arrays are carried into the new series object
                        ' that is stored in the row.
                        Dim visTS As New TimeSeries With {
                            .Times = dssTS.Times,
                            .Values = dssTS.Values
                        }
                        SetTimeSeries(fid, visTS)
                    End If
                Next
            End Using
        Catch ex As Exception
            ' Any failure stops the loop; features added before it stay in the table, and the
            ' message is kept in ErrorMessage.
            ErrorMessage = ex.Message
        End Try

    End Sub

    Public Function GetPathName(ByVal fid As Integer) As String
        Return FeatureTable.GetString(fid, sPath, "")
    End Function

    Public Sub SetPathName(ByVal fID As Integer, ByVal name As String)
        FeatureRow(fID)(sPath) = name
    End Sub

    Public Function GetRecordType(ByVal fid As Integer) As Garnemex.Dss.RecordType
        Dim r = FeatureRow(fid)(sRecordType)
        ' An unset cell (Nothing or DBNull) reads as RecordType.Unknown; otherwise the stored
        ' value is converted to its integer code.
        If r Is Nothing OrElse IsDBNull(r) Then Return RecordType.Unknown
        Return CInt(r)
    End Function

    Public Sub SetRecordType(ByVal fID As Integer, ByVal rt As Garnemex.Dss.RecordType)
        FeatureRow(fID)(sRecordType) = rt
    End Sub

    Public Function GetDataType(ByVal fid As Integer) As String
        Return FeatureTable.GetString(fid, sDataType, "")
    End Function

    Public Sub SetDataType(ByVal fID As Integer, ByVal name As String)
        FeatureRow(fID)(sDataType) = name
    End Sub

    Public Function GetTimeSeries(ByVal fid As Integer) As TimeSeries
        ' TryCast yields Nothing when the cell holds DBNull or anything other than a TimeSeries.
        Return TryCast(FeatureRow(fid)(sTimeSeries), TimeSeries)
    End Function

    Public Sub SetTimeSeries(ByVal fID As Integer, ByVal ts As TimeSeries)
        FeatureRow(fID)(sTimeSeries) = ts
    End Sub

End Class
