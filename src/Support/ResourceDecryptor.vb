' Decodes a resource stream that may be DES-encrypted, Deflate-compressed, or both, as set by a
' flag byte. DecodeResource calls DecodeStream under a shared lock and calls it again without the
' lock if a HostProtectionException is thrown. DecodeStream decrypts into one static buffer and
' then inflates from it into a second static buffer. It returns a copy of the buffer filled last,
' or the raw remaining bytes when neither flag is set.
Imports System.Reflection
Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography

Namespace Support
Friend Class ResourceDecryptor
	Private Shared ReadOnly _lock As Object
	Private Shared ReadOnly _decryptCapacity As Integer
	Private Shared ReadOnly _inflateCapacity As Integer
	Private Shared ReadOnly _decryptBuffer As MemoryStream
	Private Shared ReadOnly _inflateBuffer As MemoryStream

	Private Shared ReadOnly _keySeed As Byte
	Shared Sub New()
		' The capacity fields start at sentinel values that DecodeStream reads as "size the buffer
		' from the input length".
		_decryptCapacity = Integer.MaxValue
		_inflateCapacity = Integer.MinValue
		_decryptBuffer = New IO.MemoryStream(0)
		_inflateBuffer = New IO.MemoryStream(0)
		_lock = New Object
	End Sub
	''' <summary>
	''' Returns the simple assembly name: the text of FullName before the first comma, or the whole
	''' string if there is no comma.
	''' </summary>
	Private Shared Function GetAssemblyName(ByVal asm As Assembly) As String
		Dim name As String = asm.FullName
		Dim comma As Integer = name.IndexOf(","c)
		If comma >= 0 Then
			'// Remove everything after the first comma, leaving the name
			name = name.Substring(0, comma)
		End If
		Return name
	End Function

	'// Get the 8-byte public key token
	Private Shared Function GetPublicKeyToken(ByVal asm As Assembly) As Byte()
		Try
			Dim name As String = asm.FullName
			Dim pos As Integer = name.IndexOf("PublicKeyToken=")

			If pos < 0 Then
				pos = name.IndexOf("publickeytoken=")
			End If
			If pos < 0 Then
				'// No public key token in name
				Return Nothing
			End If

			' Both spellings of the marker are 15 characters long, so pos lands on the first
			' character of the token.
			pos += 15 ' "PublicKeyToken=".Length

			' A token given as "null" starts with n and yields no key.
			If name(pos) = "n"c OrElse name(pos) = "N"c Then
				'// Not a valid token
				Return Nothing
			End If
			' The 16 hex digits are parsed as one Long. On little-endian platforms GetBytes gives
			' them in reverse, so Reverse restores the textual order; for example, "00ff…" gives
			' first bytes 0x00, 0xFF.
			Dim tokenText As String = name.Substring(pos, 16)
			Dim tokenValue As Long = Long.Parse(tokenText, Globalization.NumberStyles.HexNumber)
			Dim tokenBytes As Byte() = BitConverter.GetBytes(tokenValue)
			Array.Reverse(tokenBytes)

			Return tokenBytes
		Catch
			Return Nothing
		End Try
	End Function
	Friend Shared Function DecodeResourceLocked(ByVal input As IO.Stream) As Byte()
		SyncLock (_lock)
			Return DecodeStream(97, input)
		End SyncLock
	End Function
	Friend Shared Function DecodeResource(ByVal seed As Long, ByVal input As IO.Stream) As Byte()
		Try
			Return DecodeResourceLocked(input)
		Catch ex As Security.HostProtectionException
			Return DecodeStream(97, input)
		End Try
	End Function

	Friend Shared Function DecodeStream(ByVal seed As Long, ByVal input As IO.Stream) As Byte()

		Dim source As IO.Stream = input
		Dim result As MemoryStream = Nothing
		Dim i As Int32

		' Skips three prefix bytes. The fourth byte is the flag, stored inverted: a raw 0xF5
		' becomes …0x0A, which sets bit 2 (decrypt) and bit 8 (inflate).
		For i = 1 To 4 - 1
			input.ReadByte()
		Next

		'// Read the "encoding" header
		Dim flags As UInt16 = CType(input.ReadByte(), UInt16)
		flags = Not flags

		If (flags And 2) <> 0 Then
			'// Read off the info for decrypting
			Dim des As New DESCryptoServiceProvider()
			' An 8-byte IV and an 8-byte key follow the flag byte.
			Dim iv(8 - 1) As Byte
			input.Read(iv, 0, 8)
			des.IV = iv

			Dim buffer As Byte() = New Byte(8 - 1) {}
			Dim keyRead As Int32 = input.Read(buffer, 0, 8)
			Dim allZero As Boolean = True

			For Each b As Byte In buffer
				If b <> 0 Then
					allZero = False
					Exit For
				End If
			Next

			' When the stored key bytes are all zero, the executing assembly's public key token is
			' used as the key instead.
			If allZero Then
				buffer = GetPublicKeyToken(Assembly.GetExecutingAssembly())
			End If

			des.Key = buffer

			If _decryptBuffer Is Nothing Then
				If _decryptCapacity = Integer.MaxValue Then
					_decryptBuffer.Capacity = CType(input.Length, Int32)
				Else
					_decryptBuffer.Capacity = _decryptCapacity
				End If
			End If
			' Rewinds the shared buffer so this call's output starts at offset 0.
			_decryptBuffer.Position = 0

			Dim decryptor As ICryptoTransform = des.CreateDecryptor()
			Dim inputSize As Integer = decryptor.InputBlockSize
			Dim outputSize As Integer = decryptor.OutputBlockSize
			Dim outputBlock(decryptor.OutputBlockSize - 1) As Byte
			Dim inputBlock(decryptor.InputBlockSize - 1) As Byte
			Dim position As Integer = CType(input.Position, Int32)
			Dim written As Integer

			' Whole blocks are transformed while more than one block remains, and the last one
			' goes through TransformFinalBlock to strip padding. For example, with the data
			' starting at 20 in a 60-byte stream, the loop handles 20–51 and the final block
			' handles 52–59.
			While (position + inputSize < input.Length)
				Dim bytesRead As Int32 = input.Read(inputBlock, 0, inputSize)
				written = decryptor.TransformBlock(inputBlock, 0, inputSize, outputBlock, 0)
				_decryptBuffer.Write(outputBlock, 0, written)
				position += inputSize
			End While
			Dim lastRead As Int32 = input.Read(inputBlock, 0, CType(input.Length - position, Int32))
			Dim finalBlock As Byte() = decryptor.TransformFinalBlock(inputBlock, 0, CType(input.Length - position, Int32))
			_decryptBuffer.Write(finalBlock, 0, finalBlock.Length)
			' The decrypted bytes, rewound, become the input for inflation.
			source = _decryptBuffer
			source.Position = 0
			result = _decryptBuffer
		End If

		If (flags And 8) <> 0 Then
			If _inflateBuffer Is Nothing Then
				If _inflateCapacity = Integer.MinValue Then
					_inflateBuffer.Capacity = CType(source.Length, Int32) * 2
				Else
					_inflateBuffer.Capacity = _inflateCapacity
				End If
			End If
			_inflateBuffer.Position = 0

			' The inflater reads from the decrypted buffer, or from the raw input after the header
			' when nothing was decrypted.
			Dim inflater As New DeflateStream(source, CompressionMode.Decompress)
			Dim chunkSize As Integer = 1000
			Dim chunk(chunkSize - 1) As Byte
			Dim count As Integer
			Do
				count = inflater.Read(chunk, 0, chunkSize)
				If count > 0 Then _inflateBuffer.Write(chunk, 0, count)
			Loop While count >= chunkSize
			result = _inflateBuffer
		End If

		' Returns a copy, so callers never hold the shared static buffers.
		If Not result Is Nothing Then
			Return result.ToArray()
		End If
		'// Not encoded: read off and return the rest of the stream.
		Dim rest(input.Length - input.Position - 1) As Byte
		Dim restRead As Int32 = input.Read(rest, 0, rest.Length)
		Return rest
	End Function


End Class
End Namespace
