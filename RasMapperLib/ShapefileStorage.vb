' Reads and writes ESRI shapefile sets. Geometry lives in the .shp file, per-record byte offsets
' in the .shx index, attributes in the .dbf table and the coordinate system in an optional .prj,
' and each sibling is found by swapping the extension of the .shp path. Loading happens in two
' stages: LoadFeatureLayerShell checks the header's shape-type code to pick the layer class, then
' LoadFeatureTable creates the attribute columns from the dbf field descriptors, adds features by
' following the shx offsets into the whole .shp byte array, and fills the attribute rows in record
' order. Coordinates are reprojected to SharedData.SRSProjection when the file's .prj exists and
' differs from it. Writing splits a layer into one shapefile per geometry family and writes zero
' placeholders that are patched once sizes are known. Dbf rows are written only for features that
' produced a record, so rows and records stay aligned.
Imports System.IO
Imports Geospatial.GDALAssist
Imports RasMapperLib.TinHelpers
Imports Utility.Extensions

''' <summary>
''' All members are Shared and carry no state between calls; callers pass the .shp path and every
''' sibling file is derived from it.
''' </summary>
Public Class ShapefileStorage

    ''' <summary>
    ''' Display text and pattern separated by a pipe, the layout used by the Filter property of the
    ''' standard file dialogs.
    ''' </summary>
    Public Const sFileFilter As String = "Shapefile (*.shp)|*.shp"
    ''' <summary>
    ''' Path.ChangeExtension replaces only the last extension, so "roads.v2.shp" gives
    ''' "roads.v2.dbf"; a path without an extension simply gains one.
    ''' </summary>
    Public Shared Function MakeDbfFilename(ByVal shpFilename As String) As String
        Return Path.ChangeExtension(shpFilename, "dbf")
    End Function
    Public Shared Function MakeShxFilename(ByVal shpFilename As String) As String
        Return Path.ChangeExtension(shpFilename, "shx")
    End Function
    Public Shared Function MakePrjFilename(ByVal shpFilename As String) As String
        Return Path.ChangeExtension(shpFilename, "prj")
    End Function

    ''' <summary>
    ''' Returns Nothing both when the .prj is absent and when ESRIProjection cannot be built from
    ''' it, so callers treat an unreadable .prj the same as a missing one and skip reprojection.
    ''' </summary>
    Public Shared Function GetProjection(ByVal shpFilename As String) As ESRIProjection
        Dim prjFilename As String = ShapefileStorage.MakePrjFilename(shpFilename)
        If Not File.Exists(prjFilename) Then Return Nothing
        Try
            Return New ESRIProjection(prjFilename)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an Extent from the 100-byte main header alone, without reading any records. It throws
    ''' FileNotFoundException when the .shp is missing.
    ''' </summary>
    Private Shared Function LoadExtent(ByVal shpFilename As String) As Extent
        If Not System.IO.File.Exists(shpFilename) Then Throw New FileNotFoundException(shpFilename)

        ' Reads exactly the 100-byte header; the bounds are little-endian doubles at fixed offsets
        ' after the shape type at byte 32.
        Dim fs As New System.IO.FileStream(shpFilename, IO.FileMode.Open, IO.FileAccess.Read)
        Dim buffer As Byte() = New Byte(99) {}
        fs.Read(buffer, 0, 100)
        fs.Close()

        'Get Z and M information
        Dim fileCode As Integer = BitConverter.ToInt32(buffer, 32)
        ' X/Y bounds occupy bytes 36 to 67, the Z range 68 to 83 and the M range 84 to 99, each
        ' stored as a min/max pair.
        Dim minx As Double = BitConverter.ToDouble(buffer, 36)
        Dim miny As Double = BitConverter.ToDouble(buffer, 44)
        Dim maxx As Double = BitConverter.ToDouble(buffer, 52)
        Dim maxy As Double = BitConverter.ToDouble(buffer, 60)
        Dim minz As Double = BitConverter.ToDouble(buffer, 68)
        Dim maxz As Double = BitConverter.ToDouble(buffer, 76)
        Dim minm As Double = BitConverter.ToDouble(buffer, 84)
        Dim maxm As Double = BitConverter.ToDouble(buffer, 92)

        Dim prj As ESRIProjection = GetProjection(shpFilename)

        ' Reprojects only when both projections are known and differ. With either one missing, the
        ' header bounds are used as they are.
        If Not prj Is Nothing AndAlso Not SharedData.SRSProjection Is Nothing AndAlso Not prj.Equals(SharedData.SRSProjection) Then
            'Coordinate transformation is needed.
            Dim pmsExtentCorners As New PointMs From {
                {minx, miny},
                {minx, maxy},
                {maxx, maxy},
                {maxx, miny}
            }
            pmsExtentCorners.Project(prj, SharedData.SRSProjection)
            ' MaxMinXY overwrites the four ByRef bounds with the transformed box; the Z and M
            ' ranges are never transformed.
            pmsExtentCorners.MaxMinXY(maxx, minx, maxy, miny)
        End If

        ' Extent takes each max before its min, so the argument order here is max/min for X, Y, Z
        ' and M.
        LoadExtent = New Extent(maxx, minx, maxy, miny, maxz, minz, maxm, minm)
    End Function
    ''' <summary>
    ''' Chooses the FeatureLayer subclass from the shape type in the header but loads no features or
    ''' attributes; LoadFeatureTable fills the returned layer afterwards.
    ''' </summary>
    Public Shared Function LoadFeatureLayerShell(ByVal shpFilename As String) As FeatureLayer

        Dim ftLayerName As String = System.IO.Path.GetFileNameWithoutExtension(shpFilename)

        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        ' A missing .shp or .shx does not throw here: a bare FeatureLayer is returned so the
        ' caller still gets a named layer, and the load error surfaces later in LoadFeatureTable.
        If Not System.IO.File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then
            Return New FeatureLayer(ftLayerName, shpFilename)
        End If

        ' Only the first 36 bytes are needed because the file-wide shape type is the little-endian
        ' Int32 at byte 32.
        Dim buffer As Byte() = New Byte(35) {}
        Using fs As FileStream = System.IO.File.OpenRead(shpFilename)
            fs.Read(buffer, 0, 36)
        End Using

        Dim fileCode As Integer = BitConverter.ToInt32(buffer, 32)
        Select Case fileCode
            Case SHP.Point.XY, SHP.Point.XYZM, SHP.Point.XYM
                Return New PointFeatureLayer(ftLayerName, shpFilename)
            Case SHP.MultiPoint.XY, SHP.MultiPoint.XYZM, SHP.MultiPoint.XYM
                Return New MultiPointFeatureLayer(ftLayerName, shpFilename)
            Case SHP.Polyline.XY, SHP.Polyline.XYZM, SHP.Polyline.XYM
                Return New PolylineFeatureLayer(ftLayerName, shpFilename, True, True)
            Case SHP.Polygon.XY, SHP.Polygon.XYZM, SHP.Polygon.XYM
                Return New PolygonFeatureLayer(ftLayerName, shpFilename)
            ' MultiPatch files are given a polygon layer, which matches LoadPolygonFeatures
            ' handling MultiPatch records as polygons.
            Case SHP.MultiPatch.ALL
                Return New PolygonFeatureLayer(ftLayerName, shpFilename)
        End Select

        ' Any code not listed above falls back to the generic layer, for which LoadFeaturesNew
        ' tries every geometry family.
        Return New FeatureLayer(ftLayerName, shpFilename)
    End Function
    ''' <summary>
    ''' Mirrors LoadFeatureLayerShell's mapping without creating a layer. Where the shell would
    ''' return a bare FeatureLayer (missing files or an unlisted code), this returns Nothing.
    ''' </summary>
    Public Shared Function GetFeatureLayerType(ByVal shpFilename As String) As System.Type
        Dim ftLayerName As String = System.IO.Path.GetFileNameWithoutExtension(shpFilename)

        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        If Not System.IO.File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then
            Return Nothing
        End If

        Dim buffer As Byte() = New Byte(35) {}
        Using fs As FileStream = System.IO.File.OpenRead(shpFilename)
            fs.Read(buffer, 0, 36)
        End Using

        Dim fileCode As Integer = BitConverter.ToInt32(buffer, 32)
        Select Case fileCode
            Case SHP.Point.XY, SHP.Point.XYZM, SHP.Point.XYM
                Return GetType(PointFeatureLayer)
            Case SHP.MultiPoint.XY, SHP.MultiPoint.XYZM, SHP.MultiPoint.XYM
                Return GetType(MultiPointFeatureLayer)
            Case SHP.Polyline.XY, SHP.Polyline.XYZM, SHP.Polyline.XYM
                Return GetType(PolylineFeatureLayer)
            Case SHP.Polygon.XY, SHP.Polygon.XYZM, SHP.Polygon.XYM
                Return GetType(PolygonFeatureLayer)
            Case SHP.MultiPatch.ALL
                Return GetType(PolygonFeatureLayer)
        End Select

        Return Nothing
    End Function
    ''' <summary>
    ''' Fills an existing layer: columns from the dbf header, then features from .shp/.shx, then
    ''' attribute values. The three files are checked up front so a missing one fails before any
    ''' column is added.
    ''' </summary>
    Public Shared Sub LoadFeatureTable(ByVal shpFilename As String, ByVal ftl As FeatureLayer)
        Dim sDbfFile As String = MakeDbfFilename(shpFilename)
        Dim sShxFile As String = MakeShxFilename(shpFilename)

        Dim fields As dbfField() = Nothing

        Try
            If Not System.IO.File.Exists(shpFilename) Then
                Throw New FileNotFoundException(shpFilename)
            End If
            If Not System.IO.File.Exists(sDbfFile) Then
                Throw New FileNotFoundException(sDbfFile)
            End If
            If Not System.IO.File.Exists(sShxFile) Then
                Throw New FileNotFoundException(sShxFile)
            End If
            ' Order matters. ReadAttributes uses the field array built by LoadAttributeColumns and
            ' writes into the table rows that exist once the features have been added, so the
            ' steps cannot be reordered.
            LoadAttributeColumns(shpFilename, ftl, fields)
            LoadFeaturesNew(shpFilename, ftl)
            ReadAttributes(shpFilename, ftl, fields)
        Catch ex As Exception
            ' Every failure, including missing files and the InvalidDataException raised by
            ' CheckRecordCount, is reported through ErrorMessage instead of propagating, so the
            ' layer may be left partly loaded.
            ftl.ErrorMessage = "Load Error: " & ex.Message
        End Try

    End Sub
    ''' <summary>
    ''' Parses the dbf header and its 32-byte field descriptors, adds one layer column per field,
    ''' and returns the parsed descriptors through ByRef fields for ReadAttributes.
    ''' </summary>
    Private Shared Sub LoadAttributeColumns(ByVal shpFilename As String, ByVal ftl As FeatureLayer, ByRef fields As dbfField())
        Dim ht As DataTable = ftl.FeatureTable()
        Dim dbfFilename As String = MakeDbfFilename(shpFilename)

        Dim fs As New System.IO.FileStream(dbfFilename, FileMode.Open, FileAccess.Read)

        ' The first 32 bytes are the dbf main header: a version byte, three update-date bytes, the
        ' record count at 4, the header length at 8 and the record length at 10, all
        ' little-endian.
        Dim buffer As Byte() = New Byte(31) {}
        fs.Read(buffer, 0, buffer.Length)
        Dim dbfVersion As Byte = buffer(0)
        Dim dateupdateY As Byte = buffer(1)
        Dim dateupdateM As Byte = buffer(2)
        Dim dateupdateD As Byte = buffer(3)
        Dim numberOfRecords As Integer = BitConverter.ToInt32(buffer, 4)
        Dim numberOfBytesInHeader As Short = BitConverter.ToInt16(buffer, 8)
        Dim numberOfBytesInRecord As Short = BitConverter.ToInt16(buffer, 10)

        ' The header is 32 bytes, plus 32 per field, plus one terminator byte, so a header length
        ' of 97 gives (97 - 33) \ 32 = 2 fields.
        Dim numbFields As Integer = (CInt(numberOfBytesInHeader) - 32 - 1) \ 32
        Dim fileCodePageMark As Byte = buffer(28)
        Dim language As Byte = buffer(29)
        ' Reads all descriptors in one block right after the main header; the stream is then
        ' closed because record data is read later from a full ReadAllBytes.
        buffer = New Byte(numbFields * 32 - 1) {}
        fs.Read(buffer, 0, buffer.Length)

        fs.Close()

        ReDim fields(numbFields - 1)
        Dim pos As Integer = 0
        For iField As Integer = 0 To numbFields - 1

            With fields(iField)

                ' Names occupy 11 bytes padded with NUL characters, which are trimmed off; the
                ' type letter follows at byte 11, the width at 16 and the decimal count at 17.
                .Name = System.Text.Encoding.UTF8.GetString(buffer, pos, 11)
                .Name = .Name.Trim(Chr(0))
                .TypeID = System.Text.Encoding.UTF8.GetString(buffer, pos + 11, 1)
                Dim fieldDataAddress As Integer = BitConverter.ToInt32(buffer, pos + 12)
                .Length = buffer(pos + 16)
                .NumDecimal = buffer(pos + 17)
                Dim workID As Byte = buffer(pos + 18)
                Dim nextAutoIncr As Integer = BitConverter.ToInt32(buffer, pos + 19)
                Dim nextStep As Integer = BitConverter.ToInt32(buffer, pos + 23)

                ' N fields with decimals become Double and those without become Integer. F and B
                ' become Double, L Boolean, and C or any other letter (dates, memos and so on) is
                ' kept as String.
                Select Case .TypeID
                    Case "I"
                        .Type = GetType(Integer)
                    Case "N"
                        If .NumDecimal > 0 Then
                            .Type = GetType(Double)
                        Else
                            .Type = GetType(Integer)
                        End If
                    Case "F", "B"
                        .Type = GetType(Double)
                    Case "L"
                        .Type = GetType(Boolean)
                    Case "C"
                        .Type = GetType(String)
                    Case Else
                        .Type = GetType(String)
                End Select

                ' Handles a name that already exists in the table with another type. A Single
                ' column absorbs an incoming Double. Otherwise the type letter is appended until
                ' the name is free: "AREA" of type N clashing becomes "AREAN", then "AREANN" if
                ' that is also taken.
                Dim existingColumn As DataColumn = ht.Columns.Item(.Name)
                If (existingColumn IsNot Nothing AndAlso existingColumn.DataType IsNot .Type) Then
                    If (existingColumn.DataType Is GetType(Single) AndAlso .Type Is GetType(Double)) Then
                        .Type = GetType(Single)
                    Else
                        Do : .Name = .Name + .TypeID : Loop While ht.Columns.IndexOf(.Name) <> -1
                    End If
                End If
                ' The column is added even when an identical column already exists; what
                ' AddAttributeColumn does with a duplicate name depends on FeatureLayer.
                ftl.AddAttributeColumn(.Name, .Type, Nothing, DataColumnViewState.FreeRange)
                ' Advances to the next 32-byte descriptor in the buffer.
                pos += 32
            End With

        Next
    End Sub

#Region "Loading Features"

    ''' <summary>
    ''' Loads every record in shx order into the layer, whatever its geometry family, reprojecting
    ''' record by record. The record layout mirrors the family-specific loaders further down.
    ''' </summary>
    Private Shared Sub LoadFeatures(ByVal shpFilename As String, ByVal ftLayer As FeatureLayer)

        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        If Not System.IO.File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then
            Throw New FileNotFoundException
        End If

        'Set up buffers used during feature loading.
        Const FEATURE_PART_BUFSZ As Integer = 1000
        ' Scratch arrays hold 1001 rows (VB upper bounds are inclusive), and ReadFeatures_Points
        ' reallocates them whenever a record has more points.
        Dim bufXY(FEATURE_PART_BUFSZ, 1) As Double
        Dim bufZ(FEATURE_PART_BUFSZ) As Double
        Dim bufM(FEATURE_PART_BUFSZ) As Double
        Dim pmsBuffer As New PointMs

        'Set up information for coordinate transformation.
        Dim bReproject As Boolean = False
        Dim prjFrom As ESRIProjection = GetProjection(shpFilename)
        If Not prjFrom Is Nothing AndAlso Not SharedData.SRSProjection Is Nothing AndAlso Not prjFrom.IsEqual(SharedData.SRSProjection) Then
            bReproject = True
        End If

        ' The .shx header stores the file length in 16-bit words, big-endian, at byte 24;
        ' subtracting the 50-word header and dividing by the 4 words of each index entry gives the
        ' record count, e.g. 90 words gives 10 records.
        Dim shxBytes As Byte() = System.IO.File.ReadAllBytes(shxFilename)
        Dim numberOfFeatures As Integer = (Utilities.Math.BitConverterSwapBytesToInteger(shxBytes, 24) - 50) / 4

        Dim shpBytes As Byte() = System.IO.File.ReadAllBytes(shpFilename)
        Dim fileCode As Integer = BitConverter.ToInt32(shpBytes, 32)
        ' Index entries start after the 100-byte shx header; each is 8 bytes, a big-endian offset
        ' followed by a content length, both in words.
        Dim ptrSHX As Integer = 100

        For cnt As Integer = 1 To numberOfFeatures
            ' Offsets in the index are in 16-bit words, so doubling gives the byte position of the
            ' record header in the .shp.
            Dim offset As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shxBytes, ptrSHX) * 2
            ptrSHX += 8
            ' The 8-byte record header holds a big-endian record number and content length; only
            ' its size matters here, since the shape type follows it.
            Dim featureNo As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset)
            Dim featureLen As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset + 4)
            offset += 8
            ' Unlike the record header, the shape type and all geometry fields are little-endian,
            ' read directly with BitConverter.
            Dim shpType As Integer = BitConverter.ToInt32(shpBytes, offset)

            Dim feat As Feature = Nothing
            Select Case shpType
                Case RasMapperLib.ShapefileStorage.SHP.Point.XY, RasMapperLib.ShapefileStorage.SHP.Point.XYZM, RasMapperLib.ShapefileStorage.SHP.Point.XYM
                    ' Point records have no bounding box: X at +4 and Y at +12, then for XYZM a Z
                    ' at +20 and M at +28, and for XYM just an M at +20. Missing values become
                    ' NaN.
                    Dim x As Double = BitConverter.ToDouble(shpBytes, offset + 4)
                    Dim y As Double = BitConverter.ToDouble(shpBytes, offset + 12)
                    Dim z As Double
                    Dim m As Double
                    If shpType = SHP.Point.XY Then
                        z = Double.NaN
                        m = Double.NaN
                    ElseIf shpType = SHP.Point.XYZM Then
                        z = BitConverter.ToDouble(shpBytes, offset + 20)
                        m = BitConverter.ToDouble(shpBytes, offset + 28)
                    ElseIf shpType = SHP.Point.XYM Then
                        z = Double.NaN
                        m = BitConverter.ToDouble(shpBytes, offset + 20)
                    End If
                    ' Points are projected one at a time through the shared PointMs buffer so the
                    ' same Project call handles Z and M.
                    If bReproject Then
                        pmsBuffer.Clear()
                        pmsBuffer.Add(x, y, z, m)
                        pmsBuffer.Project(prjFrom, SharedData.SRSProjection)
                        feat = New Point(pmsBuffer(0))
                    Else
                        feat = New Point(x, y, z, m)
                    End If

                Case SHP.MultiPoint.XY, SHP.MultiPoint.XYZM, SHP.MultiPoint.XYM
                    ' Multipoint records carry a 32-byte box after the type, so the count sits at
                    ' +36 and the coordinates start at +40.
                    Dim num As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
                    offset += 40
                    Dim readZ As Boolean = shpType = SHP.MultiPoint.XYZM
                    Dim readM As Boolean = shpType = SHP.MultiPoint.XYZM Or shpType = SHP.MultiPoint.XYM
                    ReadFeatures_Points(offset, shpBytes, readZ, readM, num, bufXY, bufZ, bufM, pmsBuffer, bReproject, prjFrom, SharedData.SRSProjection)
                    feat = New MultiPoint(pmsBuffer)

                    '==============================================================================================
                Case SHP.Polyline.XY, SHP.Polyline.XYZM, SHP.Polyline.XYM
                    ' Polyline and polygon records share one layout: type, 32-byte box, part count
                    ' at +36, point count at +40, then the part start indexes from +44, followed
                    ' by the coordinates.
                    Dim numParts As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
                    Dim numPoints As Integer = BitConverter.ToInt32(shpBytes, offset + 40)
                    offset += 44
                    ' Rejects a corrupt part count before allocating the parts array, throwing
                    ' InvalidDataException instead of reading past the array or allocating a huge
                    ' buffer.
                    CheckRecordCount(numParts, shpBytes, offset, 4)
                    'Read Parts
                    Dim parts(numParts - 1) As Integer
                    For i As Integer = 0 To numParts - 1 'Read Parts
                        parts(i) = BitConverter.ToInt32(shpBytes, offset)
                        offset += 4
                    Next
                    Dim readZ As Boolean = shpType = SHP.Polyline.XYZM
                    Dim readM As Boolean = shpType = SHP.Polyline.XYZM Or shpType = SHP.Polyline.XYM

                    ReadFeatures_Points(offset, shpBytes, readZ, readM, numPoints, bufXY, bufZ, bufM, pmsBuffer, bReproject, prjFrom, SharedData.SRSProjection)
                    ' parts holds the index of the first point of each part, e.g. {0, 5} means
                    ' part one is points 0 to 4 and part two starts at point 5.
                    feat = New Polyline(pmsBuffer, parts)

                    '==============================================================================================
                Case SHP.Polygon.XY, SHP.Polygon.XYZM, SHP.Polygon.XYM
                    Dim numParts As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
                    Dim numPoints As Integer = BitConverter.ToInt32(shpBytes, offset + 40)
                    offset += 44
                    CheckRecordCount(numParts, shpBytes, offset, 4)
                    'Read Parts
                    Dim parts(numParts - 1) As Integer
                    For i As Integer = 0 To numParts - 1 'Read Parts
                        parts(i) = BitConverter.ToInt32(shpBytes, offset)
                        offset += 4
                    Next

                    Dim readZ As Boolean = shpType = SHP.Polygon.XYZM
                    Dim readM As Boolean = shpType = SHP.Polygon.XYZM Or shpType = SHP.Polygon.XYM

                    ' Plain XY polygons, the common case, take the chunked XY reader, which skips
                    ' the intermediate Z/M buffers and fills Z and M with NaN.
                    If Not readZ AndAlso Not readM Then
                        'Faster point loading for the common case
                        Dim xyBuffer As PointMs = ReadFeatures_PointsXY(offset, shpBytes, readZ, readM, numPoints, bReproject, prjFrom, SharedData.SRSProjection)
                        feat = Polygon.FromBuffersMutable(xyBuffer, parts)
                    Else
                        ReadFeatures_Points(offset, shpBytes, readZ, readM, numPoints, bufXY, bufZ, bufM, pmsBuffer, bReproject, prjFrom, SharedData.SRSProjection)
                        feat = New Polygon(pmsBuffer, parts)
                    End If

                    '==============================================================================================
                Case SHP.MultiPatch.ALL
                    'Not full multi-patch spec coverage -- Triangles only
                    Dim numParts As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
                    Dim numPoints As Integer = BitConverter.ToInt32(shpBytes, offset + 40)
                    'Read Parts
                    offset += 44
                    ' Eight bytes per part because a MultiPatch record stores the part start array
                    ' followed by an equally long part-type array; both must fit in the remaining
                    ' bytes.
                    CheckRecordCount(numParts, shpBytes, offset, 8)
                    Dim parts(numParts - 1) As Integer
                    For i As Integer = 0 To numParts - 1 'Read Parts
                        parts(i) = BitConverter.ToInt32(shpBytes, offset)
                        offset += 4
                    Next
                    ' Points per part come from consecutive start indexes, with the last part
                    ' running to numPoints; starts {0, 4, 9} with 12 points give 4, 5 and 3.
                    Dim numPointsInPart(numParts - 1) As Integer
                    For i As Integer = 0 To numParts - 2
                        numPointsInPart(i) = parts(i + 1) - parts(i)
                    Next
                    numPointsInPart(numParts - 1) = numPoints - parts(numParts - 1)
                    Dim partTypes(numParts - 1) As Integer
                    Dim hasTriangles As Boolean = False
                    For i As Integer = 0 To numParts - 1 'Read Parts
                        partTypes(i) = BitConverter.ToInt32(shpBytes, offset)
                        ' Part types 0 and 1 mark triangle strips and fans. One such part is
                        ' enough to turn the whole record into a Tin.
                        If (partTypes(i) = 0 Or partTypes(i) = 1) Then hasTriangles = True
                        offset += 4
                    Next

                    'Read all X, Y, Z, and M values present
                    ReadFeatures_Points(offset, shpBytes, True, True, numPoints, bufXY, bufZ, bufM, pmsBuffer, bReproject, prjFrom, SharedData.SRSProjection)

                    If hasTriangles Then
                        'Just read triangle data as triangles
                        Dim numTriangles As Integer = 0
                        ' A strip or fan of n points yields n - 2 triangles, so a 5-point part
                        ' gives 3.
                        For partIdx As Integer = 0 To numParts - 1
                            If partTypes(partIdx) = 0 Or partTypes(partIdx) = 1 Then
                                numTriangles += numPointsInPart(partIdx) - 2
                            End If
                        Next
                        ' Guards the allocation below against negative counts from parts with
                        ' fewer than 2 points and against totals larger than the points available.
                        If numTriangles < 0 OrElse numTriangles > numPoints Then
                            Throw New InvalidDataException("Shapefile record count exceeds file size.")
                        End If
                        Dim triArray(numTriangles - 1) As TriangleStruct
                        Dim pointIdx As Integer = 0
                        numTriangles = 0
                        For partIdx As Integer = 0 To numParts - 1
                            ' Each part starts at pointIdx. Skipping its first two points means
                            ' the first triangle is completed by the part's third point.
                            Dim fanCenterIdx As Integer = pointIdx
                            pointIdx += 2
                            For i As Integer = 2 To numPointsInPart(partIdx) - 1
                                ' For a strip 0..4 the triangles are (2,1,0), (3,2,1), (4,3,2);
                                ' for a fan centred on 0 they are (2,1,0), (3,2,0), (4,3,0).
                                If partTypes(partIdx) = 0 Then
                                    'Triangle strip partTypes(partIdx) = 0
                                    triArray(numTriangles).AssignPoints(pointIdx, pointIdx - 1, pointIdx - 2)
                                ElseIf partTypes(partIdx) = 1 Then
                                    'Triangle Fan partTypes(partIdx) = 1
                                    triArray(numTriangles).AssignPoints(pointIdx, pointIdx - 1, fanCenterIdx)
                                End If
                                numTriangles += 1
                                pointIdx += 1
                            Next
                        Next

                        ' The Tin uses the point buffer as its vertex list, and the triangle
                        ' structs index into it.
                        feat = New Tin(pmsBuffer, triArray)
                    Else
                        ' Records without strip or fan parts keep their raw parts as polygon
                        ' rings.
                        feat = New Polygon(pmsBuffer, parts)
                    End If
            End Select

            ftLayer.AddFeature(feat)

        Next
    End Sub

    ''' <summary>
    ''' Reads the whole .shx and converts each big-endian word offset to a .shp byte offset, e.g. a
    ''' stored 50 becomes byte 100, just after the .shp header.
    ''' </summary>
    Private Shared Function LoadSHXRecs(ByVal shxFilename As String) As Integer()
        Dim shxBytes As Byte() = System.IO.File.ReadAllBytes(shxFilename)
        Dim numberOfFeatures As Integer = (Utilities.Math.BitConverterSwapBytesToInteger(shxBytes, 24) - 50) / 4
        Dim ptrSHX As Integer = 100
        ' Checks that the declared count of 8-byte entries fits after the 100-byte header, so a
        ' truncated or corrupt index throws instead of reading out of range.
        CheckRecordCount(numberOfFeatures, shxBytes, ptrSHX, 8)
        Dim offsets As Integer() = New Integer(numberOfFeatures - 1) {}
        For i As Integer = 0 To numberOfFeatures - 1
            offsets(i) = Utilities.Math.BitConverterSwapBytesToInteger(shxBytes, ptrSHX) * 2
            ptrSHX += 8
        Next
        Return offsets
    End Function

    ''' <summary>
    ''' The loader that LoadFeatureTable uses. It parses the index once, reads the .shp fully into
    ''' memory and dispatches to a family-specific loader chosen by the layer's runtime type.
    ''' </summary>
    Private Shared Sub LoadFeaturesNew(ByVal shpFilename As String, ByVal ftl As FeatureLayer)

        Dim shxFilename As String = ShapefileStorage.MakeShxFilename(shpFilename)

        If Not System.IO.File.Exists(shpFilename) OrElse Not File.Exists(shxFilename) Then
            Throw New FileNotFoundException
        End If

        'Set up information for coordinate transformation.
        Dim bReproject As Boolean = False
        Dim prjFrom As ESRIProjection = GetProjection(shpFilename)
        If Not prjFrom Is Nothing AndAlso Not SharedData.SRSProjection Is Nothing AndAlso Not prjFrom.IsEqual(SharedData.SRSProjection) Then
            bReproject = True
        End If
        ' Nulling prjFrom when no transformation is needed lets the loaders treat a non-null
        ' projection as the signal to reproject.
        If Not bReproject Then prjFrom = Nothing

        Dim shxRecords As Integer() = LoadSHXRecs(shxFilename)
        Dim shpBytes As Byte() = System.IO.File.ReadAllBytes(shpFilename)

        'Figure out what type it is
        If TypeOf (ftl) Is PolygonFeatureLayer Then
            'Read all the polygons
            For Each feat In LoadPolygonFeatures(shxRecords, shpBytes, prjFrom)
                ' Polygon layers take both polygon and MultiPatch records through
                ' LoadPolygonFeatures; records of any other family are skipped by the loader's
                ' type filter.
                ftl.AddFeature(feat)
            Next
        ElseIf TypeOf (ftl) Is PolylineFeatureLayer Then
            'Read all the polylines
            For Each feat In LoadPolylineFeatures(shxRecords, shpBytes, prjFrom)
                ftl.AddFeature(feat)
            Next
        ElseIf TypeOf (ftl) Is MultiPointFeatureLayer Then
            'Read all the multipoints
            For Each feat In LoadMultiPointFeatures(shxRecords, shpBytes, prjFrom)
                ftl.AddFeature(feat)
            Next
        ElseIf TypeOf (ftl) Is PointFeatureLayer Then
            'Read all the points
            For Each feat In LoadPointFeatures(shxRecords, shpBytes, prjFrom)
                ftl.AddFeature(feat)
            Next
        Else 'Read everything
            ' A generic layer runs all four loaders. Each one skips records outside its family, so
            ' every supported record is added once, but grouped by family instead of in file
            ' order.
            For Each feat In LoadPolygonFeatures(shxRecords, shpBytes, prjFrom)
                ftl.AddFeature(feat)
            Next
            For Each feat In LoadPolylineFeatures(shxRecords, shpBytes, prjFrom)
                ftl.AddFeature(feat)
            Next
            For Each feat In LoadMultiPointFeatures(shxRecords, shpBytes, prjFrom)
                ftl.AddFeature(feat)
            Next
            For Each feat In LoadPointFeatures(shxRecords, shpBytes, prjFrom)
                ftl.AddFeature(feat)
            Next
        End If

    End Sub
    ''' <summary>
    ''' The projection parameter is the file's own projection and is used as the source of the
    ''' transformation to SharedData.SRSProjection. Points are collected into one buffer and
    ''' projected in a single batch.
    ''' </summary>
    Private Shared Function LoadPointFeatures(ByVal records As Integer(), ByVal shpBytes As Byte(), Optional ByVal destProjection As Geospatial.GDALAssist.Projection = Nothing) As List(Of Point)
        Dim result As New List(Of Point)
        'Read all the points
        Dim pmsBuffer As New PointMs
        For i As Integer = 0 To records.Count - 1
            Dim offset As Integer = records(i)
            Dim featureNo As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset)
            Dim featureLen As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset + 4)
            offset += 8
            Dim shpType As Integer = BitConverter.ToInt32(shpBytes, offset)
            ' Records of other shape types are skipped silently, so a mixed file contributes only
            ' its points here.
            If Not (shpType = SHP.Point.XY Or shpType = SHP.Point.XYZM Or shpType = SHP.Point.XYM) Then Continue For

            Dim x As Double = BitConverter.ToDouble(shpBytes, offset + 4)
            Dim y As Double = BitConverter.ToDouble(shpBytes, offset + 12)
            Dim z As Double
            Dim m As Double
            If shpType = SHP.Point.XY Then
                z = Double.NaN
                m = Double.NaN
            ElseIf shpType = SHP.Point.XYZM Then
                z = BitConverter.ToDouble(shpBytes, offset + 20)
                m = BitConverter.ToDouble(shpBytes, offset + 28)
            ElseIf shpType = SHP.Point.XYM Then
                z = Double.NaN
                m = BitConverter.ToDouble(shpBytes, offset + 20)
            End If
            ' Missing Z or M values are stored as NaN, matching the other loaders.
            pmsBuffer.Add(x, y, z, m)
        Next
        ' One Project call for all points instead of one per record; the Point features are
        ' created afterwards from the projected buffer.
        If destProjection IsNot Nothing Then pmsBuffer.Project(destProjection, SharedData.SRSProjection)
        For Each pm As PointM In pmsBuffer
            result.Add(New Point(pm))
        Next
        Return result
    End Function
    ''' <summary>
    ''' Reads each polyline record in index order. One PointMs buffer and one set of scratch arrays
    ''' are reused across records, and the buffer is refilled before each Polyline is built.
    ''' </summary>
    Private Shared Function LoadPolylineFeatures(ByVal records As Integer(), ByVal shpBytes As Byte(), Optional ByVal destProjection As Geospatial.GDALAssist.Projection = Nothing) As List(Of Polyline)
        Dim result As New List(Of Polyline)
        'Read all the polylines

        Const FEATURE_PART_BUFSZ As Integer = 1000
        Dim bufXY(FEATURE_PART_BUFSZ, 1) As Double
        Dim bufZ(FEATURE_PART_BUFSZ) As Double
        Dim bufM(FEATURE_PART_BUFSZ) As Double
        Dim pmsBuffer As New PointMs

        ' Reprojection is driven by the presence of a projection, which LoadFeaturesNew nulls when
        ' the file already matches SharedData.SRSProjection.
        Dim bReproject As Boolean = Not destProjection Is Nothing
        For i As Integer = 0 To records.Count - 1
            Dim offset As Integer = records(i)
            Dim featureNo As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset)
            Dim featureLen As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset + 4)
            offset += 8
            Dim shpType As Integer = BitConverter.ToInt32(shpBytes, offset)
            If Not (shpType = SHP.Polyline.XY Or shpType = SHP.Polyline.XYZM Or shpType = SHP.Polyline.XYM) Then Continue For

            Dim numParts As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
            Dim numPoints As Integer = BitConverter.ToInt32(shpBytes, offset + 40)
            offset += 44
            CheckRecordCount(numParts, shpBytes, offset, 4)
            'Read Parts
            Dim parts(numParts - 1) As Integer
            For partIdx As Integer = 0 To numParts - 1 'Read Parts
                parts(partIdx) = BitConverter.ToInt32(shpBytes, offset)
                offset += 4
            Next
            Dim readZ As Boolean = shpType = SHP.Polyline.XYZM
            Dim readM As Boolean = shpType = SHP.Polyline.XYZM Or shpType = SHP.Polyline.XYM
            ' Advances offset ByRef past the coordinates. Z is read only for XYZM and M for XYZM
            ' or XYM; anything not read is NaN.
            ReadFeatures_Points(offset, shpBytes, readZ, readM, numPoints, bufXY, bufZ, bufM, pmsBuffer, bReproject, destProjection, SharedData.SRSProjection)
            result.Add(New Polyline(pmsBuffer, parts))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Produces one Polygon per polygon or MultiPatch record; other shape types are skipped.
    ''' </summary>
    Private Shared Function LoadPolygonFeatures(ByVal records As Integer(), ByVal shpBytes As Byte(), Optional ByVal destProjection As Geospatial.GDALAssist.Projection = Nothing) As List(Of Polygon)
        Dim result As New List(Of Polygon)
        'Read all the polygons

        Const FEATURE_PART_BUFSZ As Integer = 1000
        Dim bufXY(FEATURE_PART_BUFSZ, 1) As Double
        Dim bufZ(FEATURE_PART_BUFSZ) As Double
        Dim bufM(FEATURE_PART_BUFSZ) As Double
        Dim pmsBuffer As New PointMs

        Dim bReproject As Boolean = Not destProjection Is Nothing
        For i As Integer = 0 To records.Count - 1
            Dim offset As Integer = records(i)
            Dim featureNo As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset)
            Dim featureLen As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset + 4)
            offset += 8
            Dim shpType As Integer = BitConverter.ToInt32(shpBytes, offset)
            Select Case shpType
                Case SHP.Polygon.XY, SHP.Polygon.XYZM, SHP.Polygon.XYM
                    'Read regular polygon
                    Dim numParts As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
                    Dim numPoints As Integer = BitConverter.ToInt32(shpBytes, offset + 40)
                    offset += 44
                    CheckRecordCount(numParts, shpBytes, offset, 4)
                    'Read Parts
                    Dim parts(numParts - 1) As Integer
                    For partIdx As Integer = 0 To numParts - 1 'Read Parts
                        parts(partIdx) = BitConverter.ToInt32(shpBytes, offset)
                        offset += 4
                    Next
                    Dim readZ As Boolean = shpType = SHP.Polygon.XYZM
                    Dim readM As Boolean = shpType = SHP.Polygon.XYZM Or shpType = SHP.Polygon.XYM
                    Dim p As Polygon = Nothing

                    ' Records without Z or M use the chunked XY reader and the mutable-buffer
                    ' factory; the others go through the general reader and constructor.
                    If Not readZ AndAlso Not readM Then
                        'Faster point loading for the common case
                        Dim xyBuffer As PointMs = ReadFeatures_PointsXY(offset, shpBytes, readZ, readM, numPoints, bReproject, destProjection, SharedData.SRSProjection)
                        p = Polygon.FromBuffersMutable(xyBuffer, parts)
                    Else
                        ReadFeatures_Points(offset, shpBytes, readZ, readM, numPoints, bufXY, bufZ, bufM, pmsBuffer, bReproject, destProjection, SharedData.SRSProjection)
                        p = New Polygon(pmsBuffer, parts)
                    End If

                    result.Add(p)
                ' Unlike LoadFeatures, MultiPatch records never become Tins here. Triangle strips
                ' and fans are kept as polygon parts, so each record still yields a feature.
                Case SHP.MultiPatch.ALL
                    'Lightweight loading for triangle type files
                    Dim numParts As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
                    Dim numPoints As Integer = BitConverter.ToInt32(shpBytes, offset + 40)
                    offset += 44
                    ' Eight bytes per part covers both the part-start array and the part-type
                    ' array that follows it.
                    CheckRecordCount(numParts, shpBytes, offset, 8)

                    Dim parts(numParts - 1) As Integer
                    For partIdx As Integer = 0 To numParts - 1 'Read Parts
                        parts(partIdx) = BitConverter.ToInt32(shpBytes, offset)
                        offset += 4
                    Next
                    Dim numPointsInPart(numParts - 1) As Integer
                    For partIdx As Integer = 0 To numParts - 2
                        numPointsInPart(partIdx) = parts(partIdx + 1) - parts(partIdx)
                    Next
                    ' The last part runs from its start index to numPoints; parts {0, 3} with 7
                    ' points give counts 3 and 4.
                    numPointsInPart(numParts - 1) = numPoints - parts(numParts - 1)
                    Dim partTypes(numParts - 1) As Integer
                    ' The part types are read only to move offset past them to the coordinate
                    ' block; they do not affect the polygon built below.
                    For partIdx As Integer = 0 To numParts - 1 'Read Parts
                        partTypes(partIdx) = BitConverter.ToInt32(shpBytes, offset)
                        offset += 4
                    Next

                    'Read all X, Y, Z, and M values present
                    ReadFeatures_Points(offset, shpBytes, True, True, numPoints, bufXY, bufZ, bufM, pmsBuffer, bReproject, destProjection, SharedData.SRSProjection)

                    'Convert To polygons; triangle parts are kept as polygon parts so every record yields a feature
                    result.Add(New Polygon(pmsBuffer, parts))
            End Select
        Next
        Return result
    End Function

    ''' <summary>
    ''' Reads each multipoint record into the shared buffer and wraps it as a MultiPoint; other
    ''' shape types are skipped.
    ''' </summary>
    Private Shared Function LoadMultiPointFeatures(ByVal records As Integer(), ByVal shpBytes As Byte(), Optional ByVal destProjection As Geospatial.GDALAssist.Projection = Nothing) As List(Of MultiPoint)
        Dim result As New List(Of MultiPoint)
        'Read all the mpoints

        Const FEATURE_PART_BUFSZ As Integer = 1000
        Dim bufXY(FEATURE_PART_BUFSZ, 1) As Double
        Dim bufZ(FEATURE_PART_BUFSZ) As Double
        Dim bufM(FEATURE_PART_BUFSZ) As Double
        Dim pmsBuffer As New PointMs

        Dim bReproject As Boolean = Not destProjection Is Nothing

        For i As Integer = 0 To records.Count - 1
            Dim offset As Integer = records(i)
            Dim featureNo As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset)
            Dim featureLen As Integer = Utilities.Math.BitConverterSwapBytesToInteger(shpBytes, offset + 4)
            offset += 8
            Dim shpType As Integer = BitConverter.ToInt32(shpBytes, offset)
            If Not (shpType = SHP.MultiPoint.XY Or shpType = SHP.MultiPoint.XYZM Or shpType = SHP.MultiPoint.XYM) Then Continue For
            ' The point count follows the 32-byte box at +36, and coordinates start at +40 because
            ' multipoints have no parts array.
            Dim num As Integer = BitConverter.ToInt32(shpBytes, offset + 36)
            offset += 40
            Dim readZ As Boolean = shpType = SHP.MultiPoint.XYZM
            Dim readM As Boolean = shpType = SHP.MultiPoint.XYZM Or shpType = SHP.MultiPoint.XYM
            ReadFeatures_Points(offset, shpBytes, readZ, readM, num, bufXY, bufZ, bufM, pmsBuffer, bReproject, destProjection, SharedData.SRSProjection)
            result.Add(New MultiPoint(pmsBuffer))
        Next

        Return result
    End Function

#End Region

    ''' <summary>
    ''' Fills the rows that already exist in the feature table, one dbf record per row in order, so
    ''' row i gets record i. It relies on the field widths parsed by LoadAttributeColumns.
    ''' </summary>
    Private Shared Sub ReadAttributes(ByVal shpFilename As String, ByVal ftl As FeatureLayer, ByVal fields As dbfField())
        Dim dbfFilename As String = MakeDbfFilename(shpFilename)
        Dim ht As DataTable = ftl.FeatureTable()
        Dim dbfBytes As Byte() = IO.File.ReadAllBytes(dbfFilename)

        Dim nf As Integer = fields.Length
        ' Record data is assumed to start right after the header: 32 bytes, plus 32 per field,
        ' plus the terminator byte; 2 fields give byte 97.
        Dim pos As Integer = nf * 32 + 32 + 1

        ' Maps each dbf field to its table column. Read-only columns map to -1 so their values are
        ' skipped while pos still advances past them.
        Dim indxCol(nf - 1) As Integer

        For iField As Integer = 0 To nf - 1
            indxCol(iField) = ht.Columns.IndexOf(fields(iField).Name)
            If indxCol(iField) > -1 AndAlso ht.Columns(indxCol(iField)).ReadOnly Then
                indxCol(iField) = -1
            End If
        Next
        For rec As Integer = 0 To ht.Rows.Count - 1
            ' Each record starts with a one-byte deletion flag, which is skipped without being
            ' checked.
            pos += 1
            For iField As Integer = 0 To fields.Count - 1
                With fields(iField)
                    ' Fields are fixed-width. A slice of .Length bytes is decoded as UTF-8 and
                    ' parsed according to the type chosen when the columns were created.
                    Dim sVal As String = System.Text.Encoding.UTF8.GetString(dbfBytes, pos, .Length)
                    If indxCol(iField) <> -1 Then
                        If .Type Is GetType(Integer) Then
                            ht.Rows(rec)(indxCol(iField)) = Utilities.Math.String2Integer(sVal)
                        ElseIf .Type Is GetType(Double) Then
                            Dim tmp As Double = Utilities.Math.String2Double(sVal)
                            ' When parsing yields NaN, for example a blank numeric field, the cell
                            ' keeps its existing value.
                            If Not Double.IsNaN(tmp) Then ht.Rows(rec)(indxCol(iField)) = tmp
                        ElseIf .Type Is GetType(Single) Then
                            Dim tmp As Double = Utilities.Math.String2Double(sVal)
                            If Not Double.IsNaN(tmp) Then ht.Rows(rec)(indxCol(iField)) = CSng(tmp)
                        ElseIf .Type Is GetType(Boolean) Then
                            ' T/Y map to True and F/N to False; any other flag, such as "?",
                            ' leaves the cell unchanged.
                            Dim flag As String = sVal.Trim.ToUpperInvariant
                            If flag = "T" OrElse flag = "Y" Then
                                ht.Rows(rec)(indxCol(iField)) = True
                            ElseIf flag = "F" OrElse flag = "N" Then
                                ht.Rows(rec)(indxCol(iField)) = False
                            End If
                        Else
                            ht.Rows(rec)(indxCol(iField)) = sVal.Trim
                        End If
                    End If
                    ' Advancing by the field width for every field, written or not, keeps pos
                    ' aligned with the next field and record.
                    pos += .Length
                End With
            Next
        Next

    End Sub

#Region "Loading/Saving"
    'This function just does the basic heavy-lifting required to read a feature.  If there is
    '   already enough space in bytes, then we'll keep it.  Otherwise, clear the data.
    'We read all coordinate values into a single scratch array before getting pushed into the destination polyline.  This is faster
    'because there is a setup time for doing a block copy.
    'bytes: A full feature-part set of bytes that we are going to convert into doubles.
    'rec: Pointer into the bytes frame where we have to convert into a double
    'defined: Does the bytes buffer define z or m information.  Even if we are to create z/m arrays they may already be in the buffer
    '   and may jsut need to be pulled and attached.
    'xy/z/m buffers will be grown if necessary in this function.
    '   The last value in the buffers is the total number of points.
    'There may be more points in the buffers than there are in the given part so do not set [count] to the size of the given buffer.
    Private Shared Sub ReadFeatures_Points(ByRef rec As Integer, ByVal bytes() As Byte, getZ As Boolean, getM As Boolean, ByVal count As Integer,
                                           ByRef XY(,) As Double, ByRef Z As Double(), ByRef M As Double(), ByVal pmsBuffer As PointMs,
                                           ByVal reproject As Boolean, ByVal projectFrom As Geospatial.GDALAssist.Projection, projectTo As Geospatial.GDALAssist.Projection)
        ' Parses count points into pmsBuffer starting at rec and leaves rec after the last block
        ' consumed. First it checks that count 16-byte XY pairs fit in the remaining bytes.
        CheckRecordCount(count, bytes, rec, 16)
        ' Z's length is one more than its usable count (inclusive upper bound), so reallocation
        ' happens only when count exceeds that. Old contents are discarded, which is fine because
        ' every slot used is overwritten.
        If count > Z.Count Then
            ReDim XY(count, 1)
            ReDim Z(count)
            ReDim M(count)
        End If
        Dim byteCount As Integer = count * 8
        ' A two-dimensional Double array is laid out row by row, so the interleaved x,y pairs from
        ' the file land as XY(i,0) and XY(i,1) in a single copy of count * 16 bytes.
        Buffer.BlockCopy(bytes, rec, XY, 0, byteCount + byteCount)
        rec += count * 16
        ' Before the Z values there is a 16-byte min/max range, skipped here. Z is read only when
        ' range plus values fit in the bytes, otherwise it falls back to NaN.
        If getZ AndAlso (rec + 16 + byteCount) <= bytes.Count Then
            rec += 16
            Buffer.BlockCopy(bytes, rec, Z, 0, byteCount)
            rec += count * 8
        Else
            ' Filling NaN overwrites leftovers from an earlier, larger record in the reused
            ' buffer.
            For i As Integer = 0 To count - 1
                Z(i) = Double.NaN
            Next
        End If
        ' The M block follows the same layout as Z: a 16-byte range and then count doubles. A
        ' record too short for it gets NaN M values.
        If getM AndAlso (rec + 16 + byteCount) <= bytes.Count Then
            rec += 16
            Buffer.BlockCopy(bytes, rec, M, 0, byteCount)
            rec += count * 8
        Else
            For i As Integer = 0 To count - 1
                M(i) = Double.NaN
            Next
        End If
        ' The buffer is shared across records, so it is cleared before each fill, and its capacity
        ' is set to count to avoid regrowth while points are added.
        pmsBuffer.Clear()
        pmsBuffer.Capacity = count
        For i As Integer = 0 To count - 1
            pmsBuffer.Add(XY(i, 0), XY(i, 1), Z(i), M(i))
        Next
        ' Reprojection happens after Z and M are attached so Project works on complete points.
        If reproject Then pmsBuffer.Project(projectFrom, projectTo)
    End Sub

    'This function is faster than ReadFeatures_Points because it grabs XY coordinates only one time.
    'Also ok if Z/M values are not wanted or not needed.
    Private Shared Function ReadFeatures_PointsXY(ByRef rec As Integer, ByVal bytes() As Byte, bufHasZ As Boolean, bufHasM As Boolean, ByVal count As Integer, reproject As Boolean, projectFrom As Geospatial.GDALAssist.Projection, projectTo As Geospatial.GDALAssist.Projection) As PointMs
        ' Builds a new PointMs per call from XY data only, giving every point NaN Z and M, and
        ' copies the coordinates in bounded chunks.
        CheckRecordCount(count, bytes, rec, 16)
        Dim result As New PointMs
        result.Capacity = count
        ' Chunk size is count * 16 capped at 1048576. For count 10 it is 160, so one chunk; for
        ' count 100000 the cap applies, and one chunk still covers all points.
        Dim BUFFER_PTS As Integer = Math.Min(1048576, count * 16)
        Dim XY(BUFFER_PTS - 1, 1) As Double

        'At max the buffer will hold 1048576 points (16 MB)
        Dim numBuffs As Integer = Math.Ceiling(count / BUFFER_PTS)
        For buffNum = 1 To numBuffs
            Dim pointsInBuffer As Integer = 0
            If buffNum = numBuffs Then
                ' The last chunk holds whatever is left. With count 10 and a 160-point chunk: 160
                ' - (1 * 160 - 10) = 10 points.
                pointsInBuffer = BUFFER_PTS - (numBuffs * BUFFER_PTS - count)
            Else
                pointsInBuffer = BUFFER_PTS
            End If
            Dim bytesNeeded As Integer = pointsInBuffer * 16
            Buffer.BlockCopy(bytes, rec, XY, 0, bytesNeeded)
            rec += bytesNeeded
            For ptNum = 0 To pointsInBuffer - 1
                ' Z and M are not read on this path, so NaN is stored for both.
                result.Add(XY(ptNum, 0), XY(ptNum, 1), Double.NaN, Double.NaN)
            Next
        Next

        If reproject Then
            result.Project(projectFrom, projectTo)
        End If
        Dim bytesSkipped As Integer = count * 8
        ' When the record also holds a Z or M block, rec skips its 16-byte range plus count
        ' doubles so the caller's offset ends after the record; for count 10 that is 96 bytes per
        ' block.
        If bufHasZ AndAlso (rec + bytesSkipped) < bytes.Count Then rec += count * 8 + 16
        If bufHasM AndAlso (rec + bytesSkipped) < bytes.Count Then rec += count * 8 + 16
        Return result
    End Function

    'Ensures that a count read from a file fits into the bytes remaining after the given offset.
    Private Shared Sub CheckRecordCount(ByVal count As Integer, ByVal bytes() As Byte, ByVal offset As Integer, ByVal bytesPerItem As Integer)
        ' Rejects negative counts or offsets, and any count whose items would not fit after
        ' offset; with 1000 bytes, offset 900 and 16 bytes per item, at most 6 items pass.
        If count < 0 OrElse offset < 0 OrElse offset > bytes.Length OrElse count > (bytes.Length - offset) \ bytesPerItem Then
            Throw New InvalidDataException("Shapefile record count exceeds file size.")
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Removes the .shp, .shx, .dbf and .prj, skipping any that are absent. An exception stops the
    ''' remaining deletions and is swallowed, so the caller gets no result.
    ''' </summary>
    Public Shared Sub Delete(ByVal shpFilename As String)
        Try
            If File.Exists(shpFilename) Then File.Delete(shpFilename)
            Dim shxFileName As String = MakeShxFilename(shpFilename)
            If File.Exists(shxFileName) Then File.Delete(shxFileName)
            Dim dbfFileName As String = MakeDbfFilename(shpFilename)
            If File.Exists(dbfFileName) Then File.Delete(dbfFileName)
            Dim prjFileName As String = MakePrjFilename(shpFilename)
            If File.Exists(prjFileName) Then File.Delete(prjFileName)
        Catch ex As Exception

        End Try

    End Sub

#Region "WRITING Shapefiles"

#Region "SHAPEFILE Constants"
    ''' <summary>
    ''' Shape-type codes as written in the file headers and record headers, grouped by family; each
    ''' Name string is also used as the key for export grouping.
    ''' </summary>
    Private Class SHP
        ''' <summary>
        ''' Returned by GetFileShapeType for a family name it does not know.
        ''' </summary>
        Public Const ERR As Integer = -1
        Public Class Point
            Public Const Name As String = "Point"
            ''' <summary>
            ''' Every family has three variants. The XYZM code is used both to read records with Z
            ''' and M and to write them, and the XYM code carries M without Z.
            ''' </summary>
            Public Const XY As Integer = 1
            Public Const XYZM As Integer = 11
            Public Const XYM As Integer = 21
        End Class
        Public Class MultiPoint
            Public Const Name As String = "MultiPoint"
            Public Const XY As Integer = 8
            Public Const XYZM As Integer = 18
            Public Const XYM As Integer = 28
        End Class
        Public Class Polyline
            Public Const Name As String = "Polyline"
            Public Const XY As Integer = 3
            Public Const XYZM As Integer = 13
            Public Const XYM As Integer = 23
        End Class
        Public Class Polygon
            Public Const Name As String = "Polygon"
            Public Const XY As Integer = 5
            Public Const XYZM As Integer = 15
            Public Const XYM As Integer = 25
        End Class
        Public Class MultiPatch
            Public Const Name As String = "MultiPatch"
            ''' <summary>
            ''' MultiPatch has a single code; readers always request both Z and M for it, and the
            ''' writer always writes both.
            ''' </summary>
            Public Const ALL As Integer = 31
        End Class
    End Class
#End Region

    ''' <summary>
    ''' A layer can be exported when at least one feature maps to a shapefile family. The Z/M flags
    ''' are computed as a side effect and discarded here.
    ''' </summary>
    Public Shared Function CanExportFeatures(ByVal layer As FeatureLayer) As Boolean
        Dim ftLayer As FeatureLayer = layer
        Dim hasZ As Boolean = False
        Dim hasM As Boolean = False
        If GetUniqueExportTypes(ftLayer, hasZ, hasM).IsNullOrEmpty() Then Return False
        Return True
    End Function
    ''' <summary>
    ''' Collects the distinct family names present in the layer and sets hasZ/hasM if any feature,
    ''' of any family, has them. Nothing entries and unsupported feature types are ignored.
    ''' </summary>
    Private Shared Function GetUniqueExportTypes(ByVal ftLayer As FeatureLayer, ByRef hasZ As Boolean, ByRef hasM As Boolean) As List(Of String)
        hasZ = False
        hasM = False
        Dim uniqueTypes As New HashSet(Of String)
        For Each ft In ftLayer.Features
            If ft Is Nothing Then Continue For
            If TypeOf (ft) Is Tin Then
                uniqueTypes.Add(SHP.MultiPatch.Name)
            ElseIf TypeOf (ft) Is Polygon OrElse TypeOf (ft) Is Extent OrElse TypeOf (ft) Is MeshFV2D Then
                uniqueTypes.Add(SHP.Polygon.Name)
            ElseIf TypeOf (ft) Is Polyline Then
                uniqueTypes.Add(SHP.Polyline.Name)
            ElseIf TypeOf (ft) Is MultiPoint Then
                uniqueTypes.Add(SHP.MultiPoint.Name)
            ElseIf TypeOf (ft) Is Point Then
                uniqueTypes.Add(SHP.Point.Name)
            End If
            If ft.HasZ Then hasZ = True
            If ft.HasM Then hasM = True
        Next
        Return uniqueTypes.ToList
    End Function

    ''' <summary>
    ''' Combines a family name with the layer-wide Z/M flags into a file shape-type code.
    ''' </summary>
    Private Shared Function GetFileShapeType(ByVal exportTypeName As String, hasZ As Boolean, hasM As Boolean) As Integer
        Select Case exportTypeName
            ' Z takes precedence because the XYZM codes also carry M: a layer with Z but no M
            ' still gets an XYZM code, while M alone gives XYM.
            Case SHP.Point.Name : Return If(hasZ, SHP.Point.XYZM, If(hasM, SHP.Point.XYM, SHP.Point.XY))
            Case SHP.MultiPoint.Name : Return If(hasZ, SHP.MultiPoint.XYZM, If(hasM, SHP.MultiPoint.XYM, SHP.MultiPoint.XY))
            Case SHP.Polyline.Name : Return If(hasZ, SHP.Polyline.XYZM, If(hasM, SHP.Polyline.XYM, SHP.Polyline.XY))
            Case SHP.Polygon.Name : Return If(hasZ, SHP.Polygon.XYZM, If(hasM, SHP.Polygon.XYM, SHP.Polygon.XY))
            Case SHP.MultiPatch.Name : Return SHP.MultiPatch.ALL
            Case Else : Return SHP.ERR
        End Select
    End Function


    ''' <summary>
    ''' FeatureWriting
    ''' </summary>
    Public Shared Function WriteShapefile(ByVal feature As Feature, ByVal shpFilename As String, Optional ByRef summary As String = "") As Boolean
        ' Wraps a single feature in a new layer of the matching type so it can go through the
        ' layer writer; unsupported feature types return False without creating any file.
        Dim ftLayer As FeatureLayer = Nothing
        If TypeOf (feature) Is Polygon Then
            ftLayer = New PolygonFeatureLayer()
        ElseIf TypeOf (feature) Is Polyline Then
            ftLayer = New PolylineFeatureLayer
        ElseIf TypeOf (feature) Is MultiPoint Then
            ftLayer = New MultiPointFeatureLayer
        ElseIf TypeOf (feature) Is Point Then
            ftLayer = New PointFeatureLayer
        End If
        If ftLayer Is Nothing Then Return False
        ftLayer.AddFeature(feature)
        Return WriteShapefile(ftLayer, shpFilename, summary)
    End Function

    ''' <summary>
    ''' Computes the layer extent on demand because the header bounds come from it, then defers to
    ''' the private writer.
    ''' </summary>
    Public Shared Function WriteShapefile(ByVal featureLayer As FeatureLayer, ByVal shpFilename As String, Optional ByRef summary As String = "") As Boolean

        If featureLayer.Extent Is Nothing Then
            featureLayer.ComputeExtent()
            Dim ext As Extent = featureLayer.Extent
        End If
        Return WriteShapefile(ftLayer:=featureLayer, extent:=featureLayer.Extent, outputShapeFilename:=shpFilename, summary:=summary)
    End Function
    ''' <summary>
    ''' Writes one shapefile set per geometry family in the layer and returns True once all sets are
    ''' done. It returns False only when WriteAttributes fails, leaving any earlier sets on disk.
    ''' </summary>
    Private Shared Function WriteShapefile(ByVal ftLayer As FeatureLayer, ByVal extent As Extent, ByVal outputShapeFilename As String, ByRef summary As String) As Boolean
        Dim hasZ As Boolean = False
        Dim hasM As Boolean = False
        Dim shpTypes As List(Of String) = GetUniqueExportTypes(ftLayer, hasZ, hasM)
        Dim sShpFile As String
        For ii As Integer = 0 To shpTypes.Count - 1
            ' A layer with several families gets one file per family; "roads.shp" holding
            ' polylines and points becomes "roads_Polyline.shp" and "roads_Point.shp".
            If shpTypes.Count > 1 Then
                sShpFile = Path.Combine(Path.GetDirectoryName(outputShapeFilename), Path.GetFileNameWithoutExtension(outputShapeFilename) & "_" & shpTypes(ii) & ".shp")
            Else
                sShpFile = outputShapeFilename
            End If

            Dim dirName As String = Path.GetDirectoryName(sShpFile)
            If Not Directory.Exists(dirName) Then
                Directory.CreateDirectory(dirName)
            End If

            Dim sShxFile As String = MakeShxFilename(sShpFile)
            Dim sDbfFile As String = MakeDbfFilename(sShpFile)
            Dim sPrjFile As String = MakePrjFilename(sShpFile)

            ' FileMode.Create replaces existing .shp and .shx files.
            Dim bwShape As New BinaryWriter(New FileStream(sShpFile, FileMode.Create))
            Dim bwIndex As New BinaryWriter(New FileStream(sShxFile, FileMode.Create))

            Dim fileShapeType As Integer = GetFileShapeType(shpTypes(ii), hasZ, hasM)

            ' The file code and the six following integers are big-endian; the last of the six, at
            ' byte 24, is a length placeholder patched after the records are written.
            bwShape.Write(Utilities.Math.BitConverterSwapBytesGetBytes(&H270A))
            Dim zero As Byte() = Utilities.Math.BitConverterSwapBytesGetBytes(0)
            Dim zero64 As Double = 0
            Dim emptybytes As Byte() = New Byte(99) {}
            For iZero As Integer = 1 To 6
                bwShape.Write(zero)
            Next
            ' The version and shape type are little-endian Int32s at bytes 28 and 32. BinaryWriter
            ' writes the doubles that follow in little-endian order as well.
            bwShape.Write(BitConverter.GetBytes(1000))
            bwShape.Write(BitConverter.GetBytes(fileShapeType))
            bwShape.Write(extent.MinX)
            bwShape.Write(extent.MinY)
            bwShape.Write(extent.MaxX)
            bwShape.Write(extent.MaxY)
            ' The header's Z and M ranges come from the layer extent only when the layer has them;
            ' otherwise zeros fill the slots so the header stays 100 bytes.
            If hasZ Then
                bwShape.Write(extent.MinZ)
                bwShape.Write(extent.MaxZ)
            Else
                bwShape.Write(zero64)
                bwShape.Write(zero64)
            End If

            If hasM Then
                bwShape.Write(extent.MinM)
                bwShape.Write(extent.MaxM)
            Else
                bwShape.Write(zero64)
                bwShape.Write(zero64)
            End If
            ' Reserves the 100-byte shx header. It is later overwritten with a copy of the .shp
            ' header that carries the index's own length.
            bwIndex.Write(emptybytes)

            ' Records which features produced a record, so WriteAttributes writes exactly the
            ' matching rows and dbf record i lines up with shp record i.
            Dim featureWritten(ftLayer.FeatureCount - 1) As Boolean
            Dim recIDX As Integer = 0
            For iFeature As Integer = 0 To ftLayer.FeatureCount - 1
                Dim feat As Feature = ftLayer.Feature(iFeature)
                ' Holds the byte position where this feature's record begins. Afterwards it is
                ' used to measure the record and to seek back and fill in its header.
                Dim calcLen As Integer = bwShape.BaseStream.Position
                Select Case shpTypes(ii)
                    Case SHP.Point.Name
                        If TypeOf (feat) Is Point Then
                            Dim pt As Point = feat
                            ' Zero placeholders for the big-endian record number and content
                            ' length, filled in after the body is written.
                            bwShape.Write(zero)
                            bwShape.Write(zero)
                            bwShape.Write(fileShapeType)
                            bwShape.Write(pt.X)
                            bwShape.Write(pt.Y)
                            ' Z is written only for XYZM and M for XYZM or XYM, matching the code
                            ' in the record header; the record size follows from that.
                            If fileShapeType = SHP.Point.XYZM Then bwShape.Write(pt.Z)
                            If fileShapeType = SHP.Point.XYZM OrElse fileShapeType = SHP.Point.XYM Then bwShape.Write(pt.M)
                        End If
                    Case SHP.MultiPoint.Name
                        If TypeOf (feat) Is MultiPoint Then
                            bwShape.Write(zero)
                            bwShape.Write(zero)
                            bwShape.Write(fileShapeType)
                            ' Multipoint, polyline and polygon records start with the feature's
                            ' own box, X/Y bounds only.
                            bwShape.Write(feat.MinX)
                            bwShape.Write(feat.MinY)
                            bwShape.Write(feat.MaxX)
                            bwShape.Write(feat.MaxY)
                            Dim multiPt As MultiPoint = feat
                            ' The point count is followed by interleaved X,Y pairs; each optional
                            ' Z or M block starts with its min/max range.
                            bwShape.Write(multiPt.Count)
                            For iPt As Integer = 0 To multiPt.Count - 1
                                bwShape.Write(multiPt.X(iPt))
                                bwShape.Write(multiPt.Y(iPt))
                            Next
                            If fileShapeType = SHP.MultiPoint.XYZM Then
                                bwShape.Write(feat.MinZ)
                                bwShape.Write(feat.MaxZ)
                                For iPt As Integer = 0 To multiPt.Count - 1
                                    bwShape.Write(multiPt.Z(iPt))
                                Next
                            End If
                            If fileShapeType = SHP.MultiPoint.XYZM OrElse fileShapeType = SHP.MultiPoint.XYM Then
                                bwShape.Write(feat.MinM)
                                bwShape.Write(feat.MaxM)
                                For iPt As Integer = 0 To multiPt.Count - 1
                                    bwShape.Write(multiPt.M(iPt))
                                Next
                            End If
                        End If
                    Case SHP.Polyline.Name
                        If TypeOf (feat) Is Polyline Then
                            bwShape.Write(zero)
                            bwShape.Write(zero)
                            bwShape.Write(fileShapeType)
                            bwShape.Write(feat.MinX)
                            bwShape.Write(feat.MinY)
                            bwShape.Write(feat.MaxX)
                            bwShape.Write(feat.MaxY)
                            Dim pline As Polyline = feat
                            ' Part count, point count, then each part's starting point index,
                            ' followed by all coordinates: the layout the loaders read back.
                            bwShape.Write(pline.PartsCount())
                            bwShape.Write(pline.Count)
                            For iPart As Integer = 0 To pline.PartsCount - 1
                                bwShape.Write(pline.PartStartIndex(iPart))
                            Next
                            For iPt As Integer = 0 To pline.Count - 1
                                bwShape.Write(pline.X(iPt))
                                bwShape.Write(pline.Y(iPt))
                            Next
                            If fileShapeType = SHP.Polyline.XYZM Then
                                bwShape.Write(feat.MinZ)
                                bwShape.Write(feat.MaxZ)
                                For iPt As Integer = 0 To pline.Count - 1
                                    bwShape.Write(pline.Z(iPt))
                                Next
                            End If
                            If fileShapeType = SHP.Polyline.XYZM OrElse fileShapeType = SHP.Polyline.XYM Then
                                bwShape.Write(feat.MinM)
                                bwShape.Write(feat.MaxM)
                                For iPt As Integer = 0 To pline.Count - 1
                                    bwShape.Write(pline.M(iPt))
                                Next
                            End If
                        End If
                    Case SHP.Polygon.Name
                        If TypeOf (feat) Is Polygon Then
                            bwShape.Write(zero)
                            bwShape.Write(zero)
                            bwShape.Write(fileShapeType)
                            bwShape.Write(feat.MinX)
                            bwShape.Write(feat.MinY)
                            bwShape.Write(feat.MaxX)
                            bwShape.Write(feat.MaxY)
                            Dim poly As Polygon = feat
                            bwShape.Write(poly.PartsCount())
                            bwShape.Write(poly.Count)
                            For iPart As Integer = 0 To poly.PartsCount - 1
                                bwShape.Write(poly.PartStartIndex(iPart))
                            Next
                            For iPt As Integer = 0 To poly.Count - 1
                                bwShape.Write(poly.X(iPt))
                                bwShape.Write(poly.Y(iPt))
                            Next
                            If fileShapeType = SHP.Polygon.XYZM Then
                                bwShape.Write(feat.MinZ)
                                bwShape.Write(feat.MaxZ)
                                For iPt As Integer = 0 To poly.Count - 1
                                    bwShape.Write(poly.Z(iPt))
                                Next
                            End If
                            If fileShapeType = SHP.Polygon.XYZM OrElse fileShapeType = SHP.Polygon.XYM Then
                                bwShape.Write(feat.MinM)
                                bwShape.Write(feat.MaxM)
                                For iPt As Integer = 0 To poly.Count - 1
                                    bwShape.Write(poly.M(iPt))
                                Next
                            End If
                        ElseIf TypeOf (feat) Is Extent Then
                            bwShape.Write(zero)
                            bwShape.Write(zero)
                            bwShape.Write(fileShapeType)
                            bwShape.Write(feat.MinX)
                            bwShape.Write(feat.MinY)
                            bwShape.Write(feat.MaxX)
                            bwShape.Write(feat.MaxY)
                            ' An Extent is written as a one-part, five-point closed ring starting
                            ' at the lower-left corner: minX,minY, minX,maxY, maxX,maxY, maxX,minY
                            ' and back to minX,minY.
                            bwShape.Write(1)
                            bwShape.Write(5)
                            bwShape.Write(0)
                            Dim ext As Extent = feat
                            bwShape.Write(ext.MinX)
                            bwShape.Write(ext.MinY)
                            bwShape.Write(ext.MinX)
                            bwShape.Write(ext.MaxY)
                            bwShape.Write(ext.MaxX)
                            bwShape.Write(ext.MaxY)
                            bwShape.Write(ext.MaxX)
                            bwShape.Write(ext.MinY)
                            bwShape.Write(ext.MinX)
                            bwShape.Write(ext.MinY)
                            If fileShapeType = SHP.Polygon.XYZM Then
                                ' Seven zero doubles per block: the two-value range plus five
                                ' point values, keeping the Z and M blocks the size the header's
                                ' shape type implies.
                                For i As Integer = 0 To 6
                                    bwShape.Write(0.0)
                                Next
                            End If
                            If fileShapeType = SHP.Polygon.XYZM OrElse fileShapeType = SHP.Polygon.XYM Then
                                For i As Integer = 0 To 6
                                    bwShape.Write(0.0)
                                Next
                            End If
                        ElseIf TypeOf (feat) Is MeshFV2D Then
                            bwShape.Write(zero)
                            bwShape.Write(zero)
                            bwShape.Write(fileShapeType)
                            bwShape.Write(feat.MinX)
                            bwShape.Write(feat.MinY)
                            bwShape.Write(feat.MaxX)
                            bwShape.Write(feat.MaxY)

                            Dim mesh As MeshFV2D = TryCast(feat, MeshFV2D)
                            ' Each non-virtual cell becomes one polygon part, so the part count is
                            ' the number of such cells and the point count their combined points.
                            bwShape.Write(mesh.NonVirtualCellCount)
                            bwShape.Write(mesh.NonVirtualCellPolygonTotalPoints)

                            ' Part starts are running totals of the points in each cell polygon;
                            ' cells of 4 and 5 points give starts 0 and 4.
                            Dim partStartIndex As Integer = 0
                            For i As Integer = 0 To mesh.NonVirtualCellCount - 1
                                bwShape.Write(partStartIndex)
                                partStartIndex += mesh.CellPolygon(i).Count
                            Next

                            For i As Integer = 0 To mesh.NonVirtualCellCount - 1
                                Dim poly As Polygon = mesh.CellPolygon(i)
                                For j As Integer = 0 To poly.Count - 1
                                    bwShape.Write(poly.X(j))
                                    bwShape.Write(poly.Y(j))
                                Next
                            Next

                            If fileShapeType = SHP.Polygon.XYZM Then
                                bwShape.Write(mesh.MinZ)
                                bwShape.Write(mesh.MaxZ)
                                For i As Integer = 0 To mesh.NonVirtualCellCount - 1
                                    Dim poly As Polygon = mesh.CellPolygon(i)
                                    For j As Integer = 0 To poly.Count - 1
                                        bwShape.Write(poly.Z(j))
                                    Next
                                Next
                            End If
                            If fileShapeType = SHP.Polygon.XYZM OrElse fileShapeType = SHP.Polygon.XYM Then
                                bwShape.Write(mesh.MinM)
                                bwShape.Write(mesh.MaxM)
                                For i As Integer = 0 To mesh.NonVirtualCellCount - 1
                                    Dim poly As Polygon = mesh.CellPolygon(i)
                                    For j As Integer = 0 To poly.Count - 1
                                        bwShape.Write(poly.M(j))
                                    Next
                                Next
                            End If
                        End If

                    Case SHP.MultiPatch.Name
                        If TypeOf (feat) Is Tin Then
                            bwShape.Write(zero)
                            bwShape.Write(zero)
                            bwShape.Write(fileShapeType)
                            bwShape.Write(feat.MinX)
                            bwShape.Write(feat.MinY)
                            bwShape.Write(feat.MaxX)
                            bwShape.Write(feat.MaxY)
                            Dim tin As Tin = feat
                            ' Each triangle is its own three-point part, so there are
                            ' TriangleCount parts and three times as many points.
                            bwShape.Write(tin.TriangleCount)
                            bwShape.Write(tin.TriangleCount * 3)

                            ' Part starts step by three: 0, 3, 6 and so on.
                            For i As Integer = 0 To tin.TriangleCount - 1
                                Dim partStartIdx As Integer = i * 3
                                bwShape.Write(partStartIdx)
                            Next
                            ' The part-type array is written as all zeros, the strip type in the
                            ' loaders, so each three-point part reads back as a single triangle.
                            For i As Integer = 0 To tin.TriangleCount - 1
                                bwShape.Write(zero)
                            Next

                            ' Vertices are written out per triangle, so a vertex shared by several
                            ' triangles appears once per triangle.
                            For i As Integer = 0 To tin.TriangleCount - 1
                                Dim tri As TriangleStruct = tin.Triangle(i)
                                bwShape.Write(tin.X(tri.p0))
                                bwShape.Write(tin.Y(tri.p0))
                                bwShape.Write(tin.X(tri.p1))
                                bwShape.Write(tin.Y(tri.p1))
                                bwShape.Write(tin.X(tri.p2))
                                bwShape.Write(tin.Y(tri.p2))
                            Next
                            ' MultiPatch always includes Z and M blocks, so they are written
                            ' whatever the layer-wide flags say.
                            bwShape.Write(tin.MinZ)
                            bwShape.Write(tin.MaxZ)
                            For i As Integer = 0 To tin.TriangleCount - 1
                                Dim tri As TriangleStruct = tin.Triangle(i)
                                bwShape.Write(tin.Z(tri.p0))
                                bwShape.Write(tin.Z(tri.p1))
                                bwShape.Write(tin.Z(tri.p2))
                            Next
                            bwShape.Write(tin.MinM)
                            bwShape.Write(tin.MaxM)
                            For i As Integer = 0 To tin.TriangleCount - 1
                                Dim tri As TriangleStruct = tin.Triangle(i)
                                bwShape.Write(tin.M(tri.p0))
                                bwShape.Write(tin.M(tri.p1))
                                bwShape.Write(tin.M(tri.p2))
                            Next
                        End If
                End Select
                ' Bytes written for this feature. A feature that matched none of the branches adds
                ' none and gets no record or index entry.
                Dim recordLength As Integer = bwShape.BaseStream.Position - calcLen
                If recordLength <> 0 Then
                    recordLength = recordLength - 8
                    ' Content length excludes the 8-byte header and is stored in 16-bit words: an
                    ' XY point record of 28 bytes gives (28 - 8) \ 2 = 10.
                    recordLength \= 2
                    featureWritten(iFeature) = True
                    ' The index entry holds the record's start and content length, both big-endian
                    ' words, e.g. the first record at byte 100 is stored as 50.
                    bwIndex.Write(Utilities.Math.BitConverterSwapBytesGetBytes(calcLen \ 2))
                    bwIndex.Write(Utilities.Math.BitConverterSwapBytesGetBytes(recordLength))
                    recIDX += 1
                    ' Seeks back to fill in the 1-based record number and the length, then returns
                    ' to the end so the next record is appended.
                    bwShape.BaseStream.Position = calcLen
                    bwShape.Write(Utilities.Math.BitConverterSwapBytesGetBytes(recIDX))
                    bwShape.Write(Utilities.Math.BitConverterSwapBytesGetBytes(recordLength))
                    bwShape.BaseStream.Position = bwShape.BaseStream.Length
                End If
            Next

            ' Both writers are closed before the headers are patched so the file lengths read
            ' below include all records.
            bwShape.Close()
            bwIndex.Close()

            ' The file length goes into bytes 24 to 27 as big-endian 16-bit words, so a 1000-byte
            ' .shp stores 500; the bytes are reversed by hand from the little-endian GetBytes
            ' result.
            Dim fsLen As Long = FileLen(sShpFile)
            Dim newLen As Integer = fsLen \ 2
            Dim integerBytes As Byte() = BitConverter.GetBytes(newLen)
            Using fs As New FileStream(sShpFile, FileMode.Open)
                ' The finished .shp header is read into emptybytes, so after its length is patched
                ' the same 100 bytes can serve as the shx header.
                fs.Read(emptybytes, 0, 100)
                emptybytes(24) = integerBytes(3)
                emptybytes(25) = integerBytes(2)
                emptybytes(26) = integerBytes(1)
                emptybytes(27) = integerBytes(0)
                fs.Position = 0
                fs.Write(emptybytes, 0, 100)
            End Using

            fsLen = FileLen(sShxFile)
            newLen = fsLen \ 2
            integerBytes = BitConverter.GetBytes(newLen)
            ' The shx header is the .shp header with only its own file length swapped in; the
            ' stream opens at position 0, so this overwrites the reserved bytes.
            Using fs As New FileStream(sShxFile, FileMode.Open)
                emptybytes(24) = integerBytes(3)
                emptybytes(25) = integerBytes(2)
                emptybytes(26) = integerBytes(1)
                emptybytes(27) = integerBytes(0)
                fs.Write(emptybytes, 0, 100)
            End Using

            ' A dbf failure aborts the whole export with False; families not yet processed are not
            ' written.
            If Not WriteAttributes(ftLayer.FeatureTable, sDbfFile, featureWritten) Then Return False


            ' The .prj is copied from the shared SRS file only when that file exists and no .prj
            ' sits beside the output yet, so an existing .prj is kept.
            If File.Exists(SharedData.SRSFilename) AndAlso Not IO.File.Exists(sPrjFile) Then File.Copy(SharedData.SRSFilename, sPrjFile)

            ' Gives all the set's files one shared timestamp; errors here are ignored because the
            ' data files are already complete.
            Try
                'Attemp to assign the same datetime to all related files.
                Dim dt As Date = Now
                System.IO.File.SetCreationTime(sShpFile, dt)
                System.IO.File.SetLastWriteTime(sShpFile, dt)

                System.IO.File.SetCreationTime(sShxFile, dt)
                System.IO.File.SetLastWriteTime(sShxFile, dt)

                System.IO.File.SetCreationTime(sDbfFile, dt)
                System.IO.File.SetLastWriteTime(sDbfFile, dt)

                If System.IO.File.Exists(sPrjFile) Then
                    System.IO.File.SetCreationTime(sPrjFile, dt)
                    System.IO.File.SetLastWriteTime(sPrjFile, dt)
                End If
            Catch ex As Exception

            End Try

        Next


        Return True
    End Function

#Region "DBF Writing"

    ''' <summary>
    ''' Describes one dbf column. It is filled from descriptors when reading and from DataTable
    ''' columns when writing.
    ''' </summary>
    Private Structure dbfField
        Public Name As String
        Public TypeID As String
        Public Type As System.Type
        Public Length As Integer
        Public NumDecimal As Integer
        ''' <summary>
        ''' Used only when writing; False leaves the column out of both the field headers and the
        ''' record data.
        ''' </summary>
        Public WriteField As Boolean
    End Structure

    ''' <summary>
    ''' Writes the table as a dbf file, emitting rows only where featureExported is True. It returns
    ''' False after showing a message box if anything throws.
    ''' </summary>
    Private Shared Function WriteAttributes(ByVal dt As DataTable, ByVal dbfFilename As String, ByVal featureExported() As Boolean) As Boolean

        Dim fs As System.IO.FileStream = Nothing
        Try
            fs = New System.IO.FileStream(dbfFilename, IO.FileMode.Create)
            Dim buffer(31) As Byte
            ' Reserves the 32-byte main header; the counts and lengths are known only at the end,
            ' when the buffer is written back at position 0.
            fs.Write(buffer, 0, 32)

            ' Version byte 3 followed by the update date as year minus 1900, month and day.
            buffer(0) = 3
            buffer(1) = Now.Year - 1900
            buffer(2) = Now.Month
            buffer(3) = Now.Day
            buffer(29) = 87
            buffer(29) = &H39
            buffer(29) = 0

            'Write field headers

            Dim fields(dt.Columns.Count - 1) As dbfField
            ' Starts at 1 for the deletion-flag byte that precedes each record.
            Dim totalLen As Short = 1S
            Dim FieldNames As New HashSet(Of String)
            For iColumn As Integer = 0 To dt.Columns.Count - 1
                Dim cln As DataColumn = dt.Columns(iColumn)
                Dim fieldHeader As Byte() = New Byte(31) {}

                ' Removes . ( ) and * and truncates to 10 bytes, the most a dbf name field holds
                ' before its terminating NUL.
                Dim name As String = cln.ColumnName
                name = name.Replace(".", "")
                name = name.Replace("(", "")
                name = name.Replace(")", "")
                name = name.Replace("*", "")
                If name.Length > 10 Then name = Left(name, 10)
                name = name.Trim

                Dim nameIndex As Integer = 0
                ' Duplicates get a numeric suffix: a second "WSE_Max_Va" becomes "WSE_Max_V1", and
                ' from suffix 10 on the name is cut to 8 characters first.
                While FieldNames.Contains(name)
                    nameIndex += 1
                    If nameIndex <= 9 Then
                        name = Left(name, 9)
                        name += nameIndex.ToString
                    ElseIf nameIndex <= 99 Then
                        name = Left(name, 8)
                        name += nameIndex.ToString
                    Else
                        ' After 99 suffixes the column is dropped. Its entry keeps the default
                        ' WriteField = False, so no header or data is written for it.
                        Continue For
                    End If
                End While
                FieldNames.Add(name)

                ' The name is placed at byte 0 of the descriptor; the remaining bytes stay zero
                ' and act as padding.
                Utilities.Math.AddBytes(0, fieldHeader, System.Text.Encoding.UTF8.GetBytes(name)) 'Name 0 - 10

                fields(iColumn).Type = cln.DataType

                If cln.ReadOnly Then
                    fields(iColumn).WriteField = False
                ElseIf cln.DataType Is GetType(Integer) Then
                    fields(iColumn).TypeID = "N"
                    fields(iColumn).Length = 11
                    fields(iColumn).NumDecimal = 0
                    fields(iColumn).WriteField = True
                ElseIf cln.DataType Is GetType(Double) OrElse cln.DataType Is GetType(System.Single) Then
                    ' Double and Single are written as F fields 19 wide, so a scientific-notation
                    ' value with a sign fits.
                    fields(iColumn).TypeID = "F"
                    fields(iColumn).Length = 19
                    fields(iColumn).NumDecimal = 11
                    fields(iColumn).WriteField = True
                ElseIf cln.DataType Is GetType([String]) Then
                    fields(iColumn).TypeID = "C"
                    fields(iColumn).Length = 0
                    ' A string column's width is the longest UTF-8 byte length among its non-null
                    ' values.
                    For Each dr As DataRow In dt.Rows
                        If Not DBNull.Value.Equals(dr(iColumn)) Then
                            Dim val As String = dr(iColumn)
                            Dim byteLen As Integer = System.Text.Encoding.UTF8.GetByteCount(val)
                            If byteLen > fields(iColumn).Length Then fields(iColumn).Length = byteLen
                        End If
                    Next
                    fields(iColumn).NumDecimal = 0
                    ' Columns whose longest value exceeds 255 bytes are left out.
                    fields(iColumn).WriteField = fields(iColumn).Length <= Byte.MaxValue
                Else
                    fields(iColumn).WriteField = False
                End If


                If fields(iColumn).WriteField Then
                    fieldHeader(11) = System.Text.Encoding.UTF8.GetBytes(fields(iColumn).TypeID)(0)
                    fieldHeader(16) = fields(iColumn).Length
                    fieldHeader(17) = fields(iColumn).NumDecimal
                    totalLen += fields(iColumn).Length


                    ' Descriptors are written only for exported columns, so descriptor order
                    ' matches the order of values inside each record.
                    fs.Write(fieldHeader, 0, 32)
                End If
            Next
            ' Byte 13 terminates the descriptor array; the stream position after it is the header
            ' length.
            fs.WriteByte(13)

            ' Saved now and written into the main header at byte 8 as the header length.
            Dim posRecStart As Short = fs.Position


            'Now write all records
            Dim cntRecs As Integer = 0
            For iRow As Integer = 0 To dt.Rows.Count - 1
                ' Skipped rows are those whose feature produced no .shp record, which keeps dbf
                ' and shp record numbers in step.
                If Not featureExported(iRow) Then
                    Continue For
                End If
                ' A space as the deletion flag marks the record as not deleted.
                fs.WriteByte(&H20I)
                Dim dr As DataRow = dt.Rows(iRow)
                For iField As Integer = 0 To dt.Columns.Count - 1
                    If fields(iField).WriteField Then
                        Dim sVal As String
                        Dim valobj As Object = dr(iField)
                        If TypeOf (valobj) Is DBNull Then
                            sVal = ""
                        ElseIf TypeOf (valobj) Is Double OrElse TypeOf (valobj) Is Single Then
                            ' Eleven-decimal scientific notation: 12.5 becomes
                            ' "1.25000000000e+001", 18 characters, within the 19-wide field.
                            sVal = Format(valobj, "0.00000000000e+000")
                        ElseIf TypeOf (valobj) Is Integer Then
                            sVal = valobj.ToString
                        Else
                            sVal = dr(iField)
                        End If
                        Dim btVal As Byte() = System.Text.Encoding.UTF8.GetBytes(sVal)
                        fs.Write(btVal, 0, btVal.Count)

                        ' Values are padded with spaces to the field width so each record has the
                        ' fixed length stored at byte 10.
                        For iChar As Integer = btVal.Length + 1 To fields(iField).Length
                            fs.WriteByte(Asc(" "))
                        Next

                    End If
                Next

                cntRecs += 1

            Next
            ' Writes the end-of-file marker after the last record.
            fs.WriteByte(&H1A)

            ' Patches the record count, header length and record length into the reserved header
            ' before rewriting it at position 0.
            Utilities.Math.AddBytes(4, buffer, BitConverter.GetBytes(cntRecs)) 'Number of records
            Utilities.Math.AddBytes(8, buffer, BitConverter.GetBytes(posRecStart)) 'position just after header
            Utilities.Math.AddBytes(10, buffer, BitConverter.GetBytes(totalLen))


            fs.Position = 0

            fs.Write(buffer, 0, 32)
            fs.Close()
            Return True
        Catch ex As Exception
            ' On failure the partial dbf is left on disk, and the caller's export returns False.
            If fs IsNot Nothing Then fs.Close()
            MsgBox("An error writing shapefile attributes file: " & dbfFilename, MsgBoxStyle.Exclamation)
            Return False
        End Try


    End Function

#End Region
#End Region

    ''' <summary>
    ''' Replaces any existing .prj beside the shapefile with a copy of the given file; returns False
    ''' without changes when the source does not exist.
    ''' </summary>
    Public Shared Function CopyPRJ(ByVal prjFilename As String, ByVal shpFilename As String) As Boolean
        If (Not File.Exists(prjFilename)) Then Return False
        Dim defaultPRJFilename As String = Path.ChangeExtension(shpFilename, ".prj")
        If File.Exists(defaultPRJFilename) Then File.Delete(defaultPRJFilename)
        File.Copy(prjFilename, defaultPRJFilename)
        Return True
    End Function

    ''' <summary>
    ''' Checks in order: .shp extension, .shp present, .dbf present, .shx present. errmsg reports
    ''' the first failing check and is cleared on success.
    ''' </summary>
    Public Shared Function IsValid(ByVal shpfilename As String, ByRef errmsg As String) As Boolean
        '.shp, .dbf, and .shx files exist
        If Not IO.Path.GetExtension(shpfilename).ToLower = ".shp" Then
            errmsg = "Filename extension is not 'shp'."
            Return False
        End If

        If Not IO.File.Exists(shpfilename) Then
            errmsg = "'shp' File does not exist."
            Return False
        End If

        If Not IO.File.Exists(ShapefileStorage.MakeDbfFilename(shpfilename)) Then
            errmsg = "'dbf' File does not exist."
            Return False
        End If

        If Not IO.File.Exists(ShapefileStorage.MakeShxFilename(shpfilename)) Then
            errmsg = "'shx' File does not exist."
            Return False
        End If
        errmsg = ""
        Return True
    End Function
    Public Shared Function IsValidFilename(ByVal fn As String) As Boolean
        ' Only the extension is checked, via StringExtensions.RoughlyEquals; whether the file
        ' exists is not.
        If StringExtensions.RoughlyEquals(IO.Path.GetExtension(fn), ".shp") Then
            Return True
        End If
        Return False
    End Function

    'Extension Is not case-sensitive
    Public Shared Function GetMandatoryAssociatedFilenames(ByVal shpFilename As String) As List(Of String)
        ' The .dbf and .shx names are built whether or not the files exist; the .prj is optional
        ' and not included.
        Return New List(Of String) From {
            IO.Path.ChangeExtension(shpFilename, "dbf"),
            IO.Path.ChangeExtension(shpFilename, "shx")
        }
    End Function
    ''' <summary>
    ''' Lists every file in the .shp's directory that shares its base name, apart from .shp files,
    ''' for example the .dbf, .shx, .prj and any other companions.
    ''' </summary>
    Public Shared Function GetAssociatedFilenamesIfExists(ByVal shpfilename As String) As List(Of String)
        Dim result As New List(Of String)
        Dim shpBaseFilename = IO.Path.GetFileNameWithoutExtension(shpfilename)
        If IO.Directory.Exists(IO.Path.GetDirectoryName(shpfilename)) Then
            For Each fn In IO.Directory.GetFiles(IO.Path.GetDirectoryName(shpfilename))
                ' Extensions and base names are compared with StringExtensions.RoughlyEquals, the
                ' same test IsValidFilename uses.
                If StringExtensions.RoughlyEquals(IO.Path.GetExtension(fn), ".shp") Then Continue For
                If StringExtensions.RoughlyEquals(shpBaseFilename, IO.Path.GetFileNameWithoutExtension(fn)) Then
                    result.Add(fn)
                End If
            Next
        End If
        Return result
    End Function
    ''' <summary>
    ''' The .shp itself, the mandatory companions, then any existing companions; Distinct removes
    ''' exact duplicates, such as a .dbf that is both mandatory and present.
    ''' </summary>
    Public Shared Function GetAllFiles(ByVal shpfilename As String) As List(Of String)
        Dim result As New List(Of String) From {shpfilename}
        result.AddRange(ShapefileStorage.GetMandatoryAssociatedFilenames(shpfilename))
        result.AddRange(ShapefileStorage.GetAssociatedFilenamesIfExists(shpfilename))
        Return result.Distinct.ToList
    End Function

End Class
