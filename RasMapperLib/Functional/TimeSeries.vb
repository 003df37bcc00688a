' Abstract base for every time series. It holds the variable name and units, requires subclasses
' to define their start, end and Sample, and handles HDF5 saving in one place. Save replaces the
' target group, writes the shared attributes and then calls SaveInternal for the content specific
' to each type. LoadAll walks the child groups of a folder and rebuilds those whose type tag it
' recognises.
Imports H5Assist
Imports H5Assist.VB
Imports H5Reader = H5Assist.VB.H5Reader
Imports H5Writer = H5Assist.VB.H5Writer
Imports Utility.Extensions.StringExtensions

Namespace Functional
    Public MustInherit Class TimeSeries
        Public Const sH5TypeAttribute As String = "Type"
        Public Const sH5VariableAttribute As String = "Variable"
        Public Const sH5UnitsAttribute As String = "Units"


        Public MustOverride ReadOnly Property StartTime As Date
        Public MustOverride ReadOnly Property EndTime As Date

        Public MustOverride Function Sample(dt As Date, Optional canExtrapolate As Boolean = False) As Double

        Protected MustOverride Sub SaveInternal(hw As H5Writer, groupName As String)

        Private _Variable As String
        Public ReadOnly Property Variable As String
            Get
                Return _Variable
            End Get
        End Property

        Private _Units As String
        Public ReadOnly Property Units As String
            Get
                Return _Units
            End Get
        End Property

        Public Overridable Sub Save(hw As H5Writer, groupName As String)
            'Writes the three attributes and oversees whether this should be an overwrite or not. Calls the abstract function to save the time series.
            If hw.ExistsAsGroup(groupName) Then hw.Delete(groupName)
            ' SaveInternal runs only after the group exists and holds the shared attributes, so
            ' subclass code can write further attributes on it directly.
            hw.CreateGroup(groupName)

            hw.WriteAttribute(groupName, sH5VariableAttribute, Me.Variable)
            hw.WriteAttribute(groupName, sH5UnitsAttribute, Me.Units)

            SaveInternal(hw, groupName)
        End Sub

        ''' <summary>
        ''' The read results are ignored, so a missing attribute leaves var or units at whatever the
        ''' caller passed in.
        ''' </summary>
        Protected Shared Sub LoadVariableUnits(hr As H5Reader, groupName As String, ByRef var As String, ByRef units As String)
            hr.TryReadAttributeScalar(groupName, sH5VariableAttribute, var)
            hr.TryReadAttributeScalar(groupName, sH5UnitsAttribute, units)
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(variable As String, units As String)
            MyBase.New()
            _Variable = variable
            _Units = units
        End Sub

        ''' <summary>
        ''' Only child groups whose Type attribute equals the RegularTimeSeries tag are loaded.
        ''' Groups with no tag, another tag, or a failed TryLoad are skipped, so the returned list
        ''' may be empty.
        ''' </summary>
        Public Overloads Shared Function LoadAll(h5r As H5Reader, searchSubFolder As String) As List(Of TimeSeries)
            Dim toReturn As New List(Of TimeSeries)
            For Each sub_id In h5r.GetGroupNames(searchSubFolder)
                Dim groupName = searchSubFolder & "/" & sub_id
                Dim type = h5r.TryReadStringAttributeScalar(groupName, sH5TypeAttribute, "")
                If Not String.IsNullOrEmpty(type) Then
                    If type = RegularTimeSeries.sH5TypeName Then
                        Dim rts = RegularTimeSeries.TryLoad(h5r, groupName)
                        If rts IsNot Nothing Then toReturn.Add(rts)
                    End If
                End If
            Next
            Return toReturn
        End Function

    End Class

End Namespace
