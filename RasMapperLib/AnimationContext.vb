' Tracks which profile an animated layer currently shows. The value is an index into a private
' copy of the profile names, one of two sentinel indexes for maximum and minimum, or -1 for none.
' Every change goes through the CurrentProfileIndex setter, including those from the constructor
' and the SetTo methods, and the setter stores only a valid list index, a sentinel allowed by
' CanProvideMinMax, or NullProfileIndex. The Is… properties and CurrentProfileName classify that
' stored index, and the null case is whatever matches none of the other three.
Imports Utility
Imports System.Collections.Generic
Imports System.Linq

Public Class AnimationContext
    Implements IAnimatingLayer

    ''' <summary>
    ''' Integer.MaxValue and Integer.MinValue cannot collide with list positions, because a list
    ''' index is at most Count - 1 and never negative.
    ''' </summary>
    Public Const MaxProfileIndex As Integer = Integer.MaxValue
    Public Const MinProfileIndex As Integer = Integer.MinValue
    ''' <summary>
    ''' -1 lies outside every list index and equals neither sentinel, so IsNullProfile is true for
    ''' it.
    ''' </summary>
    Public Const NullProfileIndex As Integer = -1

    ''' <summary>
    ''' These three names are what CurrentProfileName returns for the sentinel and null cases.
    ''' </summary>
    Public Const MaxProfileName As String = "Max"
    Public Const MinProfileName As String = "Min"
    Public Const NullProfileName As String = "None"

    Dim _curPfIdx As Integer
    ''' <summary>
    ''' Set once in the constructor and decides whether the setter accepts the two sentinels.
    ''' </summary>
    Dim _CanProvideMinMax As Boolean
    ''' <summary>
    ''' Holds a copy made by ToList, so later edits to the caller's list are not seen.
    ''' AvailableProfiles hands out this list itself.
    ''' </summary>
    Dim _profiles As List(Of String)

    Public ReadOnly Property CanProvideMinMax As Boolean Implements IAnimatingLayer.CanProvideMinMax
        Get
            Return _CanProvideMinMax
        End Get
    End Property

    ReadOnly Property CanAnimate As Boolean
        Get
            Return ProfileCount > 0
        End Get
    End Property

    ''' <summary>
    ''' Returns whether the current index is an index of one the profiles supplied
    ''' </summary>
    ReadOnly Property IsProfile As Boolean Implements IAnimatingLayer.IsProfile
        Get
            ' An index of 0 counts as a profile only when the list is not empty. A new instance
            ' starts at the starting profile passed to the constructor.
            Return _curPfIdx >= 0 AndAlso _curPfIdx < ProfileCount
        End Get
    End Property

    ReadOnly Property IsMinProfile As Boolean Implements IAnimatingLayer.IsMinProfile
        Get
            Return _curPfIdx = MinProfileIndex
        End Get
    End Property

    ReadOnly Property IsMaxProfile As Boolean Implements IAnimatingLayer.IsMaxProfile
        Get
            Return _curPfIdx = MaxProfileIndex
        End Get
    End Property

    ReadOnly Property IsNullProfile As Boolean Implements IAnimatingLayer.IsNullProfile
        Get
            ' True for -1. It is also true if the list shrinks below a stored index, because
            ' IsProfile then fails.
            Return Not IsProfile AndAlso Not IsMinProfile AndAlso Not IsMaxProfile
        End Get
    End Property

    ''' <summary>
    ''' Gets or sets the currently set profile index. If set to an invalid value, will be set to nullProfileIndex
    ''' </summary>
    Property CurrentProfileIndex As Integer
        Get
            Return _curPfIdx
        End Get
        Set(value As Integer)
            ' Sentinels pass only when min/max is allowed. Otherwise Integer.MaxValue fails the
            ' range check below and is stored as -1.
            If CanProvideMinMax Then
                If value = MinProfileIndex OrElse value = MaxProfileIndex Then
                    _curPfIdx = value
                    Return
                End If
            End If

            ' With 3 profiles, a value of 2 is stored, while 3 or -5 becomes -1.
            If value >= 0 AndAlso value < ProfileCount Then
                _curPfIdx = value
            Else
                _curPfIdx = NullProfileIndex
            End If
        End Set
    End Property

    ReadOnly Property CurrentProfileName As String
        Get
            If IsProfile Then
                Return AvailableProfiles.Item(CurrentProfileIndex)
            ElseIf IsMaxProfile Then
                Return MaxProfileName
            ElseIf IsMinProfile Then
                Return MinProfileName
            Else
                Return NullProfileName
            End If
        End Get
    End Property

    ReadOnly Property AvailableProfiles As IList(Of String) Implements IAnimatingLayer.AvailableProfiles
        Get
            Return _profiles
        End Get
    End Property

    ReadOnly Property ProfileCount As Integer
        Get
            Return AvailableProfiles.Count
        End Get
    End Property

    Public Sub New(profiles As IList(Of String), allowMinMax As Boolean, Optional startingProfile As Integer = 0)
        ' _profiles must be filled before the setter runs on the next lines, because the setter
        ' reads ProfileCount.
        _profiles = profiles.ToList
        _CanProvideMinMax = allowMinMax
        ' Routed through the setter, so with an empty list the default start of 0 becomes -1.
        CurrentProfileIndex = startingProfile
    End Sub

    Public Sub New(getProfiles As System.Func(Of IList(Of String)))
    End Sub

    Public Sub TrySetProfile(profile As String) Implements IAnimatingLayer.TrySetProfile
    End Sub

    ''' <summary>
    ''' The else branch stores -1 directly, which is the same result the setter would give for a
    ''' disallowed sentinel.
    ''' </summary>
    Public Sub SetToMaxProfile() Implements IAnimatingLayer.SetToMaxProfile
        If CanProvideMinMax Then
            CurrentProfileIndex = MaxProfileIndex
        Else
            CurrentProfileIndex = NullProfileIndex
        End If
    End Sub

    Public Sub SetToMinProfile() Implements IAnimatingLayer.SetToMinProfile
        If CanProvideMinMax Then
            CurrentProfileIndex = MinProfileIndex
        Else
            CurrentProfileIndex = NullProfileIndex
        End If
    End Sub
End Class
