' Holds the named time-profile blocks read from a results HDF file. Base, DSS hydrograph and DSS
' profile blocks live in one dictionary keyed by the three name constants, while the two sediment
' blocks are separate fields. TryParseResultFile picks a parser from the first results group
' present and turns any exception into an error message. StreamIn and StreamOut move the five
' blocks through a binary stream in one fixed order.
Imports System.IO
Imports H5Assist.VB
Imports Utility.Systems

Partial Public Class OutputBlockCollection : Implements IStreamableObject

    Public Const sBaseOutput As String = "Base Output"
    Public Const sDssHydrographOutput As String = "DSS Hydrograph Output"
    Public Const sDssProfileOutput As String = "DSS Profile Output"

    ''' <summary>
    ''' The unsteady, steady and uncertainty parsers replace this dictionary through the object
    ''' initializer, while ParseQuasiUnsteady relies on this initial empty one when it sets
    ''' BaseOutput.
    ''' </summary>
    Private _blocks As Dictionary(Of String, TimeProfile) = New Dictionary(Of String, TimeProfile)

    Private _SedimentProfiles As TimeProfile
    Private _SedimentXSProfiles As TimeProfile

    Public ReadOnly Property Blocks As Dictionary(Of String, TimeProfile)
        Get
            Return _blocks
        End Get
    End Property

    Public ReadOnly Property BaseProfileCount As Integer
        Get
            Dim bp = BaseOutput
            If (bp Is Nothing) Then
                Return 0
            Else
                Return bp.ProfileCount
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when the dictionary is absent or has no base entry; the setter adds or
    ''' replaces the entry under sBaseOutput.
    ''' </summary>
    Public Property BaseOutput As TimeProfile
        Get
            If (_blocks Is Nothing) Then Return Nothing
            Dim tp As TimeProfile = Nothing
            _blocks.TryGetValue(sBaseOutput, tp)
            Return tp
        End Get
        Set(value As TimeProfile)
            _blocks(sBaseOutput) = value
        End Set
    End Property

    ''' <summary>
    ''' Same lookup and store as BaseOutput, under the DSS hydrograph key.
    ''' </summary>
    Public Property DSSHydrographOutput As TimeProfile
        Get
            If (_blocks Is Nothing) Then Return Nothing
            Dim tp As TimeProfile = Nothing
            _blocks.TryGetValue(sDssHydrographOutput, tp)
            Return tp
        End Get
        Set(value As TimeProfile)
            _blocks(sDssHydrographOutput) = value
        End Set
    End Property

    ''' <summary>
    ''' Same lookup and store as BaseOutput, under the DSS profile key.
    ''' </summary>
    Public Property DSSProfileOutput As TimeProfile
        Get
            If (_blocks Is Nothing) Then Return Nothing
            Dim tp As TimeProfile = Nothing
            _blocks.TryGetValue(sDssProfileOutput, tp)
            Return tp
        End Get
        Set(value As TimeProfile)
            _blocks(sDssProfileOutput) = value
        End Set
    End Property

    Public Property SedimentProfiles As TimeProfile
        Get
            Return _SedimentProfiles
        End Get
        Set(value As TimeProfile)
            _SedimentProfiles = value
        End Set
    End Property

    Public Property SedimentXSProfiles As TimeProfile
        Get
            Return _SedimentXSProfiles
        End Get
        Set(value As TimeProfile)
            _SedimentXSProfiles = value
        End Set
    End Property

    ''' <summary>
    ''' Reads five TimeProfiles in the order StreamOut writes them, so changing the order or count
    ''' on either side breaks reading of existing streams. Each slot gets a new instance, so a block
    ''' that was missing when written comes back as an empty profile rather than Nothing.
    ''' </summary>
    Public Sub StreamIn(br As BinaryReader) Implements IStreamableObject.StreamIn
        Dim bp = New TimeProfile()
        bp.StreamIn(br)
        BaseOutput = bp

        bp = New TimeProfile()
        bp.StreamIn(br)
        DSSHydrographOutput = bp

        bp = New TimeProfile()
        bp.StreamIn(br)
        DSSProfileOutput = bp

        bp = New TimeProfile()
        bp.StreamIn(br)
        SedimentProfiles = bp

        bp = New TimeProfile()
        bp.StreamIn(br)
        SedimentXSProfiles = bp
    End Sub

    Public Sub StreamOut(bw As BinaryWriter) Implements IStreamableObject.StreamOut
        'Warning, when we added DSSHydrograph and DSSProfile the stream
        'got mixed up.  so, they both just got assigned base output prior.
        'to avoid breaking this, I'll try to check for null and write 
        ' an empty profile to attempt to backfill the stream.
        Dim blankBaseProfile = New TimeProfile()

        ' One blank instance is reused for every missing slot, so the stream always carries
        ' exactly five entries.
        Dim tempBaseOutput = BaseOutput
        If (tempBaseOutput IsNot Nothing) Then
            tempBaseOutput.StreamOut(bw)
        Else
            blankBaseProfile.StreamOut(bw)
        End If

        tempBaseOutput = DSSHydrographOutput
        If (tempBaseOutput IsNot Nothing) Then
            tempBaseOutput.StreamOut(bw)
        Else
            blankBaseProfile.StreamOut(bw)
        End If

        tempBaseOutput = DSSProfileOutput
        If (tempBaseOutput IsNot Nothing) Then
            tempBaseOutput.StreamOut(bw)
        Else
            blankBaseProfile.StreamOut(bw)
        End If

        tempBaseOutput = SedimentProfiles
        If (tempBaseOutput IsNot Nothing) Then
            tempBaseOutput.StreamOut(bw)
        Else
            blankBaseProfile.StreamOut(bw)
        End If

        tempBaseOutput = SedimentXSProfiles
        If (tempBaseOutput IsNot Nothing) Then
            tempBaseOutput.StreamOut(bw)
        Else
            blankBaseProfile.StreamOut(bw)
        End If

    End Sub

    ''' <summary>
    ''' Reads every block under the output-blocks group into the dictionary, then the two sediment
    ''' series from their own groups. A missing base block raises BadFileException, which
    ''' TryParseResultFile turns into its error message.
    ''' </summary>
    Public Shared Function ParseUnsteady(hr As H5Reader) As OutputBlockCollection

        Dim blocksPath = "Results/Unsteady/Output/Output Blocks"
        Dim output As Dictionary(Of String, TimeProfile) = TimeProfile.ReadAllUnsteady(hr, blocksPath)

        'We need to read from a different location to gather our sediment values.
        ' "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series"

        Dim unsteadyBlock = New OutputBlockCollection() With {
            ._blocks = output
        }
        unsteadyBlock.SedimentProfiles = TimeProfile.ReadUnsteadyTimeProfile(hr, "Results/Unsteady/Output/Output Blocks/Sediment/Sediment Time Series", "Sediment")
        unsteadyBlock.SedimentXSProfiles = TimeProfile.ReadUnsteadyTimeProfile(hr, "Results/Unsteady/Output/Output Blocks/Sediment SE/Sediment Time Series", "Sediment SE")

        If (unsteadyBlock.BaseOutput Is Nothing) Then Throw New Layer.BadFileException("Malformed Unsteady Results dataset.")

        Return unsteadyBlock
    End Function

    Public Shared Function ParseQuasiUnsteady(hr As H5Reader) As OutputBlockCollection
        'So for Sediment type we read a series of time series group for each date.
        ' Results/Sediment/Output Blocks/Sediment/Sediment Time Series  # this is our sediment xs output
        ' Results/Sediment/Output Blocks/Sediment SE/Sediment Time Series  # this is our output cross section profiles
        Dim quasiUnsteadyBlock = New OutputBlockCollection()
        quasiUnsteadyBlock.BaseOutput = TimeProfile.ReadUnsteadyTimeProfile(hr, "Results/Sediment/Output Blocks/Sediment/Sediment Time Series", "Sediment")
        ' BaseOutput and SedimentProfiles refer to the same object here, and the DSS blocks stay
        ' unset, so their getters return Nothing.
        quasiUnsteadyBlock.SedimentProfiles = quasiUnsteadyBlock.BaseOutput
        quasiUnsteadyBlock.SedimentXSProfiles = TimeProfile.ReadUnsteadyTimeProfile(hr, "Results/Sediment/Output Blocks/Sediment SE/Sediment Time Series", "Sediment SE")

        Return quasiUnsteadyBlock
    End Function

    Public Shared Function ParseSteady(hr As H5Reader) As OutputBlockCollection
        Dim steadyBlock = New OutputBlockCollection() With {
            ._blocks = New Dictionary(Of String, TimeProfile)
        }
        ' Only the base block is filled; the DSS and sediment properties return Nothing.
        steadyBlock.Blocks(sBaseOutput) = TimeProfile.ReadSteady(hr, "Results/Steady/Output/Output Blocks/Base Output/Steady Profiles")
        Return steadyBlock
    End Function

    ''' <summary>
    ''' Uncertainty results fill only the base block, one profile per run.
    ''' </summary>
    Public Shared Function ParseUncertaintyAnalysis(hr As H5Reader) As OutputBlockCollection
        Dim block = New OutputBlockCollection() With {
            ._blocks = New Dictionary(Of String, TimeProfile)
        }
        block.Blocks(sBaseOutput) = TimeProfile.ReadUncertainty(hr, RASResults.sUncertaintyAnalysisXSWaterSurface)
        Return block
    End Function

    ''' <summary>
    ''' Groups are checked in this order, so a file holding both unsteady and steady results is read
    ''' as unsteady. On failure it returns Nothing with errMessage set; on success errMessage is
    ''' left as passed in.
    ''' </summary>
    Public Shared Function TryParseResultFile(hr As H5Reader, ByRef errMessage As String) As OutputBlockCollection
        Try
            If (hr.ExistsAsGroup("Results/Unsteady")) Then
                Return ParseUnsteady(hr)
            ElseIf (hr.ExistsAsGroup("Results/Sediment")) Then
                Return ParseQuasiUnsteady(hr)
            ElseIf (hr.ExistsAsGroup("Results/Steady")) Then
                Return ParseSteady(hr)
            ElseIf (hr.ExistsAsGroup("Results/Uncertainty Analysis")) Then
                Return ParseUncertaintyAnalysis(hr)
            Else
                errMessage = "No known results types found."
                Return Nothing
            End If
        Catch ex As Exception
            errMessage = ex.Message
            Return Nothing
        End Try
    End Function
End Class
