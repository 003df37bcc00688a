#Region "Imports"
Imports System.IO
Imports System.Runtime.InteropServices
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports RasMapperLib.Utilities
#End Region

''' <summary>
''' Shared helpers that write feature layers and table columns to HDF5 datasets and read them
''' back. Vector geometry spans datasets named by suffix. " Info" has one row per feature, and "
''' Points", " Parts", " Triangles" or " Values" hold every feature's rows back to back.
''' </summary>
Public Class HDF5Storage
#Region "Read/Write string column"

    ''' <summary>
    ''' Read string (as enumeration) column.
    ''' </summary>
    ''' <param name="ftl">Source featurelayer.</param>
    ''' <param name="hr">Layer will read from this reader</param>
    ''' <param name="datasetName">H5 dataset to read values from</param>
    ''' <param name="colName">Column in feature layer to store string values</param>
    ''' <param name="ss">Unique value buffer - Must be empty at beginning of each run though file.</param>
    Public Shared Sub ReadStringColumn(ftl As FeatureLayer, hr As H5Reader, datasetName As String, colName As String, Optional ss As SingleString = Nothing)
        ReadStringColumn(ftl.FeatureTable(), hr, datasetName, colName, ss)
    End Sub

    ''' <summary>
    ''' Read string (as enumeration) column.
    ''' </summary>
    ''' <param name="dt">Datatable</param>
    ''' <param name="hr">Layer will read from this reader</param>
    ''' <param name="datasetName">H5 dataset to read values from</param>
    ''' <param name="colName">Column in feature layer to store string values</param>
    ''' <param name="ss">Unique value buffer - Must be empty at beginning of each run though file.</param>
    Public Shared Sub ReadStringColumn(dt As DataTable, hr As H5Reader, datasetName As String, colName As String, Optional ss As SingleString = Nothing)

        ' Every exception in this block is caught and dropped, including the column checks
        ' thrown below. So a bad column or dataset returns quietly, with whatever rows were
        ' already filled.
        Try
            ' A missing dataset leaves the column as it is.
            If hr.ExistsAsDataset(datasetName) = False Then
                Exit Sub
            End If
            Dim iCol As Integer = dt.Columns.IndexOf(colName)
            If iCol < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' not found.")
            Else
                If dt.Columns(iCol).DataType IsNot GetType(String) Then
                    Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' is not a string type.")
                End If
                ' Without a buffer from the caller, a new one is used for this call only.
                ' Passing one shares it across several columns read from the same file.
                If ss Is Nothing Then ss = New SingleString
            End If

            Using hBrs = New HDFBufferedStringReader(hr, datasetName)
                Dim s As String = ""
                ' Only as many rows as both the dataset and the table have are read. For
                ' example, 10 stored values into 8 rows fill rows 0 to 7, and 8 values into 10
                ' rows leave rows 8 and 9 untouched.
                For iRow As Integer = 0 To Math.Min(hBrs.Rows, dt.Rows.Count) - 1
                    hBrs.ReadRow(s)
                    dt.Write(iRow, iCol, ss.GetFirstInstance(s))
                Next
            End Using
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Write string (as enumeration) column.
    ''' </summary>
    ''' <param name="ftl">Source featurelayer.</param>
    ''' <param name="hw">Layer will write to this writer</param>
    ''' <param name="datasetName">H5 dataset to write values to</param>
    ''' <param name="colName">Column in feature layer to write as string</param>
    Public Shared Sub WriteStringColumn(ftl As FeatureLayer, hw As H5Writer, datasetName As String, colName As String)
        WriteStringColumn(ftl.FeatureTable(), hw, datasetName, colName)
    End Sub

    ''' <summary>
    ''' Write string (as enumeration) column.
    ''' </summary>
    ''' <param name="dt">Datatable</param>
    ''' <param name="hw">Layer will write to this writer</param>
    ''' <param name="datasetName">H5 dataset to write values to</param>
    ''' <param name="colName">Column in feature layer to write as string</param>
    Public Shared Sub WriteStringColumn(dt As DataTable, hw As H5Writer, datasetName As String, colName As String)

        ' An empty table removes any old dataset instead of writing one with zero rows.
        If dt.Rows.Count <= 0 Then
            hw.Delete(datasetName)
            Exit Sub
        End If
        Dim iCol As Integer = dt.Columns.IndexOf(colName)
        If iCol < 0 Then
            Throw New Exception("Error writing feature columns from file: " & hw.Filename & " - Column: '" & colName & "' not found.")
        End If
        ' MaxLength is -1 for a DataColumn with no length limit. In that case the longest
        ' value sets the width; for example, "ab", "abcd" and a null give 4. A column with a
        ' set limit uses that limit without scanning.
        Dim maxLength As Integer = dt.Columns(iCol).MaxLength
        If maxLength = -1 Then
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim s As String = Form.DataRowItemToString(dt.Rows(i), iCol)
                If s IsNot Nothing Then
                    maxLength = Math.Max(maxLength, s.Length)
                End If
            Next
        End If
        ' A width of 0 or -1 means every value is null or empty. Then nothing is written and
        ' any old dataset is removed, so a later read leaves the column unchanged.
        If maxLength > 0 Then
            Using hBws = New HDFBufferedStringWriter(hw, datasetName, dt.Rows.Count, maxLength, "Feature", colName)
                For iRow As Integer = 0 To dt.Rows.Count - 1
                    hBws.AddRow(Form.DataRowItemToString(dt.Rows(iRow), iCol))
                Next
            End Using
        ElseIf hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
    End Sub

#End Region

#Region "Read/Write DataBlock"

    ''' <summary>
    ''' Read columns in feature layer from a datarray stored as an HDF5 dataset.
    ''' </summary>
    ''' <param name="ftl">Source featurelayer.</param>
    ''' <param name="hr">Layer will read from this reader.</param>
    ''' <param name="datasetName">Name of dataset.</param>
    ''' <param name="colNames">Column names to read from feature layer.</param>
    Public Shared Sub ReadColumns(ftl As FeatureLayer, hr As H5Reader, datasetName As String, ParamArray colNames() As String)
        ReadColumns(ftl.FeatureTable(), hr, datasetName, colNames)
    End Sub

    ''' <summary>
    ''' Read columns in feature layer from a datarray stored as an HDF5 dataset.
    ''' </summary>
    ''' <param name="dt">Datatable.</param>
    ''' <param name="hr">Layer will read from this reader.</param>
    ''' <param name="datasetName">Name of dataset.</param>
    ''' <param name="colNames">Column names to read from feature layer.</param>
    Public Shared Sub ReadColumns(dt As DataTable, hr As H5Reader, datasetName As String, ParamArray colNames() As String)

        If hr.ExistsAsDataset(datasetName) = False Then
            Exit Sub
        End If

        Dim colCount As Integer = colNames.Count
        Dim iCol(colCount - 1) As Integer
        For i As Integer = 0 To colNames.Count - 1
            iCol(i) = dt.Columns.IndexOf(colNames(i))
            If iCol(i) < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " - Column: '" & colNames(i) & "' not found.")
            End If
        Next

        ' Every listed column must have the same data type as the first. That type picks the
        ' element type of the dataset reader.
        Dim ty(colCount - 1) As Type
        ty(0) = dt.Columns(iCol(0)).DataType
        For i As Integer = 1 To colNames.Count - 1
            ty(i) = dt.Columns(iCol(i)).DataType
            If ty(i) IsNot ty(i - 1) Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " - Column types not consistent.")
            End If
        Next

        ' Integer and Double values are copied as stored, with no check for a no-value marker.
        If ty(0) Is GetType(Integer) Then
            Using hbr = New HDFBufferedReader(Of Integer)(hr, datasetName)
                ' The stored row count must equal the table's. Outside debug mode a mismatch
                ' returns without touching any cell.
                If hbr.Rows <> dt.Rows.Count Then
                    If SharedData.DebugMode Then
                        Throw New Exception("Bad file - row count mismatch.")
                    Else
                        Exit Sub
                    End If
                End If
                Dim rowValues(colCount - 1) As Integer
                For r As Integer = 0 To hbr.Rows - 1
                    hbr.ReadRow(rowValues)
                    For c As Integer = 0 To colCount - 1
                        ' Values are placed by position: dataset column c goes to colNames(c),
                        ' whatever names the dataset itself carries.
                        dt.Rows(r)(iCol(c)) = rowValues(c)
                    Next c
                Next r
            End Using
        ElseIf ty(0) Is GetType(Single) Then
            Using hbr = New HDFBufferedReader(Of Single)(hr, datasetName)
                If hbr.Rows <> dt.Rows.Count Then
                    If SharedData.DebugMode Then
                        Throw New Exception("Bad file - row count mismatch.")
                    Else
                        Exit Sub
                    End If
                End If
                Dim rowValues(colCount - 1) As Single
                For r As Integer = 0 To hbr.Rows - 1
                    hbr.ReadRow(rowValues)
                    For c As Integer = 0 To colCount - 1
                        ' NaN, Single.MaxValue and positive infinity count as no value and
                        ' leave the cell as it was. NaN is also the fallback WriteColumns
                        ' passes when converting Single cells.
                        If Single.IsNaN(rowValues(c)) = False AndAlso rowValues(c) < Single.MaxValue Then
                            dt.Rows(r)(iCol(c)) = rowValues(c)
                        End If
                    Next c
                Next r
            End Using
        ElseIf ty(0) Is GetType(Double) Then
            Using hbr = New HDFBufferedReader(Of Double)(hr, datasetName)
                If hbr.Rows <> dt.Rows.Count Then
                    If SharedData.DebugMode Then
                        Throw New Exception("Bad file - row count mismatch.")
                    Else
                        Exit Sub
                    End If
                End If
                Dim rowValues(colCount - 1) As Double
                For r As Integer = 0 To hbr.Rows - 1
                    hbr.ReadRow(rowValues)
                    For c As Integer = 0 To colCount - 1
                        dt.Rows(r)(iCol(c)) = rowValues(c)
                    Next c
                Next r
            End Using
        Else
            ' String and any other column types are not read here; string columns go through
            ' ReadStringColumn.
            Throw New Exception()
        End If
    End Sub

    ''' <summary>
    ''' Write columns in feature layer to an HDF5 dataset.
    ''' </summary>
    ''' <param name="ftl">Source featurelayer.</param>
    ''' <param name="hw">Layer will write to this writer.</param>
    ''' <param name="datasetName">Name of dataset.</param>
    ''' <param name="colNames">Column names to write.</param>
    Public Shared Sub WriteColumns(ftl As FeatureLayer, hw As H5Writer, datasetName As String, ParamArray colNames() As String)
        WriteColumns(ftl.FeatureTable(), hw, datasetName, colNames)
    End Sub

    ''' <summary>
    ''' Write columns in feature layer to an HDF5 dataset.
    ''' </summary>
    ''' <param name="dt">Datatable.</param>
    ''' <param name="hw">Layer will write to this writer.</param>
    ''' <param name="datasetName">Name of dataset.</param>
    ''' <param name="colNames">Column names to write.</param>
    Public Shared Sub WriteColumns(dt As DataTable, hw As H5Writer, datasetName As String, ParamArray colNames() As String)

        ' An empty table removes any old dataset instead of writing one with zero rows.
        If dt.Rows.Count <= 0 Then
            hw.Delete(datasetName)
            Exit Sub
        End If

        Dim colCount As Integer = colNames.Count
        Dim iCol(colCount - 1) As Integer
        For i As Integer = 0 To colCount - 1
            iCol(i) = dt.Columns.IndexOf(colNames(i))
            If iCol(i) < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hw.Filename & " - Column: '" & colNames(i) & "' not found.")
            End If
        Next

        Dim ty(colCount - 1) As Type
        ty(0) = dt.Columns(iCol(0)).DataType
        For i As Integer = 1 To colCount - 1
            ty(i) = dt.Columns(iCol(i)).DataType
            If ty(i) IsNot ty(i - 1) Then
                Throw New Exception("Error reading feature columns from file: " & hw.Filename & " - Column types not consistent.")
            End If
        Next

        Dim rows As Integer = dt.Rows.Count
        If ty(0) Is GetType(Integer) Then
            ' Column names go to the writer in the same order as the values in each row, so
            ' ReadColumns must list them in this order to get them back.
            Using hbw = New HDFBufferedWriter(Of Integer)(hw, datasetName, rows, colCount, "Feature", colNames)
                Dim rowValues(colCount - 1) As Integer
                For r As Integer = 0 To dt.Rows.Count - 1
                    For c As Integer = 0 To colCount - 1
                        rowValues(c) = Form.DataRowItemToInteger(dt.Rows(r), iCol(c), Integer.MinValue)
                    Next
                    hbw.AddRow(rowValues)
                Next r
            End Using
        ElseIf ty(0) Is GetType(Single) Then
            Using hbw = New HDFBufferedWriter(Of Single)(hw, datasetName, dt.Rows.Count, colCount, "Feature", colNames)
                Dim rowValues(colCount - 1) As Single
                For r As Integer = 0 To dt.Rows.Count - 1
                    For c As Integer = 0 To colCount - 1
                        rowValues(c) = Form.DataRowItemToSingle(dt.Rows(r), iCol(c), Single.NaN)
                    Next
                    hbw.AddRow(rowValues)
                Next r
            End Using
        ElseIf ty(0) Is GetType(Double) Then
            Using hbw = New HDFBufferedWriter(Of Double)(hw, datasetName, dt.Rows.Count, colCount, "Feature", colNames)
                Dim rowValues(colCount - 1) As Double
                For r As Integer = 0 To dt.Rows.Count - 1
                    For c As Integer = 0 To colCount - 1
                        rowValues(c) = Form.DataRowItemToDouble(dt.Rows(r), iCol(c), Double.NaN)
                    Next
                    hbw.AddRow(rowValues)
                Next r
            End Using
        ElseIf ty(0) Is GetType(String) Then
            ' String columns need a fixed width per value, which WriteStringColumn works out.
            Throw New ArgumentException("Cannot call WriteColumnsShared with a string argument. Use function WriteStringColumn")
        Else
            Throw New NotImplementedException
        End If
    End Sub
#End Region

#Region "VectorFeatures"

    ''' <summary>
    ''' Call this function to begin reading point features
    ''' </summary>
    ''' <param name="hr">The H5Reader to read from</param>
    ''' <param name="datasetname">The name of the dataset to read out of</param>
    ''' <param name="hasZ">Returns true if the dataset has Z data</param>
    ''' <param name="hasM">Returns true if the dataset has M data</param>
    ''' <param name="infoBhr">The variable to return the Info Bhr to</param>
    ''' <param name="pointsBhr">The variable to return the Points Bhr to</param>
    Public Shared Function BeginPointsBhr(ByVal hr As H5Reader, ByVal datasetname As String, ByRef hasZ As Boolean, ByRef hasM As Boolean, ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef pointsBhr As HDFBufferedReader(Of Double)) As Boolean
        ' The Info and Points datasets are found by appending fixed suffixes to datasetname.
        Dim infoName As String = datasetname & " Info"
        Dim ptsName As String = datasetname & " Points"
        ' Both datasets must exist. Otherwise False is returned and the ByRef readers keep
        ' what the caller passed.
        If hr.ExistsAsDataset(infoName) AndAlso hr.ExistsAsDataset(ptsName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoName)
            pointsBhr = New HDFBufferedReader(Of Double)(hr, ptsName)
            PointBhrZM(pointsBhr, hasZ, hasM)
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Call this method to begin reading polylines and polygons
    ''' </summary>
    ''' <param name="hr">The H5Reader to read from</param>
    ''' <param name="datasetname">The dataset to read out of</param>
    ''' <param name="hasZ">Returns true if the dataset has Z data</param>
    ''' <param name="hasM">Returns true if the dataset has M data</param>
    ''' <param name="isPolygon">Returns true if the dataset is a polygon, false if not</param>
    ''' <param name="infoBhr">The variable to return the Info Bhr to</param>
    ''' <param name="partBhr">The variable to return the Part Bhr to</param>
    ''' <param name="pointsBhr">The variable to return the Points Bhr to</param>
    Public Shared Function BeginPolyBhr(hr As H5Reader, datasetname As String, ByRef hasZ As Boolean, ByRef hasM As Boolean, ByRef isPolygon As Boolean,
                                        ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef partBhr As HDFBufferedReader(Of Integer),
                                        ByRef pointsBhr As HDFBufferedReader(Of Double)) As Boolean

        Dim infoName As String = datasetname & " Info"
        Dim partName As String = datasetname & " Parts"
        Dim ptsName As String = datasetname & " Points"

        If hr.ExistsAsDataset(infoName) AndAlso hr.ExistsAsDataset(ptsName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoName)
            ' Parts is optional. When it is missing, partBhr keeps what the caller passed, and
            ' ReadPolyFeatures then builds features with no part starts.
            If hr.ExistsAsDataset(partName) Then
                partBhr = New HDFBufferedReader(Of Integer)(hr, partName)
            End If
            pointsBhr = New HDFBufferedReader(Of Double)(hr, ptsName)
            PointBhrZM(pointsBhr, hasZ, hasM)

            Dim ft As String = ""
            hr.ReadAttributeScalar(infoName, "Feature Type", ft)
            ' Only a "Feature Type" of "polygon", in any letter case, marks polygons;
            ' "Polyline" or any other value reads as polylines.
            isPolygon = ft.ToLowerInvariant() = "polygon"
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Opens the Info, Triangles and Points readers for a TIN dataset. All three must exist, or
    ''' False is returned and the ByRef readers are left as passed.
    ''' </summary>
    Public Shared Function BeginTINBhr(hr As H5Reader, datasetname As String, ByRef hasZ As Boolean, ByRef hasM As Boolean,
                                        ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef triBhr As HDFBufferedReader(Of Integer),
                                        ByRef pointsBhr As HDFBufferedReader(Of Double)) As Boolean

        Dim infoName = datasetname & " Info"
        Dim triName = datasetname & " Triangles"
        Dim ptsName = datasetname & " Points"

        If hr.ExistsAsDataset(infoName) AndAlso hr.ExistsAsDataset(triName) AndAlso hr.ExistsAsDataset(ptsName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoName)
            triBhr = New HDFBufferedReader(Of Integer)(hr, triName)
            pointsBhr = New HDFBufferedReader(Of Double)(hr, ptsName)
            PointBhrZM(pointsBhr, hasZ, hasM)
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' Call this method to primre a HDFBufferedReader for reading points
    ''' </summary>
    ''' <param name="hr">The H5Reader to read from</param>
    ''' <param name="datasetPrefix">The dataset name prefix to read out of</param>
    ''' <param name="infoBhr">The variable to return the Info Bhr to</param>
    ''' <param name="valuesBhr">The variable to return the Values Bhr to</param>
    Public Shared Function BeginProfilesBhr(ByVal hr As H5Reader, ByVal datasetPrefix As String, ByRef infoBhr As HDFBufferedReader(Of Integer), ByRef valuesBhr As HDFBufferedReader(Of Single)) As Boolean
        ' Profile collections use Info with Values, and the values are Single, unlike the
        ' Double points of vector features.
        Dim infoName As String = datasetPrefix & " Info"
        Dim ptsName As String = datasetPrefix & " Values"
        If hr.ExistsAsDataset(infoName) AndAlso hr.ExistsAsDataset(ptsName) Then
            infoBhr = New HDFBufferedReader(Of Integer)(hr, infoName)
            valuesBhr = New HDFBufferedReader(Of Single)(hr, ptsName)
            Return True
        Else
            Return False
        End If
    End Function

#Region "VectorHelpers"

    ''' <summary>
    ''' Works out the point layout from the column count, and for three columns from the
    ''' "Column" attribute.
    ''' </summary>
    Private Shared Sub PointBhrZM(ByVal pointsBhr As HDFBufferedReader(Of Double), ByRef hasZ As Boolean, ByRef hasM As Boolean)
        ' Four columns are X, Y, Z, M. Any count other than 3 or 4 is taken as plain X, Y.
        If pointsBhr.Cols = 4 Then
            hasZ = True
            hasM = True
        ElseIf pointsBhr.Cols = 3 Then
            ' With three columns the third name decides: "Z" means Z, and any other name is
            ' taken as M. PointColumnNames gives the third name as either Z or M.
            Dim attribute As String() = Nothing
            pointsBhr.HR.ReadAttribute(pointsBhr.DatasetName, "Column", attribute)
            If attribute(2) = "Z" Then
                hasZ = True
                hasM = False
            Else
                hasZ = False
                hasM = True
            End If
        Else
            hasZ = False
            hasM = False
        End If
    End Sub

    ''' <summary>
    ''' Reads one row and sets the dimensions the dataset lacks to NaN, so callers can tell an
    ''' absent Z or M from a zero.
    ''' </summary>
    Private Shared Sub PointFromBhr(ByVal hasZ As Boolean, ByVal hasM As Boolean, ByVal pointsBhr As HDFBufferedReader(Of Double), ByRef PointM As PointM)
        If hasZ And hasM Then
            pointsBhr.ReadRow(PointM.X, PointM.Y, PointM.Z, PointM.M)
        ElseIf hasZ Then
            pointsBhr.ReadRow(PointM.X, PointM.Y, PointM.Z)
            PointM.M = Double.NaN
        ElseIf hasM Then
            pointsBhr.ReadRow(PointM.X, PointM.Y, PointM.M)
            PointM.Z = Double.NaN
        Else
            pointsBhr.ReadRow(PointM.X, PointM.Y)
            PointM.Z = Double.NaN
            PointM.M = Double.NaN
        End If
    End Sub

    ''' <summary>
    ''' Gives 2 to 4 columns: X and Y, plus one each for Z and M. This must agree with
    ''' PointColumnNames and with the branch WritePointHelper takes.
    ''' </summary>
    Private Shared Function PointColumnCount(ByVal hasZ As Boolean, ByVal hasM As Boolean) As Integer
        Dim cols As Integer = 2
        If hasZ Then cols += 1
        If hasM Then cols += 1
        Return cols
    End Function

    ''' <summary>
    ''' Clamps a stored count to between 0 and the rows available, so a bad count in the file
    ''' can't make a list preallocate more than the dataset holds. For example, a count of
    ''' 1,000,000 with 500 rows gives 500, and -3 gives 0. The result never exceeds count, so
    ''' CInt cannot overflow. This sets capacity only; the read loops still use the stored
    ''' count.
    ''' </summary>
    Private Shared Function BoundedCapacity(count As Integer, available As Long) As Integer
        Return CInt(Math.Max(0L, Math.Min(CLng(count), available)))
    End Function

    Private Shared Function PointColumnNames(hasZ As Boolean, hasM As Boolean) As String()
        If hasZ And hasM Then
            Return {"X", "Y", "Z", "M"}
        ElseIf hasZ Then
            Return {"X", "Y", "Z"}
        ElseIf hasM Then
            Return {"X", "Y", "M"}
        Else
            Return {"X", "Y"}
        End If
    End Function

    ''' <summary>
    ''' The columns written follow the extent's HasZ and HasM. Writers pass the same flags to
    ''' the Begin call that sized the dataset, so each row has the width the dataset was created
    ''' with.
    ''' </summary>
    Private Shared Sub WritePointHelper(extent As Extent, pointsBhw As HDFBufferedWriter(Of Double), PointM As PointM)
        If extent.HasZ And extent.HasM Then
            pointsBhw.AddRow(PointM.X, PointM.Y, PointM.Z, PointM.M)
        ElseIf extent.HasZ Then
            pointsBhw.AddRow(PointM.X, PointM.Y, PointM.Z)
        ElseIf extent.HasM Then
            pointsBhw.AddRow(PointM.X, PointM.Y, PointM.M)
        Else
            pointsBhw.AddRow(PointM.X, PointM.Y)
        End If
    End Sub

#End Region

#End Region

#Region "Point"

#Region "Skipping Majors"

    ''' <summary>
    ''' Call this function to begin writing point features
    ''' </summary>
    ''' <param name="hw">The H5Writer to write to</param>
    ''' <param name="datasetname">The name of the dataset to write to</param>
    ''' <param name="rows">The number of rows to write</param>
    ''' <param name="hasZ">True if the points has Z data</param>
    ''' <param name="hasM">True if the points has M data</param>
    ''' <param name="pointsBhw">The Bhw to return the points Bhw to</param>
    Public Shared Sub BeginPointBhw(hw As H5Writer, datasetname As String, rows As Integer, hasZ As Boolean, hasM As Boolean, ByRef pointsBhw As HDFBufferedWriter(Of Double))
        ' Simple points use one dataset with one row per feature and no Info dataset. The
        ' "Feature Type" attribute sits on that dataset itself.
        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname, rows, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))
        hw.WriteAttribute(datasetname, "Feature Type", "Point")
    End Sub

#End Region

    ''' <summary>
    ''' Call this method to prime the HDFBufferedWriters
    ''' </summary>
    ''' <param name="hw">The H5Writer to write to</param>
    ''' <param name="datasetname">The dataset to write into</param>
    ''' <param name="rows">The number of rows to write</param>
    ''' <param name="hasZ">Can be true or false indicating the present of Z data</param>
    ''' <param name="hasM">Can be true or false indicating the present of M data</param>
    ''' <param name="infoBhw">The variable to return the Info Bhw to</param>
    ''' <param name="pointsBhw">The variable to return the Point Bhw to</param>
    Public Shared Sub BeginPointsBhw(ByVal hw As H5Writer, ByVal datasetname As String, ByVal rows As Integer, ByVal hasZ As Boolean, ByVal hasM As Boolean, ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef pointsBhw As HDFBufferedWriter(Of Double))
        ' Each Info row holds the first point row and the point count of one feature. Points
        ' gets no preset row count, because the total is only known once every feature is
        ' written.
        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 2, "Feature", {"Point Starting Index", "Point Count"})
        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname & " Points", 0, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))
        hw.WriteAttribute(datasetname & " Info", "Feature Type", "MultiPoint")
    End Sub


    ''' <summary>
    '''  Deletes all traces of a Point dataset from within the HDF.
    ''' </summary>
    ''' <param name="hw">The HDF to delete the dataset from.</param>
    ''' <param name="datasetName">The name of the dataset.</param>
    Public Shared Sub DeletePointsDataset(hw As H5Writer, datasetName As String)
        ' Delete the info
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If
        ' Info and Points are checked and removed separately, so a pair with only one dataset
        ' left is still cleared.
        If hw.ExistsAsDataset(datasetName & " Points") Then
            hw.Delete(datasetName & " Points")
        End If
    End Sub

#End Region

#Region "Polys"

    ''' <summary>
    ''' Call this method to prime the HDFBufferedWriters
    ''' </summary>
    ''' <param name="hw">The HDFWriter to write to</param>
    ''' <param name="datasetname">The dataset to write into</param>
    ''' <param name="rows">The number of rows to write</param>
    ''' <param name="hasZ">Can be true or false indicating the present of Z data</param>
    ''' <param name="hasM">Can be true or false indicating the present of M data</param>
    ''' <param name="isPolygon">True if a polygon, false if a polyline</param>
    ''' <param name="infoBhw">The variable to return the Info Bhw to</param>
    ''' <param name="partBhw">The variable to return the Part Bhw to</param>
    ''' <param name="pointsBhw">The variable to return the Point Bhw to</param>
    Public Shared Sub BeginPolyBhw(hw As H5Writer, datasetname As String, rows As Integer, hasZ As Boolean, hasM As Boolean, isPolygon As Boolean,
                                   ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef partBhw As HDFBufferedWriter(Of Integer),
                                   ByRef pointsBhw As HDFBufferedWriter(Of Double))

        ' Each Info row holds the first point row, the point count, the first part row and the
        ' part count. For example, a two-part line of 5 points that follows features totalling
        ' 12 points and 3 parts gives (12, 5, 3, 2).
        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 4, "Feature",
                                                    {"Point Starting Index", "Point Count", "Part Starting Index", "Part Count"})
        ' Parts is always created here, even when no feature has parts. The readers also
        ' accept it missing.
        partBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Parts", 0, 2, "Part", {"Point Starting Index", "Point Count"})
        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname & " Points", 0, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))

        If isPolygon Then
            hw.WriteAttribute(datasetname & " Info", "Feature Type", "Polygon")
        Else
            hw.WriteAttribute(datasetname & " Info", "Feature Type", "Polyline")
        End If

    End Sub

    ''' <summary>
    '''  This method will remove all features with a given name in a given sub-group.
    ''' </summary>
    ''' <param name="hw">The h5 file to act upon.</param>
    ''' <param name="datasetName">The name of the dataset.</param>
    ''' <remarks>The name details in which hdf path is required</remarks>
    Public Shared Sub DeletePolyDataset(hw As H5Writer, datasetName As String)
        ' Delete the info
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If

        ' Delete the parts. Parts is optional. Only written if actually present.
        ' Either polys or lines can have one part, so that is why it could optionally be in the
        ' group.
        If hw.ExistsAsDataset(datasetName & " Parts") Then
            ' Without this, a rewrite with Begin would meet an old Parts dataset.
            hw.Delete(datasetName & " Parts")
        End If

        If hw.ExistsAsDataset(datasetName & " Points") Then
            hw.Delete(datasetName & " Points")
        End If
    End Sub

#End Region

#Region "Tins"

    ''' <summary>
    ''' Call this method to prime the HDFBufferedWriters
    ''' </summary>
    ''' <param name="hw">The H5Writer to write to</param>
    ''' <param name="datasetname">The dataset to write into</param>
    ''' <param name="rows">The number of rows to write</param>
    ''' <param name="hasZ">Can be true or false indicating the present of Z data</param>
    ''' <param name="hasM">Can be true or false indicating the present of M data</param>
    ''' <param name="infoBhw">The variable to return the Info Bhw to</param>
    ''' <param name="triBhw">The variable to return the Tirangle Bhw to</param>
    ''' <param name="pointsBhw">The variable to return the Point Bhw to</param>
    Public Shared Sub BeginTINBhw(hw As H5Writer, datasetname As String, rows As Integer, hasZ As Boolean, hasM As Boolean,
                                   ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef triBhw As HDFBufferedWriter(Of Integer),
                                   ByRef pointsBhw As HDFBufferedWriter(Of Double))

        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 4, "Feature",
                                                    {"Point Starting Index", "Point Count", "Triangle Starting Index", "Triangle Count"})
        ' Each Triangles row holds the three point indexes of one triangle.
        triBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Triangles", 0, 3, "Row", {"Index0", "Index1", "Index2"})
        pointsBhw = New HDFBufferedWriter(Of Double)(hw, datasetname & " Points", 0, PointColumnCount(hasZ, hasM), "Points", PointColumnNames(hasZ, hasM))

        hw.WriteAttribute(datasetname & " Info", "Feature Type", "TIN")

    End Sub

    ''' <summary>
    '''  This method will remove all features with a given name in a given sub-group.
    ''' </summary>
    ''' <param name="hw">The h5 file to act upon.</param>
    ''' <param name="datasetName">The name of the dataset.</param>
    ''' <remarks>The name details in which HDF path is required</remarks>
    Public Shared Sub DeleteTINDataset(hw As H5Writer, datasetName As String)
        ' Delete the info
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If

        If hw.ExistsAsDataset(datasetName & " Triangles") Then
            hw.Delete(datasetName & " Triangles")
        End If

        If hw.ExistsAsDataset(datasetName & " Points") Then
            hw.Delete(datasetName & " Points")
        End If
    End Sub

#End Region

#Region "Profiles"

    ''' <summary>
    '''  Call this method to prime the HDFBufferedWriters
    ''' </summary>
    ''' <param name="hw">The HDF to write into</param>
    ''' <param name="datasetname">The dataset to write into (This is not the full group name. Just the name of the last subgroup)</param>
    ''' <param name="rows">The number of rows to write</param>
    ''' <param name="infoBhw">The variable to return the Info dataset to</param>
    ''' <param name="valuesBhw">The variable to return the Values dataset to</param>
    ''' <param name="xAttributeName">A string to be used as the column header for X, defaults to "X"</param>
    ''' <param name="yAttributeName">A string to be used as the column header for Y, defaults to "Y"</param>
    Public Shared Sub BeginProfile(hw As H5Writer, datasetname As String, rows As Integer, ByRef infoBhw As HDFBufferedWriter(Of Integer),
                                          ByRef valuesBhw As HDFBufferedWriter(Of Single),
                                          Optional xAttributeName As String = "X", Optional yAttributeName As String = "Y")

        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 2, "Feature", {"Starting Index", "Count"})
        ' The X and Y column names can be changed, but the values are always two Single
        ' columns.
        valuesBhw = New HDFBufferedWriter(Of Single)(hw, datasetname & " Values", 0, 2, "Values", {xAttributeName, yAttributeName})

    End Sub

    ''' <summary>
    '''  This method will remove all profiles in the file.
    ''' </summary>
    ''' <param name="hw">The hw to use.</param>
    ''' <param name="datasetName">The address of the dataset to perfom the deletion on.</param>
    ''' <remarks>The name details in which hdf path is required</remarks>
    Public Shared Sub DeleteMultipointDataset(hw As H5Writer, datasetName As String)

        ' Delete the info
        If hw.ExistsAsDataset(datasetName & " Info") Then
            hw.Delete(datasetName & " Info")
        End If

        ' These are the Info and Values datasets that BeginProfile creates.
        If hw.ExistsAsDataset(datasetName & " Values") Then
            hw.Delete(datasetName & " Values")
        End If
    End Sub

#End Region

#Region "Block"

    ''' <summary>
    ''' Call this method to prime the HDFBufferedWriters
    ''' </summary>
    ''' <param name="hw">The HDF to write into</param>
    ''' <param name="datasetname">The dataset to write into (This is not the full group name. Just the name of the last subgroup)</param>
    ''' <param name="rows">The number of rows to write</param>
    ''' <param name="infoBhw">The variable to return the Info dataset to</param>
    ''' <param name="valuesBhw">The variable to return the Values dataset to</param>
    Public Shared Sub BeginBlock(hw As H5Writer, datasetname As String, rows As Integer, ByRef infoBhw As HDFBufferedWriter(Of Integer), ByRef valuesBhw As HDFBufferedWriter(Of Single))
        infoBhw = New HDFBufferedWriter(Of Integer)(hw, datasetname & " Info", rows, 2, "Feature", {"Starting Index", "Count"})
        ' Block values are Left, Right, Elevation rows in Single.
        valuesBhw = New HDFBufferedWriter(Of Single)(hw, datasetname & " Values", 0, 3, "Values", {"Left", "Right", "Elevation"})
    End Sub


#End Region

#Region "Read/Write Ellipses"

    ''' <summary>
    ''' Accepts a Double or a Single dataset of 5 columns (X, Y, RadiusX, RadiusY,
    ''' AngleRotation), one row per ellipse, appended to the layer.
    ''' </summary>
    Public Shared Sub ReadEllipseFeatures(ctl As EllipseFeatureLayer, hr As H5Reader, datasetName As String)
        If hr.ExistsAsDataset(datasetName) Then
            Dim ty As Type = hr.GetDatasetType(datasetName)
            If ty Is GetType(Double) Then
                Dim array As Double(,) = Nothing
                hr.ReadDataset(datasetName, array)
                ' Any other column count is rejected before any feature is added.
                If array.GetLength(1) <> 5 Then
                    Throw New Exception("Malformed ellipse hdf5 dataset " & datasetName)
                End If
                For r As Integer = 0 To array.GetLength(0) - 1
                    ctl.AddFeature(New Ellipse(array(r, 0), array(r, 1), array(r, 2), array(r, 3), array(r, 4), EllipseSection.All))
                Next r
            ElseIf ty Is GetType(Single) Then
                Dim array As Single(,) = Nothing
                hr.ReadDataset(datasetName, array)
                If array.GetLength(1) <> 5 Then
                    Throw New Exception("Malformed ellipse hdf5 dataset " & datasetName)
                End If
                For r As Integer = 0 To array.GetLength(0) - 1
                    ctl.AddFeature(New Ellipse(array(r, 0), array(r, 1), array(r, 2), array(r, 3), array(r, 4), EllipseSection.All))
                Next r
            Else
                ' Datasets of other element types are not read.
                Throw New NotImplementedException()
            End If
        End If
    End Sub

    Public Shared Sub WriteEllipseFeatures(ctl As EllipseFeatureLayer, hw As H5Writer, datasetName As String)
        ' The old dataset is removed first, so an empty layer leaves no ellipse dataset
        ' behind.
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If

        If ctl.FeatureTable.Rows.Count > 0 Then
            ' One row per feature, sized by FeatureCount. The write always uses Double,
            ' whatever type the file held before.
            Dim array(ctl.FeatureCount - 1, 4) As Double
            For i As Integer = 0 To ctl.FeatureCount - 1
                Dim ellipse As Ellipse = ctl.Ellipse(i)
                array(i, 0) = ellipse.Center.X
                array(i, 1) = ellipse.Center.Y
                array(i, 2) = ellipse.RadiusX
                array(i, 3) = ellipse.RadiusY
                array(i, 4) = ellipse.AngleRotation
            Next

            hw.WriteArray(datasetName, array)
            hw.WriteAttribute(datasetName, "Column Ordering", "X, Y, RadiusX, RadiusY, AngleRotation")
        End If
    End Sub

#End Region


#Region "Read/Write Rectangles"

    ''' <summary>
    ''' Accepts a Double or a Single dataset of 5 columns (center X, center Y, Width, Height,
    ''' AngleRotation), one row per rectangle.
    ''' </summary>
    Public Shared Sub ReadRectangleFeatures(ctl As RectangleFeatureLayer, hr As H5Reader, datasetName As String)
        If hr.ExistsAsDataset(datasetName) Then
            Dim ty As Type = hr.GetDatasetType(datasetName)
            If ty Is GetType(Double) Then
                Dim array As Double(,) = Nothing
                hr.ReadDataset(datasetName, array)
                If array.GetLength(1) <> 5 Then
                    Throw New Exception("Malformed rectangular hdf5 dataset " & datasetName)
                End If
                For r As Integer = 0 To array.GetLength(0) - 1
                    Dim x As Double = array(r, 0)
                    Dim y As Double = array(r, 1)
                    Dim w As Double = array(r, 2)
                    Dim h As Double = array(r, 3)
                    Dim rotation As Double = array(r, 4)
                    ctl.AddFeature(New RectangleFeature(x, y, w, h, rotation))
                Next r
            ElseIf ty Is GetType(Single) Then
                Dim array As Single(,) = Nothing
                hr.ReadDataset(datasetName, array)
                If array.GetLength(1) <> 5 Then
                    Throw New Exception("Malformed rectangular hdf5 dataset " & datasetName)
                End If
                For r As Integer = 0 To array.GetLength(0) - 1
                    Dim x As Double = array(r, 0)
                    Dim y As Double = array(r, 1)
                    Dim w As Double = array(r, 2)
                    Dim h As Double = array(r, 3)
                    Dim rotation As Double = array(r, 4)
                    ctl.AddFeature(New RectangleFeature(x, y, w, h, rotation))
                Next r
            Else
                Throw New NotImplementedException()
            End If
        End If
    End Sub

    Public Shared Sub WriteRectangleFeatures(rfl As RectangleFeatureLayer, hw As H5Writer, datasetName As String)
        ' The old dataset is removed first, so an empty layer leaves no rectangle dataset
        ' behind.
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
        If rfl.FeatureTable.Rows.Count > 0 Then
            Dim array(rfl.FeatureCount - 1, 4) As Double
            For i As Integer = 0 To rfl.FeatureCount - 1
                Dim rect As RectangleFeature = rfl.Rectangle(i)
                array(i, 0) = rect.Center.X
                array(i, 1) = rect.Center.Y
                array(i, 2) = rect.Width
                array(i, 3) = rect.Height
                array(i, 4) = rect.AngleRotation
            Next
            hw.WriteArray(datasetName, array)
            hw.WriteAttribute(datasetName, "Column Ordering", "X, Y, Width, Height, AngleRotation")
        End If
    End Sub

#End Region

#Region "Read/Write Triangles"

    ''' <summary>
    ''' Accepts a Double or a Single dataset of 9 columns: center X and Y, the X and Y of points
    ''' A, B and C, and the rotation.
    ''' </summary>
    Public Shared Sub ReadTriangleFeatures(ctl As TriangleFeatureLayer, hr As H5Reader, datasetName As String)
        If hr.ExistsAsDataset(datasetName) Then
            Dim ty As Type = hr.GetDatasetType(datasetName)
            If ty Is GetType(Double) Then
                Dim array As Double(,) = Nothing
                hr.ReadDataset(datasetName, array)
                If array.GetLength(1) <> 9 Then
                    Throw New Exception("Malformed rectangular hdf5 dataset " & datasetName)
                End If
                For r As Integer = 0 To array.GetLength(0) - 1
                    Dim x As Double = array(r, 0)
                    Dim y As Double = array(r, 1)
                    Dim ax As Double = array(r, 2)
                    Dim ay As Double = array(r, 3)
                    Dim bx As Double = array(r, 4)
                    Dim by As Double = array(r, 5)
                    Dim cx As Double = array(r, 6)
                    Dim cy As Double = array(r, 7)
                    Dim rotation As Double = array(r, 8)
                    ctl.AddFeature(New Triangle(New PointM(x, y), New Point(ax, ay), New Point(bx, by), New Point(cx, cy), rotation))
                Next r
            ElseIf ty Is GetType(Single) Then
                Dim array As Single(,) = Nothing
                hr.ReadDataset(datasetName, array)
                If array.GetLength(1) <> 9 Then
                    Throw New Exception("Malformed rectangular hdf5 dataset " & datasetName)
                End If
                For r As Integer = 0 To array.GetLength(0) - 1
                    Dim x As Double = array(r, 0)
                    Dim y As Double = array(r, 1)
                    Dim ax As Double = array(r, 2)
                    Dim ay As Double = array(r, 3)
                    Dim bx As Double = array(r, 4)
                    Dim by As Double = array(r, 5)
                    Dim cx As Double = array(r, 6)
                    Dim cy As Double = array(r, 7)
                    Dim rotation As Double = array(r, 8)
                    ctl.AddFeature(New Triangle(New PointM(x, y), New Point(ax, ay), New Point(bx, by), New Point(cx, cy), rotation))
                Next r
            Else
                Throw New NotImplementedException()
            End If
        End If
    End Sub

    Public Shared Sub WriteTriangleFeatures(tfl As TriangleFeatureLayer, hw As H5Writer, datasetName As String)
        ' The old dataset is removed first, so an empty layer leaves no triangle dataset
        ' behind.
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
        If tfl.FeatureTable.Rows.Count > 0 Then
            Dim array(tfl.FeatureCount - 1, 8) As Double
            For i As Integer = 0 To tfl.FeatureCount - 1
                Dim tri As Triangle = tfl.Triangle(i)
                array(i, 0) = tri.Center.X
                array(i, 1) = tri.Center.Y
                array(i, 2) = tri.PointA.X
                array(i, 3) = tri.PointA.Y
                array(i, 4) = tri.PointB.X
                array(i, 5) = tri.PointB.Y
                array(i, 6) = tri.PointC.X
                array(i, 7) = tri.PointC.Y
                array(i, 8) = tri.AngleRotation
            Next
            hw.WriteArray(datasetName, array)
            hw.WriteAttribute(datasetName, "Column Order", "Point A X Point A Y, Point B X, Point B Y, Point C X, Point C Y, AngleRotation")
        End If
    End Sub

#End Region

#Region "Read/Write Piers"

    ''' <summary>
    ''' Accepts a Double or a Single dataset of 15 columns, in the order WritePierFeatures gives
    ''' in its "Column Ordering" attribute.
    ''' </summary>
    Public Shared Sub ReadPierFeatures(ptl As PierFeatureLayer, hr As H5Reader, datasetName As String)

        If hr.ExistsAsDataset(datasetName) Then
            Dim ty As Type = hr.GetDatasetType(datasetName)
            If ty Is GetType(Double) Then
                Dim array As Double(,) = Nothing
                hr.ReadDataset(datasetName, array)
                If array.GetLength(1) <> 15 Then
                    Throw New Exception("Malformed rectangular hdf5 dataset " & datasetName)
                End If
                Dim x As Double, y As Double, w As Double, h As Double, rotation As Double, bcx As Double, bcy As Double, bcw As Double, bch As Double, bct As Double,
                    tcx As Double, tcy As Double, tcw As Double, tch As Double, tct As Double

                For r As Integer = 0 To array.GetLength(0) - 1
                    x = array(r, 0)
                    y = array(r, 1)
                    w = array(r, 2)
                    h = array(r, 3)
                    bcx = array(r, 4)
                    bcy = array(r, 5)
                    bcw = array(r, 6)
                    bch = array(r, 7)
                    bct = array(r, 8)
                    tcx = array(r, 9)
                    tcy = array(r, 10)
                    tcw = array(r, 11)
                    tch = array(r, 12)
                    tct = array(r, 13)
                    rotation = array(r, 14)

                    Dim pMid As PointM
                    Dim s As Double
                    ' The body center is used only when both its X and Y are above zero. A row
                    ' written without a body has zeros here, so it falls through to the caps.
                    ' A body whose center has a zero or negative coordinate also falls
                    ' through.
                    If (x > 0 AndAlso y > 0) Then
                        pMid = New PointM(x, y)
                        s = w
                    Else
                        If (bcx > 0 AndAlso bcy > 0) Then
                            pMid = New PointM(bcx, bcy)
                            ' Cap widths are stored as half widths (RadiusX, or a triangle's
                            ' Width / 2.0), so they are doubled back. For example, a cap of
                            ' width 6 is stored as 3 and read as 6.
                            s = bcw * 2
                        End If
                        ' This test runs after the one above. When both caps have positive
                        ' centers, columns 9 to 13 decide the center and the width.
                        If (tcx > 0 AndAlso tcy > 0) Then
                            pMid = New PointM(tcx, tcy)
                            s = tcw * 2
                        End If
                    End If
                    ' The cap type columns hold 0 for an ellipse or a missing cap and 1 for a
                    ' triangle, as WritePierFeatures stores them.
                    ptl.AddFeature(New Pier(pMid, rotation, s, h, bch, Pier.IntToCapType(CInt(bct)), tch, Pier.IntToCapType(CInt(tct))))
                Next r
            ElseIf ty Is GetType(Single) Then
                Dim array As Single(,) = Nothing
                hr.ReadDataset(datasetName, array)
                If array.GetLength(1) <> 15 Then
                    Throw New Exception("Malformed rectangular hdf5 dataset " & datasetName)
                End If

                Dim x As Double, y As Double, w As Double, h As Double, rotation As Double, bcx As Double, bcy As Double, bcw As Double, bch As Double, bct As Double,
                    tcx As Double, tcy As Double, tcw As Double, tch As Double, tct As Double

                For r As Integer = 0 To array.GetLength(0) - 1
                    x = array(r, 0)
                    y = array(r, 1)
                    w = array(r, 2)
                    h = array(r, 3)
                    bcx = array(r, 4)
                    bcy = array(r, 5)
                    bcw = array(r, 6)
                    bch = array(r, 7)
                    bct = array(r, 8)
                    tcx = array(r, 9)
                    tcy = array(r, 10)
                    tcw = array(r, 11)
                    tch = array(r, 12)
                    tct = array(r, 13)
                    rotation = array(r, 14)

                    Dim pMid As PointM
                    Dim s As Double
                    ' This uses the same fallback as the Double branch: body first, then
                    ' columns 4 to 8, then columns 9 to 13.
                    If (x > 0 AndAlso y > 0) Then
                        pMid = New PointM(x, y)
                        s = w
                    Else
                        If (bcx > 0 AndAlso bcy > 0) Then
                            pMid = New PointM(bcx, bcy)
                            s = bcw * 2
                        End If
                        If (tcx > 0 AndAlso tcy > 0) Then
                            pMid = New PointM(tcx, tcy)
                            s = tcw * 2
                        End If
                    End If
                    ptl.AddFeature(New Pier(pMid, rotation, s, h, bch, Pier.IntToCapType(CInt(bct)), tch, Pier.IntToCapType(CInt(tct))))
                Next r
            Else
                Throw New NotImplementedException()
            End If
        End If
    End Sub

    Public Shared Sub WritePierFeatures(pfl As PierFeatureLayer, hw As H5Writer, datasetName As String)
        ' The old dataset is removed first, so an empty layer leaves no pier dataset behind.
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
        If pfl.FeatureTable.Rows.Count > 0 Then
            Dim array(pfl.FeatureCount - 1, 14) As Double
            For i As Integer = 0 To pfl.FeatureCount - 1
                ' Column 14 holds one rotation for the whole pier. It is set in this order:
                ' top cap, then bottom cap, then body. So the body's angle wins whenever a
                ' body exists, and a pier with none of the three keeps 0.
                array(i, 14) = 0

                Dim topCap As AffineFeature = pfl.Pier(i).TopCap
                Dim tcRadiusX As Double = 0, tcRadiusY As Double = 0, tcType As Double = 0
                If topCap IsNot Nothing Then
                    ' This is an exact type match. A cap of any other type matches neither
                    ' branch, so it is stored with zero radii and type 0 while its center and
                    ' rotation are still written.
                    If topCap.GetType = GetType(Ellipse) Then
                        With DirectCast(topCap, Ellipse)
                            tcRadiusX = .RadiusX
                            tcRadiusY = .RadiusY
                            tcType = 0
                        End With
                    ElseIf topCap.GetType = GetType(Triangle) Then
                        With DirectCast(topCap, Triangle)
                            ' Triangle caps store half their width and height so these columns
                            ' read like radii. The reader doubles the width back.
                            tcRadiusX = .Width / 2.0
                            tcRadiusY = .Height / 2.0
                            tcType = 1
                        End With
                    End If
                End If
                If topCap Is Nothing Then
                    array(i, 4) = 0
                    array(i, 5) = 0
                    array(i, 6) = 0
                    array(i, 7) = 0
                    array(i, 8) = 0
                Else
                    array(i, 4) = topCap.Center.X
                    array(i, 5) = topCap.Center.Y
                    array(i, 6) = tcRadiusX
                    array(i, 7) = tcRadiusY
                    array(i, 8) = tcType
                    array(i, 14) = topCap.AngleRotation
                End If

                Dim bottomCap As AffineFeature = pfl.Pier(i).BottomCap
                Dim bcRadiusX As Double = 0, bcRadiusY As Double = 0, bcType As Double = 0
                If bottomCap IsNot Nothing Then
                    If bottomCap.GetType = GetType(Ellipse) Then
                        With DirectCast(bottomCap, Ellipse)
                            bcRadiusX = .RadiusX
                            bcRadiusY = .RadiusY
                            bcType = 0
                        End With
                    ElseIf bottomCap.GetType = GetType(Triangle) Then
                        With DirectCast(bottomCap, Triangle)
                            bcRadiusX = .Width / 2.0
                            bcRadiusY = .Height / 2.0
                            bcType = 1
                        End With
                    End If
                End If

                If bottomCap Is Nothing Then
                    array(i, 9) = 0
                    array(i, 10) = 0
                    array(i, 11) = 0
                    array(i, 12) = 0
                    array(i, 13) = 0
                Else
                    array(i, 9) = bottomCap.Center.X
                    array(i, 10) = bottomCap.Center.Y
                    array(i, 11) = bcRadiusX
                    array(i, 12) = bcRadiusY
                    array(i, 13) = bcType
                    ' The bottom cap's rotation is turned half a turn before storing. For
                    ' example, 270 becomes (270 + 180) Mod 360 = 90, and 90 becomes 270.
                    array(i, 14) = (bottomCap.AngleRotation + 180) Mod 360.0
                End If

                Dim body As RectangleFeature = pfl.Pier(i).Body
                ' A missing body is stored as zeros in columns 0 to 3, which the reader takes
                ' as no body.
                If body Is Nothing Then
                    array(i, 0) = 0
                    array(i, 1) = 0
                    array(i, 2) = 0
                    array(i, 3) = 0
                Else
                    array(i, 0) = body.Center.X
                    array(i, 1) = body.Center.Y
                    array(i, 2) = body.Width
                    array(i, 3) = body.Height
                    array(i, 14) = body.AngleRotation
                End If
            Next
            hw.WriteArray(datasetName, array)
            hw.WriteAttribute(datasetName, "Column Ordering", "Body X, Body Y, Body Width, Body Height, TopCap X, TopCap Y, TopCap RadiusX, TopCap RadiusY, TopCap Type, BottomCap X, BottomCap Y, BottomCap RadiusX, BottomCap RadiusY, BottomCap Type, AngleRotation")
        End If
    End Sub

#End Region

#Region "Read Features"

    ''' <summary>
    ''' Call this method to read point features to a file
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read to</param>
    ''' <param name="hr">The H5Reader to read from</param>
    ''' <param name="datasetName">The name of the Info dataset</param>
    Public Shared Sub ReadPointFeatures(ftl As PointFeatureLayer, hr As H5Reader, datasetName As String)
        ' datasetName here is the single points dataset that BeginPointBhw creates.
        If hr.ExistsAsDataset(datasetName) Then
            Dim hasZ As Boolean, hasM As Boolean, pointEx As PointM
            Using pointsBhr = New HDFBufferedReader(Of Double)(hr, datasetName)
                PointBhrZM(pointsBhr, hasZ, hasM)
                For i As Integer = 0 To pointsBhr.Rows - 1
                    PointFromBhr(hasZ, hasM, pointsBhr, pointEx)
                    ftl.AddFeature(New Point(pointEx))
                Next
            End Using
        End If
    End Sub

    ''' <summary>
    ''' Call this method to read multipoint features to a file
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read to</param>
    ''' <param name="hr">The H5Reader to read from</param>
    ''' <param name="datasetName">The name of the Info dataset</param>
    Public Shared Sub ReadMultipointFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String)
        Dim hasZ As Boolean, hasM As Boolean
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Double) = Nothing
        Dim pointEx As PointM
        Dim pointsEx As PointMs
        If BeginPointsBhr(hr, datasetName, hasZ, hasM, infoBhr, pointsBhr) Then
            pointsEx = New PointMs()
            For i As Integer = 0 To infoBhr.Rows - 1
                Dim ptStartingIndex As Integer, ptCount As Integer
                ' The starting index is read but not used. Points are taken in order, so
                ' Points rows must follow the order of the Info rows with no gaps, as
                ' WriteMultiPointFeatures stores them.
                infoBhr.ReadRow(ptStartingIndex, ptCount)
                ' One PointMs buffer is reused for every feature and cleared each time.
                pointsEx.Clear()
                If ptCount > pointsEx.Capacity Then
                    pointsEx.Capacity = BoundedCapacity(ptCount, pointsBhr.Rows)
                End If
                For j As Integer = 1 To ptCount
                    PointFromBhr(hasZ, hasM, pointsBhr, pointEx)
                    pointsEx.Add(pointEx)
                Next
                ftl.AddFeature(New MultiPoint(pointsEx))
            Next
            infoBhr.Dispose()
            pointsBhr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Call this method to read polylines/polygons
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read into</param>
    ''' <param name="hr">The HDFReader to read out of</param>
    ''' <param name="datasetName">The group name of the dataset</param>
    ''' <param name="sanitizeDuplicatePoints">Defaults to false. If true, consecutive points with the same X and Y are read only once.</param>
    Public Shared Sub ReadPolyFeatures(ftl As FeatureLayer, hr As H5Reader, datasetName As String, Optional sanitizeDuplicatePoints As Boolean = False, Optional forcePolygon As Boolean = False)
        Dim hasZ As Boolean, hasM As Boolean, isPolygon As Boolean
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim partBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Double) = Nothing
        Dim pointEx As PointM
        Dim pointsEx As PointMs

        If BeginPolyBhr(hr, datasetName, hasZ, hasM, isPolygon, infoBhr, partBhr, pointsBhr) Then
            ' forcePolygon overrides the "Feature Type" attribute.
            If forcePolygon Then isPolygon = True
            pointsEx = New PointMs()
            For r As Integer = 0 To infoBhr.Rows - 1
                Dim ptStartingIndex As Integer, ptCount As Integer, partStartingIndex As Integer, partCount As Integer
                infoBhr.ReadRow(ptStartingIndex, ptCount, partStartingIndex, partCount)
                Dim partsArray As Integer() = Nothing

                ' Part rows are read in order, partCount of them per feature. Only each part's
                ' starting index is kept; the part point count is read and dropped.
                If partBhr IsNot Nothing Then
                    Dim partsList = New List(Of Integer)()
                    For j As Integer = 1 To partCount
                        Dim partPartStartingIndex As Integer, partPtCount As Integer
                        partBhr.ReadRow(partPartStartingIndex, partPtCount)
                        partsList.Add(partPartStartingIndex)
                    Next
                    partsArray = partsList.ToArray()
                End If

                pointsEx.Clear()
                If ptCount > pointsEx.Capacity Then
                    pointsEx.Capacity = BoundedCapacity(ptCount, pointsBhr.Rows)
                End If
                ' This starts at Double.MinValue so the first point is kept. With
                ' sanitizeDuplicatePoints, a point with the same X and Y as the last kept one
                ' is skipped; for example, (1,1), (1,1), (2,2), (1,1) keeps (1,1), (2,2),
                ' (1,1).
                Dim lastPoint As PointM = New PointM(Double.MinValue, Double.MinValue)
                For j As Integer = 1 To ptCount
                    PointFromBhr(hasZ, hasM, pointsBhr, pointEx)
                    If Not sanitizeDuplicatePoints OrElse Not lastPoint.EqualXY(pointEx) Then
                        pointsEx.Add(pointEx)
                        lastPoint = pointEx
                    End If
                Next

                ' Row r replaces the layer's feature at that index when one exists and is
                ' appended otherwise. So geometry can be loaded into a layer whose rows
                ' already exist.
                If ftl.FeatureCount <= r Then
                    If isPolygon Then
                        ftl.AddFeature(New Polygon(pointsEx, partsArray))
                    Else
                        ftl.AddFeature(New Polyline(pointsEx, partsArray))
                    End If
                Else
                    If isPolygon Then
                        ftl.SetFeature(r, New Polygon(pointsEx, partsArray))
                    Else
                        ftl.SetFeature(r, New Polyline(pointsEx, partsArray))
                    End If
                End If
            Next
            infoBhr.Dispose()
            If partBhr IsNot Nothing Then
                partBhr.Dispose()
            End If
            pointsBhr.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Call this method to read triangulated irregular networks
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read into</param>
    ''' <param name="hr">The HDFReader to read out of</param>
    ''' <param name="datasetname">The group name of the dataset</param>
    Public Shared Sub ReadTINFeatures(ftl As FeatureLayer, hr As H5Reader, datasetname As String)
        Dim hasZ As Boolean, hasM As Boolean
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim triBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Double) = Nothing

        Dim pointEx As PointM
        Dim pointsEx As PointMs
        If BeginTINBhr(hr, datasetname, hasZ, hasM, infoBhr, triBhr, pointsBhr) Then
            Try
            pointsEx = New PointMs()
            For r As Integer = 0 To infoBhr.Rows - 1
                Dim ptStartingIndex As Integer, ptCount As Integer, triStartingIndex As Integer, triCount As Integer
                infoBhr.ReadRow(ptStartingIndex, ptCount, triStartingIndex, triCount)

                ' triCount is checked against the whole Triangles dataset before the array is
                ' sized. A negative count, or one above the total rows (such as 10 when the
                ' dataset has 8), throws.
                If triCount < 0 OrElse triCount > triBhr.Rows Then
                    Throw New Exception("Malformed TIN hdf5 dataset " & datasetname)
                End If
                Dim triangles(triCount - 1) As TinHelpers.TriangleStruct

                ' Triangle and point rows are both consumed in order, like the other readers.
                For i1 As Integer = 0 To triCount - 1
                    triBhr.ReadRow(triangles(i1).P0, triangles(i1).P1, triangles(i1).P2)
                Next

                pointsEx.Clear()
                If ptCount > pointsEx.Capacity Then
                    pointsEx.Capacity = BoundedCapacity(ptCount, pointsBhr.Rows)
                End If
                For j As Integer = 1 To ptCount
                    PointFromBhr(hasZ, hasM, pointsBhr, pointEx)
                    pointsEx.Add(pointEx)
                Next

                Dim tin As New Tin(pointsEx, triangles)
                ' Edges and adjacency are built once the points and triangles are in place,
                ' before the feature joins the layer.
                tin.ComputeEdgesAndAdjacentTriangles()
                ftl.AddFeature(tin)

            Next
            Finally
                infoBhr.Dispose()
                triBhr.Dispose()
                pointsBhr.Dispose()
            End Try
        End If
    End Sub

#End Region

#Region "Write Features"

    ''' <summary>
    ''' Call this code to write the full polyline segments to a file
    ''' </summary>
    ''' <param name="ftl">The feature layer to read from</param>
    ''' <param name="hw">The HDFWriter to write to</param>
    ''' <param name="datasetName">The Point dataset name</param>
    Public Shared Sub WritePointFeatures(ftl As PointFeatureLayer, hw As H5Writer, datasetName As String)
        ' The old dataset is removed first, so an empty layer leaves no point dataset behind.
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
        Dim dt = ftl.FeatureTable()
        If dt.Rows.Count > 0 Then
            Dim extent As Extent = ftl.Extent
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing
            ' Write the data
            BeginPointBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, pointsBhw)
            ' Only Point features are written, one row each, in layer order.
            For Each pt As Point In ftl.FeaturesOfType(Of Point)
                WritePointHelper(extent, pointsBhw, pt.PointM)
            Next
            pointsBhw.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Call this method to write simple point features
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read from</param>
    ''' <param name="hw">The HDFWriter to write to</param>
    ''' <param name="datasetName">The name of the Points dataset</param>
    Public Shared Sub WriteMultiPointFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)
        If hw.ExistsAsDataset(datasetName) Then
            hw.Delete(datasetName)
        End If
        DeletePointsDataset(hw, datasetName)

        Dim dt = ftl.FeatureTable()
        If dt.Rows.Count > 0 Then
            ' The extent is computed if missing, because its HasZ and HasM fix the point
            ' column layout.
            If ftl.Extent Is Nothing Then ftl.ComputeExtent()
            Dim extent As Extent = ftl.Extent
            Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing

            ' Write the data
            BeginPointsBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, infoBhw, pointsBhw)
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim feature As Feature = ftl.Feature(i)
                If TypeOf feature Is MultiPoint Then
                    Dim mp As MultiPoint = CType(feature, MultiPoint)
                    ' RowsWritten, taken before this feature's points, is its starting index.
                    ' For example, features of 3, 0 and 2 points give Info rows (0,3), (3,0),
                    ' (3,2).
                    infoBhw.AddRow(pointsBhw.RowsWritten, mp.Count)

                    For j As Integer = 0 To mp.Count - 1
                        WritePointHelper(extent, pointsBhw, mp.PointM(j))
                    Next
                Else
                    ' Other feature types still get an Info row with count 0, so Info row i
                    ' stays matched to table row i.
                    infoBhw.AddRow(pointsBhw.RowsWritten, 0)
                End If
            Next
            infoBhw.Dispose()
            pointsBhw.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Call this method to write polylines to files
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read out of</param>
    ''' <param name="hw">The HDFWriter to write into</param>
    ''' <param name="datasetName">The polyline dataset to write to</param>
    Public Shared Sub WritePolylineFeatures(ftl As PolylineFeatureLayer, hw As H5Writer, datasetName As String)
        WritePolyFeatures(ftl, hw, datasetName, False)
    End Sub

    ''' <summary>
    ''' Call this method to write polygons to a file
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read out of</param>
    ''' <param name="hw">The HDFWriter to write into</param>
    ''' <param name="datasetName">The polygon dataset to write to</param>
    Public Shared Sub WritePolygonFeatures(ftl As PolygonFeatureLayer, hw As H5Writer, datasetName As String)
        WritePolyFeatures(ftl, hw, datasetName, True)
    End Sub

    ''' <summary>
    ''' Call this method to write polyline/polygon segments to file
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read out of</param>
    ''' <param name="hw">The HDFWriter to write into</param>
    ''' <param name="datasetName">The dataset to be written. This can be an empty dataset.</param>
    ''' <param name="isPolygon">True if a polygon, false if a polyline</param>
    Private Shared Sub WritePolyFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String, isPolygon As Boolean)

        ' Prep
        DeletePolyDataset(hw, datasetName)

        Dim dt = ftl.FeatureTable()
        If dt.Rows.Count > 0 Then
            ' The extent is computed if missing, because its HasZ and HasM fix the point
            ' column layout.
            If ftl.Extent Is Nothing Then ftl.ComputeExtent()
            Dim extent As Extent = ftl.Extent
            Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim partBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing

            ' Write the data
            BeginPolyBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, isPolygon, infoBhw, partBhw, pointsBhw)
            For Each p As Feature In ftl.Features()
                If TypeOf (p) Is Polyline Then
                    Dim line As Polyline = CType(p, Polyline)
                    ' The starting indexes are taken before this feature's rows are added, so
                    ' they point at its first point and its first part.
                    infoBhw.AddRow(pointsBhw.RowsWritten, line.Count, partBhw.RowsWritten, line.PartsCount)

                    For j As Integer = 0 To line.PartsCount - 1
                        ' Part starts are stored as PartStartIndex gives them, and on reading
                        ' they are the only part data passed back.
                        partBhw.AddRow(line.PartStartIndex(j), line.PointCountInPart(j))
                    Next

                    For j As Integer = 0 To line.Count - 1
                        WritePointHelper(extent, pointsBhw, line.PointM(j))
                    Next
                Else
                    ' Other feature types get an empty Info row, so Info rows stay aligned
                    ' with table rows.
                    infoBhw.AddRow(pointsBhw.RowsWritten, 0, 0, 0)
                End If
            Next
            infoBhw.Dispose()
            partBhw.Dispose()
            pointsBhw.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Call this method to write triangulated irregular networks to file
    ''' </summary>
    ''' <param name="ftl">The FeatureLayer to read out of</param>
    ''' <param name="hw">The HDFWriter to write into</param>
    ''' <param name="datasetName">The TIN to write to</param>
    Public Shared Sub WriteTINFeatures(ftl As FeatureLayer, hw As H5Writer, datasetName As String)

        ' All three TIN datasets are removed before Begin creates them again.
        DeleteTINDataset(hw, datasetName)

        Dim dt = ftl.FeatureTable()
        If dt.Rows.Count > 0 Then
            If ftl.Extent Is Nothing Then ftl.ComputeExtent()
            Dim extent As Extent = ftl.Extent
            Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim triBhw As HDFBufferedWriter(Of Integer) = Nothing
            Dim pointsBhw As HDFBufferedWriter(Of Double) = Nothing

            If ftl.Extent Is Nothing Then ftl.ComputeExtent()

            BeginTINBhw(hw, datasetName, dt.Rows.Count, extent.HasZ, extent.HasM, infoBhw, triBhw, pointsBhw)
            For i As Integer = 0 To dt.Rows.Count - 1
                Dim feature As Feature = ftl.Feature(i)
                If TypeOf feature Is Tin Then
                    Dim tin As Tin = CType(feature, Tin)
                    ' The starting indexes are taken before this feature's points and
                    ' triangles are added.
                    infoBhw.AddRow(pointsBhw.RowsWritten, tin.Count, triBhw.RowsWritten, tin.TriangleCount())
                    Dim p0 As Integer, p1 As Integer, p2 As Integer
                    For j As Integer = 0 To tin.TriangleCount - 1
                        tin.TrianglePoints(j, p0, p1, p2)
                        triBhw.AddRow(p0, p1, p2)
                    Next
                    For j As Integer = 0 To tin.Count - 1
                        WritePointHelper(extent, pointsBhw, tin.PointM(j))
                    Next
                Else
                    infoBhw.AddRow(pointsBhw.RowsWritten, 0)
                End If
            Next
            infoBhw.Dispose()
            triBhw.Dispose()
            pointsBhw.Dispose()
        End If
    End Sub

#End Region

#Region "Multipoint Collections"

    ''' <summary>
    ''' Call this function to read point collections
    ''' </summary>
    ''' <param name="ftl">The Point feature layer to read into</param>
    ''' <param name="hr">The H5Reader to read from</param>
    ''' <param name="datasetName">The group address of the dataset</param>
    ''' <param name="colName">The column name to write to</param>
    Public Shared Sub ReadPointCollection(Of T As {List(Of Point2D), New})(ftl As FeatureLayer, hr As H5Reader, datasetname As String, colName As String)
        ' Info row r fills table row r. An empty table reads nothing.
        Dim dt As DataTable = ftl.FeatureTable()
        If dt.Rows.Count > 0 Then
            Dim colNum As Integer = dt.Columns.IndexOf(colName)
            If colNum < 0 Then
                Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' not found.")
            Else
                If Not ftl.ColumnMatchesType(colNum, GetType(IEnumerable(Of Point2D))) Then
                    Throw New Exception("Error reading feature columns from file: " & hr.Filename & " column: '" & colName & "' is not a Point2DCollection type.")
                End If
            End If

            Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
            Dim pointsBhr As HDFBufferedReader(Of Single) = Nothing
            If BeginProfilesBhr(hr, datasetname, infoBhr, pointsBhr) Then
                Dim index As Integer, points As Integer, x As Single, y As Single
                For r As Integer = 0 To infoBhr.Rows - 1
                    ' index is read but not used. Points are taken in order, so Values rows
                    ' must follow Info order.
                    infoBhr.ReadRow(index, points)
                    Dim pointCollection As New T()
                    pointCollection.Capacity = BoundedCapacity(points, pointsBhr.Rows)
                    For j As Integer = 1 To points
                        pointsBhr.ReadRow(x, y)
                        pointCollection.Add(New Point2D(x, y))
                    Next

                    dt.Rows(r)(colNum) = pointCollection
                Next
                infoBhr.Dispose()
                pointsBhr.Dispose()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Uses the same in-order layout, but each collection goes to the callback with its Info
    ''' row number instead of into a table.
    ''' </summary>
    Public Shared Sub ReadPointCollection(hr As H5Reader, datasetname As String, SetPointCollection As Action(Of Integer, List(Of Point2D)))
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Single) = Nothing
        If BeginProfilesBhr(hr, datasetname, infoBhr, pointsBhr) Then
            Dim index As Integer, points As Integer, x As Single, y As Single
            Dim pointCollection As List(Of Point2D)
            For i As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(index, points)
                pointCollection = New List(Of Point2D)
                pointCollection.Capacity = BoundedCapacity(points, pointsBhr.Rows)
                For j As Integer = 1 To points
                    pointsBhr.ReadRow(x, y)
                    pointCollection.Add(New Point2D(x, y))
                Next
                SetPointCollection.Invoke(i, pointCollection)
            Next
            infoBhr.Dispose()
            pointsBhr.Dispose()
        End If
    End Sub


    ''' <summary>
    ''' Returns one list per Info row, or an empty list when either dataset is missing.
    ''' </summary>
    Public Shared Function ReadPointCollection(hr As H5Reader, datasetname As String) As List(Of List(Of Point2D))
        Dim pointCollectionList As New List(Of List(Of Point2D))
        Dim infoBhr As HDFBufferedReader(Of Integer) = Nothing
        Dim pointsBhr As HDFBufferedReader(Of Single) = Nothing
        If BeginProfilesBhr(hr, datasetname, infoBhr, pointsBhr) Then
            Dim index As Integer, points As Integer, x As Single, y As Single
            Dim pointCollection As List(Of Point2D)
            For i As Integer = 0 To infoBhr.Rows - 1
                infoBhr.ReadRow(index, points)
                pointCollection = New List(Of Point2D)
                pointCollection.Capacity = BoundedCapacity(points, pointsBhr.Rows)
                For j As Integer = 1 To points
                    pointsBhr.ReadRow(x, y)
                    pointCollection.Add(New Point2D(x, y))
                Next
                pointCollectionList.Add(pointCollection)
            Next
            infoBhr.Dispose()
            pointsBhr.Dispose()
        End If
        Return pointCollectionList
    End Function

    ''' <summary>
    ''' Call this function to write point collections
    ''' </summary>
    ''' <param name="ftl">The Point feature layer to read from</param>
    ''' <param name="hw">The H5Writer to write to</param>
    ''' <param name="datasetName">The group address of the dataset</param>
    ''' <param name="colName">The column name to read from</param>
    Public Shared Sub WritePointCollection(ftl As FeatureLayer, hw As H5Writer, datasetName As String, colName As String)
        Dim dt As DataTable = ftl.FeatureTable()
        If dt.Rows.Count > 0 Then
            Dim colNum As Integer = dt.Columns.IndexOf(colName)
            If colNum < 0 Then
                Throw New Exception("Error writing layer columns to HDF5. Profile column " + colName + " not found.")
            Else
                If Not ftl.ColumnMatchesType(colNum, GetType(IEnumerable(Of Point2D))) Then
                    Throw New Exception("Error writing layer columns to HDF5. Profile " + colName + " is not a collection of Point2D.")
                End If
            End If

            ' Column values are passed lazily. DBNull becomes Nothing, which the writer stores
            ' as a row with count 0.
            Dim columnValues = ftl.FeatureRows().Select(Function(row) row(colNum))
            Dim profileFunc As Func(Of Object, IEnumerable(Of Point2D)) = Function(obj) As IEnumerable(Of Point2D)
                                                                              If IsDBNull(obj) Then
                                                                                  Return Nothing
                                                                              Else
                                                                                  Return CType(obj, IEnumerable(Of Point2D))
                                                                              End If
                                                                          End Function
            WritePointCollection(hw, datasetName, columnValues.Select(profileFunc), "X", "Y")
        End If
    End Sub

    ''' <summary>
    ''' Call this method to begin writing a dataset of multipoints to HDF5
    ''' </summary>
    ''' <param name="hw">The hdf5file to write into</param>
    ''' <param name="datasetName">The full hdf path to the dataset</param>
    ''' <param name="pointCollections">An IEnumerable list of IEnumerables Points to write to the dataset.</param>
    Public Shared Sub WritePointCollection(hw As H5Writer, datasetName As String, pointCollections As IEnumerable(Of IEnumerable(Of Point2D)), Optional xAttributeName As String = "X", Optional yAttributeName As String = "Y")
        ' The old Info and Values are removed first.
        DeleteMultipointDataset(hw, datasetName)
        Dim infoBhw As HDFBufferedWriter(Of Integer) = Nothing
        Dim pointBhw As HDFBufferedWriter(Of Single) = Nothing

        ' Write the data
        BeginProfile(hw, datasetName, pointCollections.Count, infoBhw, pointBhw, xAttributeName, yAttributeName)
        For Each pointCollection As IEnumerable(Of Point2D) In pointCollections
            ' Nothing or an empty collection keeps an Info row with count 0, so Info row i
            ' matches input item i.
            If pointCollection Is Nothing OrElse pointCollection.Count = 0 Then
                infoBhw.AddRow(pointBhw.RowsWritten, 0)
            Else
                infoBhw.AddRow(pointBhw.RowsWritten, pointCollection.Count)
                For Each p As Point2D In pointCollection
                    ' Coordinates are stored in a Single dataset.
                    pointBhw.AddRow(p.X, p.Y)
                Next
            End If

        Next
        infoBhw.Dispose()
        pointBhw.Dispose()
    End Sub

    ''' <summary>
    ''' Reads both datasets whole. For each Info row it returns the Values starting row, the
    ''' count, and the first-column values of the profile's first and last rows. Unlike the
    ''' in-order readers, this one uses the stored starting index.
    ''' </summary>
    Public Shared Function ReadProfileMetadata(hr As H5Reader, datasetPrefix As String) As List(Of SavedProfileInfo)
        Dim info As New List(Of SavedProfileInfo)
        Dim infoName As String = datasetPrefix & " Info"
        Dim valuesName As String = datasetPrefix & " Values"

        If hr.ExistsAsDataset(infoName) AndAlso hr.ExistsAsDataset(valuesName) Then
            Dim i(,) As Integer = Nothing
            hr.ReadDataset(infoName, i)
            Dim v(,) As Single = Nothing
            hr.ReadDataset(valuesName, v)
            For r As Integer = 0 To i.GetLength(0) - 1
                Dim index As Integer = i(r, 0)
                Dim count As Integer = i(r, 1)
                ' A zero count has no rows to index, so 0 is used for both values.
                If count = 0 Then
                    info.Add(New SavedProfileInfo(index, count, 0.0F, 0.0F, hr.Filename, datasetPrefix & " Values"))
                Else
                    ' For example, index 10 with count 4 takes v(10, 0) and v(13, 0).
                    info.Add(New SavedProfileInfo(index, count, v(index, 0), v(index + count - 1, 0), hr.Filename, datasetPrefix & " Values"))
                End If
            Next
        End If

        Return info
    End Function

#End Region

#Region "Write Raster attributes"

    '''<summary>
    ''' Saves the raster dimensions as attributes.
    '''</summary>
    '''<param name="hw">The h5 file to act upon.</param>
    '''<param name="objectName">The group or dataset to save attributes to.</param>
    '''<param name="raster">A RasterM object to pul attributes from.</param>
    Public Shared Sub SaveAttribute(hw As H5Writer, objectName As String, raster As RasterM, Optional attributePrefix As String = "Raster")

        ' Each attribute name is the prefix plus a fixed suffix, e.g. "Raster Rows" with the
        ' default prefix. TryReadRaster builds the same names and must stay in step.
        Dim rasterRows As String = attributePrefix & " Rows"
        Dim rasterCols As String = attributePrefix & " Cols"

        Dim rasterLeft As String = attributePrefix & " Left"
        Dim rasterTop As String = attributePrefix & " Top"
        Dim rasterCellSize As String = attributePrefix & " Cellsize"

        hw.WriteAttribute(objectName, rasterCols, raster.Cols)
        hw.WriteAttribute(objectName, rasterRows, raster.Rows)
        hw.WriteAttribute(objectName, rasterLeft, raster.Left)
        hw.WriteAttribute(objectName, rasterTop, raster.Top)
        hw.WriteAttribute(objectName, rasterCellSize, raster.CellSize)

    End Sub

    '''<summary>
    ''' Opens the raster dimensions from the attributes.
    '''</summary>
    '''<param name="hr">The h5 file to act upon.</param>
    '''<param name="objectName">The group or dataset to read attributes from.</param>
    '''<param name="raster">Returns the RasterM object built from the attributes.</param>
    Public Shared Function TryReadRaster(hr As H5Reader, objectName As String, ByRef raster As RasterM, Optional attributePrefix As String = "Raster") As Boolean
        Dim rasterRows = attributePrefix & " Rows"
        Dim rasterCols = attributePrefix & " Cols"

        Dim rasterLeft = attributePrefix & " Left"
        Dim rasterTop = attributePrefix & " Top"
        Dim rasterCellSize = attributePrefix & " Cellsize"

        Dim cols As Integer, rows As Integer, left As Double, top As Double, cellsize As Double

        ' Any missing attribute returns False and leaves raster as passed.
        If hr.TryReadAttributeScalar(objectName, rasterRows, rows) = False Then Return False
        If hr.TryReadAttributeScalar(objectName, rasterCols, cols) = False Then Return False
        If hr.TryReadAttributeScalar(objectName, rasterLeft, left) = False Then Return False
        If hr.TryReadAttributeScalar(objectName, rasterTop, top) = False Then Return False

        ' The cell size is looked up as "Cellsize" first and then as "CellSize". SaveAttribute
        ' writes "Cellsize".
        If (hr.TryReadAttributeScalar(objectName, rasterCellSize, cellsize) OrElse
                hr.TryReadAttributeScalar(objectName, attributePrefix & " CellSize", cellsize)) = False Then Return False

        ' The raster is placed by its top-left corner (Left, Top).
        raster = New RasterM(New PointM(left, top), rows, cols, cellsize)
        Return True
    End Function

#End Region

End Class
