''' <summary>
''' Defines a named plot option and a set of such options. PlotOption compares by name, ignoring
''' case and surrounding spaces, through its = operator, Equals and a matching GetHashCode. Because
''' of this, the HashSet inside PlotOptionCollection treats " Depth" and "depth" as one entry. The
''' collection's string overloads build a temporary PlotOption and rely on that equality to add,
''' find or remove the stored option.
''' </summary>
Public Class PlotOption
    Public ReadOnly Property Name As String

    Public ReadOnly Property Description As String

    Public ReadOnly Property IsDebugOption As Boolean

    ''' <summary>
    ''' A null or empty description falls back to the name, so ToString then shows the name.
    ''' </summary>
    Public Sub New(name As String, Optional desc As String = "", Optional debugOption As Boolean = False)
        Me.Name = name
        If String.IsNullOrEmpty(desc) Then
            Description = name
        Else
            Description = desc
        End If
        Me.IsDebugOption = debugOption
    End Sub

    ''' <summary>
    ''' Lets a PlotOption be used where a String is expected; the result is its Name, not its
    ''' Description.
    ''' </summary>
    Public Overloads Shared Widening Operator CType(po As PlotOption) As String
        Return po.Name
    End Operator

    Public Overloads Shared Operator =(po1 As PlotOption, po2 As PlotOption) As Boolean
        If po1 Is Nothing AndAlso po2 Is Nothing Then Return True
        If po1 Is Nothing Then Return False
        If po2 Is Nothing Then Return False
        ' Names that differ only in case or in leading and trailing spaces count as equal.
        If FuzzyMatches(po1.Name, po2.Name) Then Return True
        Return False
    End Operator

    Public Overloads Shared Operator <>(po1 As PlotOption, po2 As PlotOption) As Boolean
        Return Not (po1 = po2)
    End Operator

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        Dim o2 As PlotOption = TryCast(obj, PlotOption)
        If o2 Is Nothing Then Return False
        Return Me = o2
    End Function

    ''' <summary>
    ''' Hashes the same trimmed, lower-cased form that FuzzyMatches compares, so options that are
    ''' equal under = land in the same hash bucket.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return Name.Trim.ToLowerInvariant.GetHashCode
    End Function

    Private Shared Function FuzzyMatches(name1 As String, name2 As String) As Boolean
        If name1 = name2 Then Return True
        If name1.Trim().ToLowerInvariant() = name2.Trim().ToLowerInvariant() Then Return True
        Return False
    End Function

    Public Overrides Function ToString() As String
        Return Description.ToString()
    End Function
End Class

Public Class PlotOptionCollection : Implements IEnumerable(Of PlotOption)

    ''' <summary>
    ''' Membership follows PlotOption's name equality, so adding a second option with the same name
    ''' is ignored and the first option's Description is kept.
    ''' </summary>
    Private _options As New HashSet(Of PlotOption)()

    Public Sub Add(po As PlotOption)
        _options.Add(po)
    End Sub

    Public Sub Add(po As String)
        ' The new option's Description defaults to the name.
        _options.Add(New PlotOption(po))
    End Sub

    Public Function Contains(po As PlotOption) As Boolean
        Return _options.Contains(po)
    End Function

    Public Function Contains(po As String) As Boolean
        Return _options.Contains(New PlotOption(po))
    End Function

    Public Sub Remove(po As String)
        _options.Remove(New PlotOption(po))
    End Sub

    Public Sub Remove(po As PlotOption)
        _options.Remove(po)
    End Sub

    'indexer to look up exact name
    Default Public Property Item(name As String) As Boolean
        Get
            Return Contains(name)
        End Get
        Set(ByVal value As Boolean)
            ' Setting True adds the option and setting False removes it; reading returns whether a
            ' matching option is present.
            If value Then
                Add(name)
            Else
                Remove(name)
            End If
        End Set
    End Property

    Private Function GetEnumerator1() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function
    ''' <summary>
    ''' Options come out in the HashSet's own order, which is unspecified and need not match
    ''' insertion order.
    ''' </summary>
    Iterator Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of PlotOption) Implements System.Collections.Generic.IEnumerable(Of PlotOption).GetEnumerator
        For Each mbr In _options
            Yield mbr
        Next
    End Function

End Class
