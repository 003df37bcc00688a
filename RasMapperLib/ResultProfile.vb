' Holds a choice of one profile from a RASResults object: a real index into its ProfileNames, or
' one of three negative-or-extreme sentinel indices meaning Max, Min or None. The ProfileIndex
' setter is the single gate for changes, so SetTo*, TrySetProfile and XMLLoad all go through its
' range check. ProfileName checks the sentinels before touching Results, so it also works with no
' results attached. XMLSave and XMLLoad carry both the index and the name through XML.
Imports RasMapperLib.Utilities

Public Class ResultProfile
    Public Const NullProfileIndex As Integer = -1
    Public Const NullProfileName As String = "None"
    Public Const MaxProfileIndex As Integer = Integer.MaxValue
    Public Const MaxProfileName As String = "Max"
    Public Const MinProfileIndex As Integer = Integer.MinValue
    Public Const MinProfileName As String = "Min"

    Private _profileIndex As Integer
    Private _Results As RASResults

    Public Sub New()
    End Sub

    Public Sub New(res As RASResults)
        Results = res
    End Sub

    Public Property Results As RASResults
        Get
            Return _Results
        End Get
        Set(value As RASResults)
            _Results = value
        End Set
    End Property

    Public Property ProfileIndex As Integer
        Get
            Return _profileIndex
        End Get
        Set(value As Integer)
            ' A value is kept when there are no names to check against, when it is below the name
            ' count (this includes the negative Null and Min sentinels), or when it is Max. Any
            ' other value is ignored and the old index stays. Example: with 3 names, setting 5
            ' changes nothing, while setting 2 or -1 is stored.
            If Results Is Nothing OrElse Results.ProfileNames Is Nothing OrElse value < Results.ProfileNames.Count OrElse value = MaxProfileIndex Then
                _profileIndex = value
            End If
        End Set
    End Property

    Public ReadOnly Property ProfileName As String
        Get
            If IsMinProfile Then Return MinProfileName
            If IsMaxProfile Then Return MaxProfileName
            If IsNullProfile Then Return NullProfileName
            If Results Is Nothing OrElse Results.ProfileNames Is Nothing Then Return NullProfileName
            ' An index past the end of the current name list reads as "None" rather than throwing.
            If Results.ProfileNames.Count <= _profileIndex Then Return NullProfileName
            Return Results.ProfileNames(_profileIndex)
        End Get
    End Property

    Public ReadOnly Property IsMaxProfile As Boolean
        Get
            Return _profileIndex = MaxProfileIndex
        End Get
    End Property

    Public ReadOnly Property IsMinProfile As Boolean
        Get
            Return (_profileIndex = MinProfileIndex)
        End Get
    End Property

    Public ReadOnly Property IsProfile As Boolean
        Get
            Return Not (IsMinProfile Or IsMaxProfile Or IsNullProfile)
        End Get
    End Property

    Public ReadOnly Property IsNullProfile As Boolean
        Get
            Return _profileIndex = NullProfileIndex
        End Get
    End Property

    Public Sub SetToMaxProfile()
        ProfileIndex = MaxProfileIndex
    End Sub

    Public Sub SetToMinProfile()
        ProfileIndex = MinProfileIndex
    End Sub

    Public Sub SetToNullProfile()
        ProfileIndex = NullProfileIndex
    End Sub

    Public Sub TrySetProfile(profileName As String)
        'May or may not be a realistic (or fast enough) option for what you're trying to do
        Dim closestProfileIdx = Results.ClosestProfileIndex(profileName)
        ' Max and Min sentinels from the lookup are taken as they are, with no name check.
        If closestProfileIdx = MaxProfileIndex OrElse closestProfileIdx = MinProfileIndex Then
            ProfileIndex = closestProfileIdx
        ElseIf closestProfileIdx >= 0 AndAlso closestProfileIdx < Results.ProfileNames.Count Then
            ' An in-range index is accepted only if its name matches the requested name, ignoring
            ' case; otherwise the profile falls back to None.
            If Results.ProfileNames(closestProfileIdx).ToLowerInvariant = profileName.ToLowerInvariant Then
                ProfileIndex = closestProfileIdx
            Else
                ProfileIndex = NullProfileIndex
            End If
        Else
            ProfileIndex = NullProfileIndex
        End If
    End Sub

    Public Sub XMLSave(parametersNode As XmlElement)
        parametersNode.SetAttribute("ProfileIndex", ProfileIndex.ToString)
        parametersNode.SetAttribute("ProfileName", ProfileName)
    End Sub

    Public Sub XMLLoad(parametersNode As XmlElement)
        ' XMLSave never writes MaxDepth or MinDepth, so a Max or Min profile saved by this class
        ' comes back through the ProfileIndex attribute.
        If XML.BooleanAttribute(parametersNode, "MaxDepth", False) Then
            SetToMaxProfile()
        ElseIf XML.BooleanAttribute(parametersNode, "MinDepth", False) Then
            SetToMinProfile()
        Else
            Dim profIdx As Integer = XML.IntegerAttribute(parametersNode, "ProfileIndex", 0)
            Dim profName As String = XML.StringAttribute(parametersNode, "ProfileName", "")
            If Results Is Nothing Then
                ' With no Results the setter accepts any index, so the saved index is stored
                ' unchecked; a missing attribute gives 0.
                ProfileIndex = profIdx
            Else
                ' The result of SelectBestProfileIndex still passes through the ProfileIndex range
                ' check.
                ProfileIndex = Results.SelectBestProfileIndex(profIdx, profName)
            End If
        End If
    End Sub
End Class
