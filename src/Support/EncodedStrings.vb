' Loads a byte table once from an embedded manifest resource, decoded through ResourceDecryptor,
' and returns interned strings from it by byte offset. Each entry is a big-endian length prefix of
' variable size followed by that many bytes of UTF-16LE text.
Imports System.Reflection

Namespace Support
Friend Class EncodedStrings
	Friend Shared ReadOnly _data As Byte()

	Shared Sub New()
		If _data Is Nothing Then
			' The resource name is kept Base64-encoded and is turned into text through UTF-8
			' before the lookup.
			Dim resourceName As String = "VXRpbGlkYWRlc05ldCQ="
			Dim nameBytes As Byte() = Convert.FromBase64String(resourceName)
			resourceName = System.Text.Encoding.UTF8.GetString(nameBytes, 0, nameBytes.Length)
			Dim resource As IO.Stream = Assembly.GetExecutingAssembly().GetManifestResourceStream(resourceName)
			_data = ResourceDecryptor.DecodeResource(97, resource)
		End If
	End Sub

	Public Sub New()

	End Sub

	Friend Shared Function GetString(ByVal index As Integer) As String
		Dim length As Integer = 0
		' A prefix byte with the top bit clear is a one-byte length (0–127). A prefix starting
		' with bits 10 gives a two-byte, 14-bit length; for example, 0x81 0x02 gives (1<<8)|2 =
		' 258. Bits 11 give a four-byte, 30-bit length.
		If (_data(index) And 128) = 0 Then
			length = _data(index)
			index += 1
		ElseIf (_data(index) And 64) = 0 Then
			length = (_data(index) And Not 128) << 8
			length = length Or _data(index + 1)
			index += 2
		Else
			length = (_data(index) And Not 192) << 24
			length = length Or (CInt(_data(index + 1)) << 16)
			length = length Or (CInt(_data(index + 2)) << 8)
			length = length Or _data(index + 3)
			index += 4
		End If
		' The length counts bytes, not characters. A zero length returns the empty string without
		' reading any text.
		If length < 1 Then Return String.Empty
		Dim result As String = System.Text.Encoding.Unicode.GetString(_data, index, length)
		Return String.Intern(result)
	End Function
End Class
End Namespace
