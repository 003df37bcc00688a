''' <summary>
''' Not safe in dictionary keys. It hash is not comparable between instances.
''' </summary>
Public Class StructureGroupIdentifier


    ''' <summary>
    ''' Not safe in dictionary keys. It hash is not comparable between instances.
    ''' </summary>
    Public StructureID As StructureIdentifier
    ''' <summary>
    ''' Compared exactly in Matches: case-sensitive and without trimming.
    ''' </summary>
    Public GroupName As String

    Public Sub New(structureID As StructureIdentifier, groupName As String)
        Me.StructureID = structureID
        Me.GroupName = groupName
    End Sub

    ''' <summary>
    ''' Uses an empty pump station, so the resulting identifier is a connection when conn is
    ''' non-empty and a river structure otherwise.
    ''' </summary>
    Public Sub New(riv As String, rch As String, rs As String, conn As String, groupname As String)
        Me.StructureID = New StructureIdentifier(riv, rch, rs, conn, "")
        Me.GroupName = groupname
    End Sub

    ''' <summary>
    ''' Hashes the five fields concatenated as they are stored; a field that is Nothing adds nothing
    ''' to the text.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return (StructureID.River + StructureID.Reach + StructureID.RiverStation + StructureID.Connection + GroupName).GetHashCode()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Matches(TryCast(obj, StructureGroupIdentifier))
    End Function

    ''' <summary>
    ''' True only when the other group is not Nothing, its StructureID matches by
    ''' StructureIdentifier.Matches, and the group names are equal.
    ''' </summary>
    Public Function Matches(otherGroup As StructureGroupIdentifier) As Boolean
        If otherGroup IsNot Nothing AndAlso StructureID.Matches(otherGroup.StructureID) AndAlso GroupName = otherGroup.GroupName Then
            Return True
        Else
            Return False
        End If
    End Function
End Class

''' <summary>
''' Identifies a structure by exactly one key, chosen in this order: connection name, then pump
''' station name, then river, reach and station.
''' </summary>
Public Class StructureIdentifier
    Public River As String
    Public Reach As String
    Public RiverStation As String
    Public Connection As String
    Public PumpStation As String

    ''' <summary>
    ''' The other four fields are set to "" rather than left as Nothing, so Matches takes the pump
    ''' station branch.
    ''' </summary>
    Public Shared Function FromPumpStationName(name As String) As StructureIdentifier
        Return New StructureIdentifier("", "", "", "", name)
    End Function

    Public Sub New(riv As String, rch As String, rs As String, conn As String, pumpStat As String)
        River = riv
        Reach = rch
        RiverStation = rs
        Connection = conn
        PumpStation = pumpStat
    End Sub

    ''' <summary>
    ''' Connection and PumpStation stay Nothing, so this builds a river structure identifier.
    ''' </summary>
    Public Sub New(riv As String, rch As String, rs As String)
        River = riv
        Reach = rch
        RiverStation = rs
    End Sub

    ''' <summary>
    ''' Used only by the object initializers in NewConnectionID and NewPumpStationID.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Function NewConnectionID(conn As String) As StructureIdentifier
        Return New StructureIdentifier With {.Connection = conn}
    End Function

    Public Shared Function NewPumpStationID(pumpStation As String) As StructureIdentifier
        Return New StructureIdentifier With {.PumpStation = pumpStation}
    End Function

    Public Function IsConnection() As Boolean
        If String.IsNullOrEmpty(Connection) Then Return False Else Return True
    End Function

    ''' <summary>
    ''' True for pump stations and river structures alike, because it only checks that Connection is
    ''' empty.
    ''' </summary>
    Public Function IsLateralStructure() As Boolean
        Return Not IsConnection()
    End Function

    ''' <summary>
    ''' Uses the same key order as Matches and the same trimming, so a Connection of " C1 " hashes
    ''' like "C1".
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If Not String.IsNullOrEmpty(Connection) Then Return Trimmed(Connection).GetHashCode()
        If Not String.IsNullOrEmpty(PumpStation) Then Return Trimmed(PumpStation).GetHashCode()
        Return (Trimmed(River) + Trimmed(Reach) + Trimmed(RiverStation)).GetHashCode()
    End Function

    ''' <summary>
    ''' Treats Nothing as "", so the comparisons and hashes never fail on missing fields.
    ''' </summary>
    Private Shared Function Trimmed(value As String) As String
        Return If(value, "").Trim()
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean
        Return Matches(TryCast(obj, StructureIdentifier))
    End Function

    Public Function Matches(otherStructure As StructureIdentifier) As Boolean
        If otherStructure Is Nothing Then Return False
        ' The branch is chosen from this instance only, with Connection first, then PumpStation,
        ' then river fields. The other instance's fields in that branch are trimmed too, and a
        ' field that is Nothing counts as empty. For example, RiverStation " 5.0" matches "5.0".
        If String.IsNullOrEmpty(Connection) Then
            'Lateral Structure
            If String.IsNullOrEmpty(PumpStation) Then
                'River Structure
                If String.IsNullOrEmpty(River) AndAlso String.IsNullOrEmpty(Reach) AndAlso String.IsNullOrEmpty(RiverStation) Then Return False 'Prevent default(StructureIdentifier) from matching
                Return Trimmed(River) = Trimmed(otherStructure.River) AndAlso Trimmed(Reach) = Trimmed(otherStructure.Reach) AndAlso Trimmed(RiverStation) = Trimmed(otherStructure.RiverStation)
            Else
                'Pump Station
                Return Trimmed(PumpStation) = Trimmed(otherStructure.PumpStation)
            End If
        Else
            'Connection
            Return Trimmed(Connection) = Trimmed(otherStructure.Connection)
        End If
    End Function
End Class
