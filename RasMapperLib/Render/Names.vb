' Stores dataset names, with their rows, for 1D cross sections, storage areas and 2D meshes as
' max, min and per-profile values. The Get methods choose by pfIndex: Integer.MaxValue selects
' max, Integer.MinValue selects min, and any other value selects the profile dataset with that
' index as its row. Validate removes names the file lacks, so callers should test for Nothing or
' an empty list before reading.
Namespace Render
	''' <summary>
	''' A storage class for dataset names and rows
	''' </summary>
	Public Class Names
		Public Max1D As String
		Public Max1DRow As Integer
		Public MaxSA As String
		Public MaxSARow As Integer
		Public Max2D As List(Of String)
		Public Max2DRow As Integer
		Public Min1D As String
		Public Min1DRow As Integer
		Public MinSA As String
		Public MinSARow As Integer
		Public Min2D As List(Of String)
		Public Min2DRow As Integer
		Public Profile1D As String
		Public ProfileSA As String
		Public Profile2D As List(Of String)

		Public Sub Get1D(pfIndex As Integer, ByRef dataset As String, Optional ByRef row As Integer = 0)
			If pfIndex = Integer.MaxValue Then 'Max is being called for
				dataset = Max1D : row = Max1DRow
			ElseIf pfIndex = Integer.MinValue Then
				dataset = Min1D : row = Min1DRow
			Else
				' The profile index itself is the row, so pfIndex 3 reads row 3.
				dataset = Profile1D : row = pfIndex
			End If
		End Sub

		Public Sub GetSA(pfIndex As Integer, ByRef dataset As String, ByRef row As Integer)
			If pfIndex = Integer.MaxValue Then 'Max is being called for
				dataset = MaxSA : row = MaxSARow
			ElseIf pfIndex = Integer.MinValue Then
				dataset = MinSA : row = MinSARow
			Else
				dataset = ProfileSA : row = pfIndex
			End If
		End Sub

		Public Sub Get2D(pfIndex As Integer, ByRef datasets As List(Of String), ByRef row As Integer)
			If pfIndex = Integer.MaxValue Then 'Max is being called for
				datasets = Max2D : row = Max2DRow
			ElseIf pfIndex = Integer.MinValue Then
				datasets = Min2D : row = Min2DRow
			Else
				datasets = Profile2D : row = pfIndex
			End If
		End Sub

		Public Sub Validate(filename As String)
			If IO.File.Exists(filename) Then

				Using h5 As New H5Assist.VB.H5Reader(filename)
					ValidateInternal(h5, Max1D)
					ValidateInternal(h5, MaxSA)
					ValidateInternal(h5, Max2D)

					ValidateInternal(h5, Min1D)
					ValidateInternal(h5, MinSA)
					ValidateInternal(h5, Min2D)

					ValidateInternal(h5, Profile1D)
					ValidateInternal(h5, ProfileSA)
					ValidateInternal(h5, Profile2D)
				End Using
			Else
				' A missing file clears every name but leaves the row fields unchanged.
				Max1D = Nothing
				MaxSA = Nothing
				Max2D = Nothing
				Min1D = Nothing
				MinSA = Nothing
				Min2D = Nothing
				Profile1D = Nothing
				ProfileSA = Nothing
				Profile2D = Nothing
			End If
		End Sub

		Private Shared Sub ValidateInternal(h5r As H5Assist.VB.H5Reader, ByRef dset As String)
			If dset IsNot Nothing AndAlso Not h5r.ExistsAsDataset(dset) Then dset = Nothing
		End Sub

		''' <summary>
		''' A single missing mesh dataset clears the whole list, so 2D data is either complete or
		''' skipped, and list positions always line up with mesh indexes.
		''' </summary>
		Private Shared Sub ValidateInternal(h5r As H5Assist.VB.H5Reader, ByRef dsets As List(Of String))
			If dsets IsNot Nothing Then
				Dim clear As Boolean = False
				For Each ds In dsets
					If Not h5r.ExistsAsDataset(ds) Then
						clear = True : Exit For
					End If
				Next
				If clear Then dsets.Clear()
			End If
		End Sub

	End Class

End Namespace
