' Computes a 32-bit FNV-1a hash over the UTF-16 code units of a string. Nothing returns the offset
' basis, the same value as an empty string.
Namespace Support
Friend NotInheritable Class Fnv1aHash
	Private Sub New()

	End Sub

	Friend Shared Function ComputeFnv1aHash(ByVal value As String) As UInt32
		Dim FNV_prime As UInt32 = 16777619
		Dim offset_basis As UInt32 = 2166136261
		Dim bValue As UInt32 = 0

		If value Is Nothing Then
			Return offset_basis
		End If


		Dim nNameLength As Integer = value.Length
		Dim hash As UInt32 = offset_basis

		For ix As Integer = 0 To nNameLength - 1

			bValue = AscW(value(ix))

			' The product is taken in 64 bits and masked, so it wraps modulo 2^32 instead of
			' overflowing UInt32.
			hash = CUInt((CULng(bValue Xor hash) * FNV_prime) And &HFFFFFFFFUL)

		Next

		Return hash
	End Function
End Class
End Namespace
