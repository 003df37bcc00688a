Imports System.Globalization
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' Small shared helpers of the library: XML settings, file paths, DSS date strings, data-row
''' reads, vector and number helpers, and an MD5 hash builder.
''' </summary>
Namespace Utilities

    Public Module XML

        Private Function Attr(node As XmlNode, name As String) As String
            Dim a = node?.Attributes?(name)
            Return a?.Value
        End Function

        Public Function StringAttribute(node As XmlNode, name As String, Optional defaultValue As String = "") As String
            Return If(Attr(node, name), defaultValue)
        End Function

        Public Function BooleanAttribute(node As XmlNode, name As String, Optional defaultValue As Boolean = False) As Boolean
            Dim v As Boolean
            Return If(Boolean.TryParse(Attr(node, name), v), v, defaultValue)
        End Function

        Public Function IntegerAttribute(node As XmlNode, name As String, Optional defaultValue As Integer = 0) As Integer
            Dim v As Integer
            Return If(Integer.TryParse(Attr(node, name), NumberStyles.Integer, CultureInfo.InvariantCulture, v), v, defaultValue)
        End Function

        Public Function SingleAttribute(node As XmlNode, name As String, Optional defaultValue As Single = Single.NaN) As Single
            Dim v As Single
            Return If(Single.TryParse(Attr(node, name), NumberStyles.Float, CultureInfo.InvariantCulture, v), v, defaultValue)
        End Function

        Public Function DoubleAttribute(node As XmlNode, name As String, Optional defaultValue As Double = Double.NaN) As Double
            Dim v As Double
            Return If(Double.TryParse(Attr(node, name), NumberStyles.Float, CultureInfo.InvariantCulture, v), v, defaultValue)
        End Function

        ''' <summary>
        ''' Appends &lt;name&gt;value&lt;/name&gt; to parent and returns the new element.
        ''' </summary>
        Public Function AddTextElement(doc As XmlDocument, parent As XmlNode, name As String, value As String) As XmlElement
            Dim el = doc.CreateElement(name)
            el.InnerText = If(value, "")
            parent.AppendChild(el)
            Return el
        End Function

        ''' <summary>
        ''' As AddTextElement, with characters XML cannot hold (control characters) left out.
        ''' </summary>
        Public Function AddTextElementSanitized(doc As XmlDocument, parent As XmlNode, name As String, value As String) As XmlElement
            Dim sb As New StringBuilder
            For Each c In If(value, "")
                If XmlConvert.IsXmlChar(c) Then sb.Append(c)
            Next
            Return AddTextElement(doc, parent, name, sb.ToString())
        End Function

        ''' <summary>
        ''' Text of the child element at xpath, or Nothing when there is none.
        ''' </summary>
        Public Function GetTextElementText(node As XmlNode, xpath As String) As String
            Return node?.SelectSingleNode(xpath)?.InnerText
        End Function

        Public Function StringTextElement(node As XmlNode, xpath As String, Optional defaultValue As String = "") As String
            Return If(GetTextElementText(node, xpath), defaultValue)
        End Function

        Public Function IntegerTextElement(node As XmlNode, xpath As String, Optional defaultValue As Integer = 0) As Integer
            Dim v As Integer
            Return If(Integer.TryParse(GetTextElementText(node, xpath), NumberStyles.Integer, CultureInfo.InvariantCulture, v), v, defaultValue)
        End Function

        Public Function SingleTextElement(node As XmlNode, xpath As String, Optional defaultValue As Single = Single.NaN) As Single
            Dim v As Single
            Return If(Single.TryParse(GetTextElementText(node, xpath), NumberStyles.Float, CultureInfo.InvariantCulture, v), v, defaultValue)
        End Function

        Public Function DoubleTextElement(node As XmlNode, xpath As String, Optional defaultValue As Double = Double.NaN) As Double
            Dim v As Double
            Return If(Double.TryParse(GetTextElementText(node, xpath), NumberStyles.Float, CultureInfo.InvariantCulture, v), v, defaultValue)
        End Function

        Public Function BooleanTextElement(node As XmlNode, xpath As String, Optional defaultValue As Boolean = False) As Boolean
            Dim v As Boolean
            Return If(Boolean.TryParse(GetTextElementText(node, xpath), v), v, defaultValue)
        End Function

    End Module

    Public Module Path

        ''' <summary>
        ''' filename (relative to the folder of baseFilename, or rooted) as a full path.
        ''' </summary>
        Public Function MakeAbsolute(filename As String, baseFilename As String) As String
            Return Utility.Files.FileHelpers.MakeAbsoluteOLD(filename, baseFilename)
        End Function

        ''' <summary>
        ''' filename relative to the folder of baseFilename.
        ''' </summary>
        Public Function MakeRelative(filename As String, baseFilename As String) As String
            Return Utility.Files.FileHelpers.MakeRelativeOLD(filename, baseFilename)
        End Function

        ''' <summary>
        ''' Replaces characters a file name cannot hold with underscores.
        ''' </summary>
        Public Function EnsureFileCharacters(name As String) As String
            If name Is Nothing Then Return ""
            For Each c In IO.Path.GetInvalidFileNameChars().Concat({"\"c, "/"c, ":"c, "*"c, "?"c, """"c, "<"c, ">"c, "|"c})
                name = name.Replace(c, "_"c)
            Next
            Return name
        End Function

        Public Function FolderName(filename As String) As String
            Return IO.Path.GetDirectoryName(filename)
        End Function

        ''' <summary>
        ''' World file beside a raster: the extension's first and last letters with "w", e.g.
        ''' a.tif gives a.tfw.
        ''' </summary>
        Public Function CreateWorldFilename(filename As String) As String
            Dim ext = IO.Path.GetExtension(filename).TrimStart("."c)
            If ext.Length < 2 Then Return IO.Path.ChangeExtension(filename, ext & "w")
            Return IO.Path.ChangeExtension(filename, ext.First & ext.Last & "w")
        End Function

    End Module

    Public Module DSS

        Private ReadOnly Formats As String() = {"ddMMMyyyy HH:mm:ss", "ddMMMyyyy HH:mm", "ddMMMyyyy HHmm", "ddMMMyyyyHHmm", "ddMMMyyyy HHmmss", "ddMMMyyyy"}

        ''' <summary>
        ''' Parses DSS date-times such as "01JAN2000 24:00:00" (hour 24 is midnight of the next
        ''' day). Text that does not parse gives DateTime.MinValue.
        ''' </summary>
        Public Function ConvertFromDSSDateTime(dssDateTime As String) As DateTime
            If String.IsNullOrWhiteSpace(dssDateTime) Then Return DateTime.MinValue
            Dim s = dssDateTime.Trim()
            Dim addDay = False
            Dim m = RegularExpressions.Regex.Match(s, "^(\d{2}[A-Za-z]{3}\d{4})\s*24(:?00(:?00)?)?$")
            If m.Success Then
                s = m.Groups(1).Value
                addDay = True
            End If
            Dim d As DateTime
            If DateTime.TryParseExact(s, Formats, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, d) Then
                Return If(addDay, d.AddDays(1), d)
            End If
            Return DateTime.MinValue
        End Function

        Public Function ConvertToDSSDateTime(d As DateTime) As String
            Return d.ToString("ddMMMyyyy HH:mm:ss", CultureInfo.InvariantCulture).ToUpperInvariant()
        End Function

        ''' <summary>
        ''' Index of the name equal to dateName, else of the name whose date is nearest to it; -1
        ''' when none of them parses.
        ''' </summary>
        Public Function NearestDSSDateIndex(names As IList(Of String), dateName As String) As Integer
            Dim exact = names.IndexOf(dateName)
            If exact >= 0 Then Return exact
            Dim target = ConvertFromDSSDateTime(dateName)
            Dim best = -1, bestDiff = Double.MaxValue
            For i = 0 To names.Count - 1
                Dim d = ConvertFromDSSDateTime(names(i))
                If d = DateTime.MinValue Then Continue For
                Dim diff = System.Math.Abs((d - target).TotalSeconds)
                If diff < bestDiff Then
                    best = i
                    bestDiff = diff
                End If
            Next
            Return best
        End Function

    End Module

    Public Module General

        Public Sub ConsoleWriteLineToStdErr(message As String)
            Console.Error.WriteLine(message)
        End Sub

        Public Function BooleanToString(b As Boolean) As String
            Return If(b, "True", "False")
        End Function

        ''' <summary>
        ''' "True"/"False" in any case, "1"/"0", "Yes"/"No"; anything else is False.
        ''' </summary>
        Public Function StringToBoolean(s As String) As Boolean
            If s Is Nothing Then Return False
            Select Case s.Trim().ToUpperInvariant()
                Case "TRUE", "1", "YES", "Y", "T"
                    Return True
                Case Else
                    Return False
            End Select
        End Function

    End Module

    Public Module Form

        Private Function Item(row As DataRow, col As Integer) As Object
            If row Is Nothing OrElse col < 0 OrElse col >= row.Table.Columns.Count Then Return Nothing
            Dim v = row(col)
            Return If(TypeOf v Is DBNull, Nothing, v)
        End Function

        Public Function DataRowItemToString(row As DataRow, col As Integer) As String
            Dim v = Item(row, col)
            Return If(v Is Nothing, "", v.ToString())
        End Function

        Public Function DataRowItemToInteger(row As DataRow, col As Integer, defaultValue As Integer) As Integer
            Return ItemAs(row, col, defaultValue)
        End Function

        Public Function DataRowItemToSingle(row As DataRow, col As Integer, defaultValue As Single) As Single
            Return ItemAs(row, col, defaultValue)
        End Function

        Public Function DataRowItemToDouble(row As DataRow, col As Integer, defaultValue As Double) As Double
            Return ItemAs(row, col, defaultValue)
        End Function

        ''' <summary>
        ''' The cell converted to T; an empty cell, a missing column or a value that won't convert gives the default.
        ''' </summary>
        Private Function ItemAs(Of T)(row As DataRow, col As Integer, defaultValue As T) As T
            Dim v = Item(row, col)
            Try
                Return If(v Is Nothing, defaultValue, CType(System.Convert.ChangeType(v, GetType(T), CultureInfo.InvariantCulture), T))
            Catch ex As Exception
                Return defaultValue
            End Try
        End Function

        Public Function MillisecondsToString(ms As Long) As String
            Return TimeSpan.FromMilliseconds(ms).ToString("hh\:mm\:ss\.fff", CultureInfo.InvariantCulture)
        End Function

        Public Function ElapsedTimeToString(sw As Stopwatch) As String
            Return MillisecondsToString(sw.ElapsedMilliseconds)
        End Function

        ''' <summary>
        ''' Comma-separated values, invariant culture; parts that do not parse are NaN.
        ''' </summary>
        Public Function CSSToDoubleArray(css As String) As Double()
            If String.IsNullOrWhiteSpace(css) Then Return Array.Empty(Of Double)()
            Return css.Split(","c).Select(Function(s)
                                              Dim v As Double
                                              Return If(Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, v), v, Double.NaN)
                                          End Function).ToArray()
        End Function

        Public Function ArrayToCSS(values As IEnumerable(Of Double)) As String
            If values Is Nothing Then Return ""
            Return String.Join(",", values.Select(Function(v) v.ToString("R", CultureInfo.InvariantCulture)))
        End Function

    End Module

    Public Module Vector

        ''' <summary>
        ''' The union of ext and other; either may be Nothing. With includeZM False only X and Y
        ''' are kept.
        ''' </summary>
        Public Function MaximumExtent(ext As Extent, other As IExtent, Optional includeZM As Boolean = True) As Extent
            If other Is Nothing Then Return ext
            If ext Is Nothing Then Return If(includeZM, New Extent(other), New Extent(other).UnionXY(Nothing))
            Return If(includeZM, New Extent(ext, other), ext.UnionXY(other))
        End Function

        ''' <summary>
        ''' Z of (b - a) x (c - a): positive when c lies left of the line from a to b.
        ''' </summary>
        Public Function CrossProduct(a As PointM, b As PointM, c As PointM) As Double
            Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
        End Function

        Public Function CrossProduct(a As Point2Double, b As Point2Double, c As Point2Double) As Double
            Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
        End Function

        ''' <summary>
        ''' Angle in radians (0 to pi) at vertex between the directions to a and to b.
        ''' </summary>
        Public Function AngleBetween(a As Point2Double, b As Point2Double, vertex As Point2Double) As Double
            Dim ax = a.X - vertex.X, ay = a.Y - vertex.Y, bx = b.X - vertex.X, by = b.Y - vertex.Y
            Return System.Math.Abs(System.Math.Atan2(ax * by - ay * bx, ax * bx + ay * by))
        End Function

    End Module

    Public Module Math

        ''' <summary>
        ''' The System.Math functions that files importing this namespace call as Math.X.
        ''' </summary>
        Public Function Min(a As Double, b As Double) As Double
            Return System.Math.Min(a, b)
        End Function
        Public Function Min(a As Single, b As Single) As Single
            Return System.Math.Min(a, b)
        End Function
        Public Function Min(a As Integer, b As Integer) As Integer
            Return System.Math.Min(a, b)
        End Function
        Public Function Min(a As Long, b As Long) As Long
            Return System.Math.Min(a, b)
        End Function
        Public Function Max(a As Double, b As Double) As Double
            Return System.Math.Max(a, b)
        End Function
        Public Function Max(a As Single, b As Single) As Single
            Return System.Math.Max(a, b)
        End Function
        Public Function Max(a As Integer, b As Integer) As Integer
            Return System.Math.Max(a, b)
        End Function
        Public Function Max(a As Long, b As Long) As Long
            Return System.Math.Max(a, b)
        End Function
        Public Function Abs(a As Double) As Double
            Return System.Math.Abs(a)
        End Function
        Public Function Sqrt(a As Double) As Double
            Return System.Math.Sqrt(a)
        End Function
        Public Function Ceiling(a As Double) As Double
            Return System.Math.Ceiling(a)
        End Function
        Public Function Sin(a As Double) As Double
            Return System.Math.Sin(a)
        End Function
        Public Function Cos(a As Double) As Double
            Return System.Math.Cos(a)
        End Function


        ''' <summary>
        ''' Reads a big-endian 32-bit integer (as in shapefile headers) at offset.
        ''' </summary>
        Public Function BitConverterSwapBytesToInteger(bytes As Byte(), offset As Integer) As Integer
            Return System.Buffers.Binary.BinaryPrimitives.ReadInt32BigEndian(bytes.AsSpan(offset, 4))
        End Function

        Public Function BitConverterSwapBytesGetBytes(value As Integer) As Byte()
            Dim b(3) As Byte
            System.Buffers.Binary.BinaryPrimitives.WriteInt32BigEndian(b, value)
            Return b
        End Function

        ''' <summary>
        ''' Copies bytes into buffer starting at offset.
        ''' </summary>
        Public Sub AddBytes(offset As Integer, buffer As Byte(), bytes As Byte())
            System.Array.Copy(bytes, 0, buffer, offset, bytes.Length)
        End Sub

        ''' <summary>
        ''' Step between progress reports over count items: about one report per percent.
        ''' </summary>
        Public Function ProgressMod(count As Integer) As Integer
            Return System.Math.Max(1, count \ 100)
        End Function

        Public Function IsInRange(value As Double, min As Double, max As Double) As Boolean
            Return value >= min AndAlso value <= max
        End Function

        Public Function GetInRange(value As Double, min As Double, max As Double) As Double
            Return System.Math.Min(max, System.Math.Max(min, value))
        End Function

        Public Sub ArrayMaxMin(values As Double(), ByRef max As Double, ByRef min As Double)
            max = values.Max()
            min = values.Min()
        End Sub

        Public Function Max3(a As Double, b As Double, c As Double) As Double
            Return System.Math.Max(a, System.Math.Max(b, c))
        End Function

        Public Sub MaxMin3(a As Double, b As Double, c As Double, ByRef max As Double, ByRef min As Double)
            max = Max3(a, b, c)
            min = System.Math.Min(a, System.Math.Min(b, c))
        End Sub

        ''' <summary>
        ''' The middle one of the three values.
        ''' </summary>
        Public Function Mid3(a As Double, b As Double, c As Double) As Double
            Return System.Math.Max(System.Math.Min(a, b), System.Math.Min(System.Math.Max(a, b), c))
        End Function

        ''' <summary>
        ''' Where the range minV..maxV lies along the step from v0 to v1: the fractions (0 to 1,
        ''' ascending) between which the value is within the range. False when it never is.
        ''' </summary>
        Public Function ParametricFractions(v0 As Double, v1 As Double, maxV As Double, minV As Double, ByRef fractionMin As Double, ByRef fractionMax As Double) As Boolean
            If v0 = v1 Then
                If v0 < minV OrElse v0 > maxV Then Return False
                fractionMin = 0 : fractionMax = 1
                Return True
            End If
            Dim fa = (minV - v0) / (v1 - v0), fb = (maxV - v0) / (v1 - v0)
            fractionMin = System.Math.Max(0, System.Math.Min(fa, fb))
            fractionMax = System.Math.Min(1, System.Math.Max(fa, fb))
            Return fractionMin <= fractionMax
        End Function

        Public Function Min3(a As Double, b As Double, c As Double) As Double
            Return System.Math.Min(a, System.Math.Min(b, c))
        End Function

        ''' <summary>
        ''' Index (0, 1 or 2) of the smallest value; the first wins a tie.
        ''' </summary>
        Public Function Min3Index(a As Double, b As Double, c As Double) As Integer
            If a <= b AndAlso a <= c Then Return 0
            Return If(b <= c, 1, 2)
        End Function

        ''' <summary>
        ''' Sorts the three values ascending in place.
        ''' </summary>
        Public Sub Sort3(ByRef a As Double, ByRef b As Double, ByRef c As Double)
            If a > b Then Swap(a, b)
            If b > c Then Swap(b, c)
            If a > b Then Swap(a, b)
        End Sub

        Private Sub Swap(ByRef a As Double, ByRef b As Double)
            Dim t = a
            a = b
            b = t
        End Sub

        ''' <summary>
        ''' Solves a*x + b*y = e, c*x + d*y = f; a singular system gives NaN.
        ''' </summary>
        Public Sub Solve2x2(a As Double, b As Double, c As Double, d As Double, e As Double, f As Double, ByRef x As Double, ByRef y As Double)
            Dim det = a * d - b * c
            x = (e * d - b * f) / det
            y = (a * f - e * c) / det
        End Sub

        Public Function String2Integer(s As String) As Integer
            Dim v As Integer
            Integer.TryParse(s?.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, v)
            Return v
        End Function

        Public Function String2Double(s As String) As Double
            Dim v As Double
            If Double.TryParse(s?.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v) Then Return v
            Return Double.NaN
        End Function


        Public Sub GaussJordan(a As Double(,), b As Double(,), makeInverse As Boolean)
            Utility.MathHelpers.GaussJordan(a, b, makeInverse)
        End Sub
    End Module

    ''' <summary>
    ''' Builds an MD5 hash from the values added, in order.
    ''' </summary>
    Public Class Hash
        Private ReadOnly _md5 As IncrementalHash = IncrementalHash.CreateHash(HashAlgorithmName.MD5)

        Public Sub Add(s As String)
            _md5.AppendData(Encoding.UTF8.GetBytes(If(s, "")))
        End Sub

        Public Sub Add(ParamArray values As Double())
            _md5.AppendData(System.Runtime.InteropServices.MemoryMarshal.AsBytes(values.AsSpan()))
        End Sub

        Public Sub Add(values As Single())
            _md5.AppendData(System.Runtime.InteropServices.MemoryMarshal.AsBytes(values.AsSpan()))
        End Sub

        Public Sub Add(values As Integer())
            _md5.AppendData(System.Runtime.InteropServices.MemoryMarshal.AsBytes(values.AsSpan()))
        End Sub

        Public Sub Add(values As Byte())
            _md5.AppendData(values)
        End Sub

        Public Sub Add(Of T As Structure)(values As T())
            _md5.AppendData(System.Runtime.InteropServices.MemoryMarshal.AsBytes(values.AsSpan()))
        End Sub

        Public Sub Add(points As Point2Double())
            For Each p In points
                Add(p.X, p.Y)
            Next
        End Sub

        ''' <summary>
        ''' The hash of everything added so far; adding may go on afterwards.
        ''' </summary>
        Public Function HashBytes() As Byte()
            Return _md5.GetCurrentHash()
        End Function

        Public Shared Function HashEquals(a As Byte(), b As Byte()) As Boolean
            If a Is Nothing OrElse b Is Nothing Then Return a Is b
            Return a.AsSpan().SequenceEqual(b)
        End Function
    End Class

End Namespace
