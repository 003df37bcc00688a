' A contract for layers searched through a chain of filters. It exposes the filter count, the
' label text and candidate values for each filter index given the current selections, and a
' reaction to one filter changing that returns a list of integers. It also offers an optional
' expression box with a default text, validation of that text, and Find, which reports success as
' a Boolean.
Imports System.Collections.Generic
Public Interface IFindableLayer

    Function GetFilters(ByVal filterIndex As Integer,
                        ByVal currentFilterValues() As String,
                        ByVal overrideFeatureRowFilter As Predicate(Of System.Data.DataRow)) As String()

    Function GetFilterLabelText(ByVal currentFilters() As String, ByVal filterIndex As Integer) As String

    ReadOnly Property GetNumberOfFilters() As Integer

    ReadOnly Property GetInstructions() As String

    Function ReactToFilterChanged(ByVal currentFilterValues() As String,
                                  ByVal filterIndex As Integer,
                                  ByVal changedFilterValue As String) As List(Of Integer)

    Function ValidateExpression(ByVal currentFilterValues() As String, ByVal expression As String) As String

    ReadOnly Property ShowExpressionBox() As Boolean

    ReadOnly Property DefaultExpression() As String

    Function Find(ByVal currentFilterValues() As String, ByVal expression As String) As Boolean
End Interface
