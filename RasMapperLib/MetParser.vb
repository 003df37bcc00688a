' Reads meteorological input definitions from HDF5 groups and datasets and turns them into
' in-memory point time series, point paired data, processed plan tables and meteorology layers.
' The public entry points read a "Source" or "Mode" attribute and hand the dataset to a private
' loader, which takes values either from a compound table inside the HDF file or from an external
' DSS file through the Garnemex reader. The two point batch methods each keep a per-call cache of
' DSS readers and catalogs keyed by filename. Each DSS file is therefore opened and cataloged once
' per batch, and the cache is disposed after the whole batch. Most failures are reported through
' the ProgressReporter and signalled by returning Nothing, and batch results keep one entry per
' requested dataset, in request order.
Imports System.IO
Imports Geospatial.GDALAssist
Imports H5Assist

Imports Utility
Imports Utility.Extensions

Public Class MetParser
    ''' <summary>
    ''' Attribute names for the series data type and units. The point table loader requires both,
    ''' while LoadProcessedTimeSeriesData checks only the units, and only when asked to.
    ''' </summary>
    Public Const DataTypeAttribute As String = "Time Series Data Type"
    Public Const DataUnitsAttribute As String = "Time Series Data Units"

#Region "Point Parsing"

    ''' <summary>
    ''' Returns a list parallel to datasets: entry i is the series for datasets(i), or Nothing when
    ''' that dataset is absent, has no Source, has an unknown Source or fails to load. Callers can
    ''' therefore match results to requests by position. An exception for one dataset is reported
    ''' and recorded as Nothing, and the loop carries on with the next.
    ''' </summary>
    Public Shared Function TryParsePointTimeSeries(hr As H5Assist.VB.H5Reader, datasets As List(Of String), Optional prog As ProgressReporter = Nothing) As List(Of MetTimeSeries)
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim lst As New List(Of MetTimeSeries)

        ' Reader and catalog caches keyed by DSS filename, filled lazily by
        ' PointLoadTimeSeriesFromDss so that several datasets pointing at one file share one
        ' reader. Both dictionaries are always added to together.
        Dim dssHolder As New Dictionary(Of String, Garnemex.Dss.DssReader)
        Dim dssCats As New Dictionary(Of String, Garnemex.Dss.DssPathCollection)

        For i = 0 To datasets.Count - 1
            Try
                Dim ds = datasets(i)
                If Not hr.ExistsAsDataset(ds) Then
                    lst.Add(Nothing)
                    Continue For
                End If

                Dim source As String = hr.TryReadStringAttributeScalar(ds, "Source")
                If String.IsNullOrEmpty(source) Then
                    prog.ReportError($"No valid source found for {ds}")
                    lst.Add(Nothing)
                    Continue For
                End If
                If source = "Table" Then
                    lst.Add(PointLoadTimeSeriesFromTable(hr, ds, prog))
                ElseIf source = "DSS" Then
                    lst.Add(PointLoadTimeSeriesFromDss(hr, ds, dssHolder, dssCats, prog))
                ElseIf source = "Constant" Then
                    ' Constant source: a NaN value falls back to -9999, and the type is fixed to
                    ' per-aver whatever the dataset's other attributes say.
                    Dim value As Single = hr.TryReadSingleAttributeScalar(ds, "Constant Value", -9999)
                    If Single.IsNaN(value) Then value = -9999
                    Dim type As String = "per-aver"
                    Dim unit As String = hr.TryReadStringAttributeScalar(ds, "Constant Units")
                    lst.Add(MetTimeSeries.ConstantValue(value, unit, type))
                Else
                    prog.ReportError($"Unknown Data Source: {source.InDoubleQuotes}")
                    lst.Add(Nothing)
                End If
            Catch ex As Exception
                prog.ReportError(ex.Message)
                lst.Add(Nothing)
            End Try
        Next

        ' Readers are disposed only after every dataset is processed, because a later dataset may
        ' reuse a reader opened for an earlier one.
        For Each dss In dssHolder
            dss.Value?.Dispose()
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Uses the same per-dataset dispatch and parallel result list as TryParsePointTimeSeries, but
    ''' builds paired data. The Constant source is reported as invalid here and yields Nothing.
    ''' </summary>
    Public Shared Function TryParsePointPairedData(hr As H5Assist.VB.H5Reader, datasets As List(Of String), Optional prog As ProgressReporter = Nothing) As List(Of MetPairedData)
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim lst As New List(Of MetPairedData)

        ' A separate reader and catalog cache for this batch, filled by PointLoadPairedDataFromDss
        ' and disposed at the end.
        Dim dssHolder As New Dictionary(Of String, Garnemex.Dss.DssReader)
        Dim dssCats As New Dictionary(Of String, Garnemex.Dss.DssPathCollection)

        For i = 0 To datasets.Count - 1
            Try
                Dim ds = datasets(i)
                If Not hr.ExistsAsDataset(ds) Then
                    lst.Add(Nothing)
                    Continue For
                End If

                Dim source As String = hr.TryReadStringAttributeScalar(ds, "Source")
                If String.IsNullOrEmpty(source) Then
                    prog.ReportError($"No valid source found for {ds}")
                    lst.Add(Nothing)
                    Continue For
                End If
                If source = "Table" Then
                    lst.Add(PointLoadPairedDataFromTable(hr, ds, prog))
                ElseIf source = "DSS" Then
                    lst.Add(PointLoadPairedDataFromDss(hr, ds, dssHolder, dssCats, prog))
                ElseIf source = "Constant" Then
                    prog.ReportError("Error, Data Source 'Constant' invalid for Paired Data.")
                    lst.Add(Nothing)
                Else
                    prog.ReportError($"Unknown Data Source: {source.InDoubleQuotes}")
                    lst.Add(Nothing)
                End If
            Catch ex As Exception
                prog.ReportError(ex.Message)
                lst.Add(Nothing)
            End Try
        Next

        For Each dss In dssHolder
            dss.Value?.Dispose()
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Builds a series from a compound table with Date, Simulation Time and Value columns, plus
    ''' unit and data-type attributes. The Time Series Mode attribute decides which column supplies
    ''' the time axis, yet all three columns must exist even though each mode reads only some of
    ''' them.
    ''' </summary>
    Private Shared Function PointLoadTimeSeriesFromTable(hr As H5Assist.VB.H5Reader, ds As String, prog As ProgressReporter) As MetTimeSeries
        ' A literal double-quote character, used only to quote the mode in the final error
        ' message.
        Const q As String = """"

        Dim table As H5Assist.CompoundDataset = hr.ReadCompoundDataset(ds)
        Dim source = $" from {ds.InDoubleQuotes}"
        Dim dateCol = table.GetColumn(Of String)("Date")
        Dim timeCol = table.GetColumn(Of Double)("Simulation Time")
        Dim valueCol = table.GetColumn(Of Single)("Value")

        If dateCol Is Nothing OrElse timeCol Is Nothing OrElse valueCol Is Nothing Then
            prog.ReportError($"Invalid columns in {ds.InDoubleQuotes}")
            Return Nothing
        End If

        ' The length of the Value column sets the row count, and the Date and Simulation Time
        ' columns are indexed up to it in the irregular modes.
        Dim rowcount = valueCol.Count
        If rowcount = 0 Then
            prog.ReportError($"No values provided for {ds.InDoubleQuotes}")
            Return Nothing
        End If

        Dim unit As String = hr.TryReadStringAttributeScalar(ds, DataUnitsAttribute)
        Dim dtype As String = hr.TryReadStringAttributeScalar(ds, DataTypeAttribute)
        If String.IsNullOrEmpty(unit) Then
            prog.ReportError($"No unit tag found{source}")
            Return Nothing
        End If
        If String.IsNullOrEmpty(dtype) Then
            prog.ReportError($"No data-type tag found{source}")
            Return Nothing
        End If


        Dim tsmode As String = hr.TryReadStringAttributeScalar(ds, "Time Series Mode")
        ' Regular Interval: the step is the parsed time unit scaled by the integer increment, so a
        ' unit of minutes with increment 15 gives a 15-minute TimeSpan. The values are taken in
        ' order at that step.
        If tsmode = "Regular Interval" Then
            Dim rtsunitstr As String = hr.TryReadStringAttributeScalar(ds, "Time Series Time Interval")

            Dim rtsunit As Utility.Units.Time = Utility.Units.Time.TryParse(rtsunitstr)
            If rtsunit Is Nothing Then
                prog.ReportError($"Could not parse RTS units: {rtsunitstr.InDoubleQuotes}{source}")
                Return Nothing
            End If
            Dim rtsincrement As Integer
            If Not hr.TryReadAttributeScalar(ds, "Time Series Time Increment", rtsincrement) Then
                prog.ReportError($"Error finding RTS increment {source}")
                Return Nothing
            End If
            Dim increment As TimeSpan = rtsunit.ToTimespan(rtsincrement)

            Dim hasfixedstart As Boolean
            ' The fixed-start flag is mandatory. If the attribute is missing, loading stops
            ' instead of defaulting to either branch.
            If Not hr.TryReadAttributeScalar(ds, "Time Series Use Fixed Start", hasfixedstart) Then
                prog.ReportError($"Missing required attribute 'Time Series Use Fixed Start'")
                Return Nothing
            End If

            ' Without a fixed start, FromRTS gets no start date. With one, the start comes from an
            ' GARNEMEX date string.
            If Not hasfixedstart Then
                Return MetTimeSeries.FromRTS(valueCol, increment, unit, dtype)
            Else
                Dim fixedstart As String = hr.TryReadStringAttributeScalar(ds, "Time Series Fixed Start")
                Dim fixedstartDateTime As Date
                If Not Garnemex.Dss.Time.TryConvertFromGarnemexDateTime(fixedstart, fixedstartDateTime) Then
                    prog.ReportError($"Error parsing time {fixedstart.InDoubleQuotes}{source}")
                    Return Nothing
                End If
                Return MetTimeSeries.FromRTS(valueCol, fixedstartDateTime, increment, unit, dtype)
            End If

        ElseIf tsmode = "Irregular Fixed" Then
            ' Irregular Fixed: every Date string must convert. The first bad one aborts the whole
            ' series instead of leaving a gap.
            Dim dates(rowcount - 1) As Date
            For i = 0 To rowcount - 1
                Dim d As Date
                If Garnemex.Dss.Time.TryConvertFromGarnemexDateTime(dateCol(i), d) Then
                    dates(i) = d
                Else
                    prog.ReportError($"Illegal date string: {dateCol(i).InDoubleQuotes}{source}")
                    Return Nothing
                End If
            Next

            Return New MetTimeSeries(valueCol, dates, unit, dtype)

        ElseIf tsmode = "Irregular Floating" Then
            ' Irregular Floating: the Simulation Time column holds offsets in the named unit, and
            ' they are handed on in days.
            Dim tunitstr As String = hr.TryReadStringAttributeScalar(ds, "Simulation Time Units")
            Dim tunit As Utility.Units.Time = Utility.Units.Time.TryParse(tunitstr)
            If tunit Is Nothing Then
                prog.ReportError($"Could not parse simulation time units: {tunitstr.InDoubleQuotes}{source}")
                Return Nothing
            End If

            ' When the unit is already days, the column is passed through without a copy or a NaN
            ' check.
            If tunit.Equals(Units.Time.Days) Then
                'nothing to convert
                Return New MetTimeSeries(valueCol, timeCol, unit, dtype)
            Else
                ' days is the length of one source unit in days. For hours it is 1/24, so an
                ' offset of 36 becomes 1.5.
                Dim days As Double = tunit.ConvertTo(Units.Time.Days, 1)

                Dim tcol2(rowcount - 1) As Double
                For i = 0 To rowcount - 1
                    Dim d = timeCol(i)
                    ' NaN offsets are checked only on this converting path, and the first one
                    ' aborts the series.
                    If Double.IsNaN(d) Then
                        prog.ReportError($"Illegal date offset NaN {source}")
                        Return Nothing
                    End If
                    tcol2(i) = d * days
                Next

                Return New MetTimeSeries(valueCol, tcol2, unit, dtype)
            End If
        Else
            ' Covers a missing mode attribute as well as any unrecognised text.
            prog.ReportError($"Error parsing table mode {q}{tsmode}{q} from {ds.InDoubleQuotes}")
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Reads a two-column paired table. The column names come from the Column Names attribute, with
    ''' per-column data types and optional units from sibling attributes. LoadProcessedPairedData
    ''' also uses this loader.
    ''' </summary>
    Private Shared Function PointLoadPairedDataFromTable(hr As H5Assist.VB.H5Reader, ds As String, prog As ProgressReporter) As MetPairedData

        Dim table As H5Assist.CompoundDataset = hr.ReadCompoundDataset(ds)
        Dim source = $" from {ds.InDoubleQuotes}"
        If Not hr.ExistsAsAttribute(ds, "Column Names") Then
            prog.ReportError($"Error, missing required attribute 'Column Names'")
            Return Nothing
        End If
        If Not hr.ExistsAsAttribute(ds, "Column Data Types") Then
            prog.ReportError($"Error, missing required attribute 'Column Data Types'")
            Return Nothing
        End If
        Dim values() As String = Nothing
        Dim dtypes() As String = Nothing
        Dim units() As String = Nothing
        hr.ReadAttribute(ds, "Column Names", values)
        hr.ReadAttribute(ds, "Column Data Types", dtypes)
        If hr.ExistsAsAttribute(ds, "Column Data Units") Then
            hr.ReadAttribute(ds, "Column Data Units", units)
        Else
            ' Without a units attribute the array is only sized, so its entries stay Nothing and
            ' both units passed on are Nothing, not empty strings.
            ReDim units(values.Count)
        End If

        ' Exactly two names are required. The first names the ordinate column and the second the
        ' value column.
        If values.Count <> 2 Then
            prog.ReportError("Error: Only 2 columns allowed for the PairedData object.")
            Return Nothing
        End If

        Dim ordinates = table.GetColumn(Of Single)(values(0))
        Dim vals = table.GetColumn(Of Single)(values(1))
        If ordinates Is Nothing OrElse vals Is Nothing Then
            prog.ReportError($"Invalid columns in {ds.InDoubleQuotes}")
            Return Nothing
        End If

        Dim u1 As String = "" : Dim u2 As String = ""
        Dim t1 As String = "" : Dim t2 As String = ""
        ' Entries 0 and 1 of the units and types attributes pair with the ordinate and value
        ' columns, in that order.
        If units IsNot Nothing Then
            u1 = units(0) : u2 = units(1)
        End If
        If dtypes IsNot Nothing Then
            t1 = dtypes(0) : t2 = dtypes(1)
        End If

        Return New MetPairedData(ordinates, vals, u1, t1, u2, t2)

    End Function

    ''' <summary>
    ''' Loads a series from the DSS file and pathname named by the dataset's attributes. The file is
    ''' opened and cataloged on first use only, and both results are stored in the caller's
    ''' dictionaries for later datasets in the same batch.
    ''' </summary>
    Private Shared Function PointLoadTimeSeriesFromDss(hr As H5Assist.VB.H5Reader, ds As String,
                                      ByRef dssReaders As Dictionary(Of String, Garnemex.Dss.DssReader),
                                      ByRef dssCats As Dictionary(Of String, Garnemex.Dss.DssPathCollection),
                                      prog As ProgressReporter
                                      ) As MetTimeSeries


        Dim dssfile As String = hr.TryReadStringAttributeScalar(ds, "DSS Filename")
        Dim dsspath As String = hr.TryReadStringAttributeScalar(ds, "DSS Pathname")
        If String.IsNullOrEmpty(dssfile) OrElse String.IsNullOrEmpty(dsspath) Then
            prog.ReportError($"Invalid attributes on {ds.InDoubleQuotes}, Filename/Path not found.")
            Return Nothing
        End If
        ' The filename is checked as stored. Unlike RasterLoadFromDss it is not made absolute
        ' against the RasMap file, so a relative name resolves against the process's current
        ' directory.
        If Not File.Exists(dssfile) Then
            prog.ReportError($"{dssfile.InDoubleQuotes} does not exist on the file system.")
            Return Nothing
        End If

        Dim ddd As Garnemex.Dss.DssReader = Nothing
        Dim ccc As Garnemex.Dss.DssPathCollection = Nothing
        ' A cached reader implies a cached catalog, since the branch below adds both entries
        ' together.
        If dssReaders.TryGetValue(dssfile, ddd) Then
            ccc = dssCats(dssfile)
        Else
            ' First use of this file: open it and fetch its catalog once. The catalog is reused
            ' for every later pathname in the batch.
            ddd = New Garnemex.Dss.DssReader(dssfile, 3)
            dssReaders(dssfile) = ddd
            ccc = ddd.GetCatalog()
            dssCats(dssfile) = ccc
        End If
        Dim DPath As New Garnemex.Dss.DssPath(dsspath)
        If Not ddd.PathExists(DPath) Then
            prog.ReportError($"{dsspath.InDoubleQuotes} does not exist in {dssfile.InDoubleQuotes}")
            Return Nothing
        End If

        Dim condensed As Garnemex.Dss.DssPathCondensed = Nothing

        ' Scans the catalog for entries whose pathname, with the date part ignored, roughly
        ' matches the request. The last match wins, and a match that is not condensed resets
        ' condensed to Nothing through TryCast.
        For Each p In ccc
            If p.PathWithoutDate.RoughlyEquals(DPath.PathWithoutDate) Then
                condensed = TryCast(p, Garnemex.Dss.DssPathCondensed)
            End If
        Next

        Dim vals() As Single = Nothing
        Dim times() As Date = Nothing
        Dim unit As String = ""
        Dim dtype As String = ""
        ' No condensed entry: the record is read directly, with each value converted to Single.
        If condensed Is Nothing Then
            Dim regTimeSeries = ddd.GetTimeSeries(DPath)
            vals = regTimeSeries.Values.Select(Function(x) CSng(x)).ToArray()
            times = regTimeSeries.Times
            dtype = regTimeSeries.DataType
            unit = regTimeSeries.Units
        Else
            Dim valueList As New List(Of Single)
            Dim timeList As New List(Of Date)
            ' Condensed entry: each comprising record is read, and values and times are
            ' concatenated in the order GetComprisingDSSPaths returns them. The data type and
            ' units come from the last record read.
            For Each p In condensed.GetComprisingDSSPaths()
                Dim temp = ddd.GetTimeSeries(p)
                valueList.AddRange(temp.Values.Select(Function(x) CSng(x)))
                timeList.AddRange(temp.Times)
                dtype = temp.DataType
                unit = temp.Units
            Next

            vals = valueList.ToArray()
            times = timeList.ToArray()
        End If

        'FIXE -901 values to -9999
        For i = 0 To vals.Length - 1
            ' Maps -901 to -9999 so that the trimming step below needs to test for only one value.
            If vals(i) = -901 Then vals(i) = -9999
        Next

        Dim istart As Integer, rowcount As Integer
        ' The predicate keeps values other than -9999. The resulting istart and rowcount serve
        ' below as the start index and length of the span kept.
        vals.TrimIndexOf(Function(v) v <> -9999, istart, rowcount)

        If rowcount <= 0 Then
            prog.ReportError($"No valid values found in {dssfile.InDoubleQuotes}: {dsspath.InDoubleQuotes}")
            Return Nothing
        End If

        ' Times are cut with the same start and length as the values so the two arrays stay
        ' aligned. For example, 10 values with istart 2 and rowcount 5 keep indices 2 through 6 of
        ' both.
        If istart > 0 OrElse rowcount < vals.Count Then
            vals = vals.ToList.GetRange(istart, rowcount).ToArray()
            times = times.ToList.GetRange(istart, rowcount).ToArray()
        End If

        Return New MetTimeSeries(vals, times, unit, dtype)

    End Function

    ''' <summary>
    ''' Reads paired data from a DSS record through the same reader cache as the time-series path,
    ''' and keeps only the first value curve. It decides which DSS units belong to which column by
    ''' parsing the dataset's column data types against them.
    ''' </summary>
    Private Shared Function PointLoadPairedDataFromDss(hr As H5Assist.VB.H5Reader, ds As String,
                                      ByRef dssReaders As Dictionary(Of String, Garnemex.Dss.DssReader),
                                      ByRef dssCats As Dictionary(Of String, Garnemex.Dss.DssPathCollection),
                                      prog As ProgressReporter
                                      ) As MetPairedData


        Dim dssfile As String = hr.TryReadStringAttributeScalar(ds, "DSS Filename")
        Dim dsspath As String = hr.TryReadStringAttributeScalar(ds, "DSS Pathname")
        If String.IsNullOrEmpty(dssfile) OrElse String.IsNullOrEmpty(dsspath) Then
            prog.ReportError($"Invalid attributes on {ds.InDoubleQuotes}, Filename/Path not found.")
            Return Nothing
        End If
        If Not File.Exists(dssfile) Then
            prog.ReportError($"{dssfile.InDoubleQuotes} does not exist on the file system.")
            Return Nothing
        End If

        Dim ddd As Garnemex.Dss.DssReader = Nothing
        Dim ccc As Garnemex.Dss.DssPathCollection = Nothing
        If dssReaders.TryGetValue(dssfile, ddd) Then
            ccc = dssCats(dssfile)
        Else
            ddd = New Garnemex.Dss.DssReader(dssfile, 3)
            dssReaders(dssfile) = ddd
            ccc = ddd.GetCatalog()
            dssCats(dssfile) = ccc
        End If
        Dim DPath As New Garnemex.Dss.DssPath(dsspath)
        If Not ddd.PathExists(DPath) Then
            prog.ReportError($"{dsspath.InDoubleQuotes} does not exist in {dssfile.InDoubleQuotes}")
            Return Nothing
        End If

        Dim pd As Garnemex.Dss.PairedData = ddd.GetPairedData(dsspath, False)
        If pd Is Nothing Then
            prog.ReportError($"No Paired Data found for {dsspath}")
            Return Nothing
        End If

        'See if there is a single column
        Dim ordinates() As Single = pd.Ordinates.Select(Function(x) CSng(x)).ToArray()
        ' Only the first curve in Values is used. A record with a null Values or no curves gives
        ' Nothing and is reported.
        Dim vals() As Single = pd.Values?.FirstOrDefault()?.Select(Function(x) CSng(x)).ToArray()
        If vals Is Nothing Then
            prog.ReportError($"No Paired Data found for {dsspath}")
            Return Nothing
        End If

        'FIXE -901 values to -9999
        For i = 0 To ordinates.Length - 1
            ' Ordinates and values both get the -901 to -9999 mapping. Nothing is trimmed here, so
            ' both arrays keep the lengths read from DSS.
            If ordinates(i) = -901 Then ordinates(i) = -9999
        Next
        'FIXE -901 values to -9999
        For i = 0 To vals.Length - 1
            If vals(i) = -901 Then vals(i) = -9999
        Next

        'Check Type from attribute
        'Get stored dtype atttributes
        Dim column_names() As String = Nothing
        Dim column_data_types() As String = Nothing
        ' The column attributes are checked only after the DSS read. Only their first two type
        ' entries, and the names used in messages, matter below.
        If Not hr.ExistsAsAttribute(ds, "Column Names") Then
            prog.ReportError($"Error, missing required attribute 'Column Names'")
            Return Nothing
        End If
        If Not hr.ExistsAsAttribute(ds, "Column Data Types") Then
            prog.ReportError($"Error, missing required attribute 'Column Data Types'")
            Return Nothing
        End If
        hr.ReadAttribute(ds, "Column Names", column_names)
        hr.ReadAttribute(ds, "Column Data Types", column_data_types)

        ' First tries the natural pairing: column type 0 against the DSS independent units and
        ' column type 1 against the dependent units.
        Dim indType As Utility.Units.BaseUnitType = Utility.Units.BaseUnitType.TryParseUnitType(column_data_types(0), pd.UnitsIndependent)
        Dim depType As Utility.Units.BaseUnitType = Utility.Units.BaseUnitType.TryParseUnitType(column_data_types(1), pd.UnitsDependent)
        ' If either parse fails, the crossed pairing is tried. When it succeeds, the units and
        ' types are swapped in the result while ordinates and vals keep their places. For example,
        ' if column 0's type accepts only the dependent units, column 0 is labelled with the
        ' dependent units and type.
        If indType Is Nothing OrElse depType Is Nothing Then
            Dim indType2 As Utility.Units.BaseUnitType = Utility.Units.BaseUnitType.TryParseUnitType(column_data_types(0), pd.UnitsDependent)
            depType = Utility.Units.BaseUnitType.TryParseUnitType(column_data_types(1), pd.UnitsIndependent)
            If indType2 Is Nothing Then
                prog.ReportError($"{dsspath}: Could not parse a value of type {column_data_types(0).InSingleQuotes} {column_names(0).InParentheses} from {pd.UnitsDependent.InSingleQuotes} or {pd.UnitsIndependent.InSingleQuotes}")
                Return Nothing
            ElseIf depType Is Nothing Then
                prog.ReportError($"{dsspath}: Could not parse a value of type {column_data_types(1).InSingleQuotes} {column_names(1).InParentheses} from {pd.UnitsDependent.InSingleQuotes} or {pd.UnitsIndependent.InSingleQuotes}")
                Return Nothing
            Else
                'Backwards
                Return New MetPairedData(ordinates, vals, pd.UnitsDependent, pd.TypeDependent, pd.UnitsIndependent, pd.TypeIndependent)
            End If
        End If

        'Correct order
        Return New MetPairedData(ordinates, vals, pd.UnitsIndependent, pd.TypeIndependent, pd.UnitsDependent, pd.TypeDependent)

    End Function

#End Region

#Region "Processed Points (From HDF plans)"

    ''' <summary>
    ''' Reads a processed plan table. As in the Irregular Fixed mode, every Date string must
    ''' convert, but the Simulation Time column is also passed to the series. errorIfMissingMetadata
    ''' governs only the unit check, and an empty data type is never reported.
    ''' </summary>
    Public Shared Function LoadProcessedTimeSeriesData(hr As H5Assist.VB.H5Reader, ds As String, Optional errorIfMissingMetadata As Boolean = True, Optional prog As ProgressReporter = Nothing) As MetTimeSeries
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim table As H5Assist.CompoundDataset = hr.ReadCompoundDataset(ds)
        Dim source = $" from {ds.InDoubleQuotes}"
        Dim dateCol = table.GetColumn(Of String)("Date")
        Dim timeCol = table.GetColumn(Of Double)("Simulation Time")
        Dim valueCol = table.GetColumn(Of Single)("Value")
        If dateCol Is Nothing OrElse timeCol Is Nothing OrElse valueCol Is Nothing Then
            prog.ReportError($"Invalid columns{source}")
            Return Nothing
        End If

        Dim rowcount = valueCol.Count
        If rowcount = 0 Then
            prog.ReportError($"No values provided for {ds.InDoubleQuotes}")
            Return Nothing
        End If

        Dim unit As String = hr.TryReadStringAttributeScalar(ds, DataUnitsAttribute)
        Dim dtype As String = hr.TryReadStringAttributeScalar(ds, DataTypeAttribute)
        If String.IsNullOrEmpty(unit) AndAlso errorIfMissingMetadata Then
            prog.ReportError($"No unit tag found{source}")
            Return Nothing
        End If

        Dim dates(rowcount - 1) As Date
        For i = 0 To rowcount - 1
            Dim d As Date
            If Garnemex.Dss.Time.TryConvertFromGarnemexDateTime(dateCol(i), d) Then
                dates(i) = d
            Else
                prog.ReportError($"Illegal date string: {dateCol(i).InDoubleQuotes}{source}")
                Return Nothing
            End If
        Next

        Return New MetTimeSeries(valueCol, dates, timeCol, unit, dtype)

    End Function

    ''' <summary>
    ''' Delegates to the same table loader used for HDF point paired data, so the same two-column
    ''' rule and attribute requirements apply.
    ''' </summary>
    Public Shared Function LoadProcessedPairedData(hr As H5Assist.VB.H5Reader, ds As String, Optional errorIfMissingMetadata As Boolean = True, Optional prog As ProgressReporter = Nothing) As MetPairedData
        If prog Is Nothing Then prog = ProgressReporter.None
        Return PointLoadPairedDataFromTable(hr, ds, prog)
    End Function

#End Region

#Region "Parsing from RasMap"

    ''' <summary>
    ''' Reads the group's Source attribute, maps it with ParseMeteorologyGriddedSource and passes
    ''' the group to the matching raster loader. A missing or unrecognised source returns Nothing
    ''' with an error.
    ''' </summary>
    Public Shared Function TryParseRasterTimeSeries(h5r As H5Assist.VB.H5Reader, folder As String, Optional prog As ProgressReporter = Nothing) As MetRasterTimeSeries
        If prog Is Nothing Then prog = ProgressReporter.None
        Dim srcstr As String = h5r.TryReadStringAttributeScalar(folder, "Source")
        Dim source As MeteorologyGriddedSource = ParseMeteorologyGriddedSource(srcstr)
        If source = MeteorologyGriddedSource.Unknown Then
            prog.ReportError("Gridded Source attribute missing, or could not be parsed: " & srcstr.InDoubleQuotes)
            Return Nothing
        ElseIf source = MeteorologyGriddedSource.DSS Then
            Return RasterLoadFromDss(h5r, folder, prog)

        ElseIf source = MeteorologyGriddedSource.SingleRaster Then
            Return RasterLoadFromSingleFile(h5r, folder, prog)

        ElseIf source = MeteorologyGriddedSource.MultipleRaster Then
            Return RasterLoadFromMultipleFiles(h5r, folder, prog)

        Else
            prog.ReportError("Gridded source type " & srcstr.InDoubleQuotes & " not supported yet.")
            Return Nothing
        End If
    End Function

    Private Shared Function RasterLoadFromDss(h5r As H5Assist.VB.H5Reader, folder As String, prog As ProgressReporter) As MetRasterTimeSeries
        Dim dssfile As String = h5r.TryReadStringAttributeScalar(folder, "DSS Filename")
        ' A relative DSS filename is made absolute with SharedData.RasMapFilename before the
        ' existence check.
        dssfile = Utilities.Path.MakeAbsolute(dssfile, SharedData.RasMapFilename)
        If Not IO.File.Exists(dssfile) Then
            prog.ReportError("DSS filename " & dssfile.InDoubleQuotes & " not found.")
            Return Nothing
        End If
        Dim dsspath As String = h5r.TryReadStringAttributeScalar(folder, "DSS Pathname")
        If String.IsNullOrEmpty(dsspath) Then
            prog.ReportError("DSS pathname attribute is missing for " & dssfile.InDoubleQuotes)
            Return Nothing
        End If

        Try
            Throw New NotImplementedException()
        Catch ex As Exception
            prog.ReportError("Could not parse Precipitation dataset: " & ex.Message)
            Return Nothing
        End Try

    End Function

    Private Shared Function RasterLoadFromSingleFile(h5r As H5Assist.VB.H5Reader, folder As String, prog As ProgressReporter) As MetRasterTimeSeries
        Dim gdfile As String = ""
        Dim gdset As String = ""
        If Not h5r.TryReadAttributeScalar(folder, "GDAL Filename", gdfile) Then
            prog.ReportError(folder.InDoubleQuotes & ": Layer with 'Single Raster' mode requires the attribute " & "GDAL Filename".InDoubleQuotes & ", which is missing.")
            Return Nothing
        End If
        ' The sub-dataset name is optional and its absence is only a message, whereas a missing
        ' filename is an error.
        If Not h5r.TryReadAttributeScalar(folder, "GDAL Datasetname", gdset) Then
            prog.ReportMessage(folder.InDoubleQuotes & " has no sub-dataset selected (OK)")
        End If

        Throw New NotImplementedException()
    End Function

    Private Shared Function RasterLoadFromMultipleFiles(h5r As H5Assist.VB.H5Reader, folder As String, prog As ProgressReporter) As MetRasterTimeSeries
        Dim dir As String = h5r.TryReadStringAttributeScalar(folder, "GDAL Folder")
        Dim filt As String
        If String.IsNullOrEmpty(dir) Then
            prog.ReportError(folder & ": Layer with 'Multi Raster' mode requires a valid folder.")
            Return Nothing
        End If
        ' A relative raster folder is made absolute with SharedData.RasMapFilename, in the same
        ' way as the DSS filename.
        dir = Utilities.Path.MakeAbsolute(dir, SharedData.RasMapFilename)
        If Not Directory.Exists(dir) Then
            prog.ReportError(folder & ": " & dir.InDoubleQuotes & " does not exist.")
            Return Nothing
        End If

        filt = h5r.TryReadStringAttributeScalar(folder, "GDAL Filter")
        ' With no filter, "*" matches every file in the folder.
        If String.IsNullOrEmpty(filt) Then
            prog.ReportMessage(folder & ": Layer with 'Multi Raster' mode does not have a file filter, we will use every file in the directory.")
            filt = "*"
        End If
        Dim gdset As String = h5r.TryReadStringAttributeScalar(folder, "GDAL Datasetname")
        If String.IsNullOrEmpty(gdset) Then
            prog.ReportMessage(folder.InDoubleQuotes & " has no sub-dataset selected (OK)")
        End If

        ' The last segment of the HDF group path names the VRT. For example, a group Event
        ' Conditions/Meteorology/Precipitation gives Precipitation.
        Dim parts() As String = folder.Split({"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
        Dim dname As String = parts.Last

        Dim files() As String = Directory.GetFiles(dir, filt)
        If files.IsNullOrEmpty() Then
            prog.ReportError("No files found with the given folder/filter: " & dir.InDoubleQuotes & ", " & filt.InDoubleQuotes)
            Return Nothing
        End If

        ' ChangeExtension replaces the HDF file's extension with the group name plus .vrt. For
        ' Plan.p01.hdf and Precipitation, the VRT is Plan.p01.Precipitation.vrt beside the HDF
        ' file.
        Dim vrtname As String = Path.ChangeExtension(h5r.Filename, dname & ".vrt")
        ' An existing VRT is reused as it is, so changes to the folder's files or filter are not
        ' picked up while it exists.
        Dim createvrt As Boolean = True
        If IO.File.Exists(vrtname) Then createvrt = False
        If createvrt Then
            Dim filllist As List(Of String) = Nothing
            Dim fillkeep As GdalRasterCollection = Nothing
            ' The first file is passed as the reference and the full list as candidates. Only
            ' filllist feeds the VRT bands.
            GDALRaster.FindMatchingFiles(files(0), files, filllist, fillkeep, prog)
            If File.Exists(vrtname) Then IO.File.Delete(vrtname)
            GDALRaster.BuildMultibandVRT(filllist, vrtname)
        End If

        Return Nothing
    End Function

#End Region

    ''' <summary>
    ''' Returns True with lyr left unset when the layer is disabled, so callers must check lyr as
    ''' well as the result. False means the mode could not be used or its data was incomplete.
    ''' </summary>
    Public Shared Function TryParseGenericMetLayer(h5r As H5Assist.VB.H5Reader,
                                                   res As RASResults,
                                                   ec As RASEventConditions,
                                                   metTypeName As String,
                                                   ByRef lyr As IMeteorologyLayer,
                                                   prog As ProgressReporter
                                                   ) As Boolean

        ' The HDF group for this met type comes from RASEventConditions.GetMetFolderName.
        Dim folder As String = RASEventConditions.GetMetFolderName(metTypeName)
        Dim enabled As Boolean = True
        ' Enabled is read first as a boolean attribute. Only if that read fails is it read as a
        ' string and compared with False.
        If h5r.TryReadAttributeScalar(folder, "Enabled", enabled) Then
            If Not enabled Then Return True
        Else
            Dim tmp = h5r.TryReadStringAttributeScalar(folder, "Enabled")
            If tmp.RoughlyEquals("False") Then Return True
        End If

        Dim modestr As String = h5r.TryReadStringAttributeScalar(folder, "Mode")

        Dim ratio As Single = h5r.TryReadSingleAttributeScalar(folder, "Ratio")
        ' Ratio falls back to 1 when the read yields NaN, and every layer built below receives it.
        If Single.IsNaN(ratio) Then ratio = 1

        Dim mode As MeteorologyMode = ParseMeteorologyMode(modestr)
        If mode = MeteorologyMode.Constant Then
            Dim unit As String = h5r.TryReadStringAttributeScalar(folder, "Constant Units")
            Dim value As Single = h5r.TryReadSingleAttributeScalar(folder, "Constant Value")
            ' Constant mode needs both units and a value. The units are checked but only the value
            ' and name go into ConstantMetLayer.
            If String.IsNullOrEmpty(unit) Then
                prog.ReportMessage("No Units provided for " & folder)
                Return False
            ElseIf Single.IsNaN(value) Then
                prog.ReportMessage("No Value provided for " & folder)
                Return False
            Else
                lyr = New ConstantMetLayer(metTypeName, value)
                lyr.Ratio = ratio
                Return True
            End If

        ElseIf mode = MeteorologyMode.Point Then
            Dim pt As PointMetTimeSeriesLayer = Nothing
            ' Point mode hands the event's met stations and the ratio to
            ' PointMetTimeSeriesLayer.TryParse. lyr receives whatever that produced, even on
            ' failure.
            Dim success = PointMetTimeSeriesLayer.TryParse(h5r, res, ec.MetStations, metTypeName, ratio, pt, prog)
            lyr = pt
            Return success
        Else
            ' Gridded and unknown modes return False here.
            Return False
        End If
    End Function

    ''' <summary>
    ''' Matches the Mode attribute text with RoughlyEquals. Any other text maps to Unknown.
    ''' </summary>
    Public Shared Function ParseMeteorologyMode(modeStr As String) As MeteorologyMode
        If modeStr.RoughlyEquals("Point") Then
            Return MeteorologyMode.Point
        ElseIf modeStr.RoughlyEquals("Gridded") Then
            Return MeteorologyMode.Gridded
        ElseIf modeStr.RoughlyEquals("Constant") Then
            Return MeteorologyMode.Constant
        Else
            Return MeteorologyMode.Unknown
        End If
    End Function

    ''' <summary>
    ''' The accepted texts are the full phrases Single Raster File and Multiple Raster Files, not
    ''' the shorter names used in the loaders' messages. Any other text maps to Unknown.
    ''' </summary>
    Public Shared Function ParseMeteorologyGriddedSource(sourceStr As String) As MeteorologyGriddedSource
        If sourceStr.RoughlyEquals("DSS") Then
            Return MeteorologyGriddedSource.DSS
        ElseIf sourceStr.RoughlyEquals("Single Raster File") Then
            Return MeteorologyGriddedSource.SingleRaster
        ElseIf sourceStr.RoughlyEquals("Multiple Raster Files") Then
            Return MeteorologyGriddedSource.MultipleRaster
        Else
            Return MeteorologyGriddedSource.Unknown
        End If
    End Function


End Class
