' Builds a machine code from WMI queries. localizarProcesador runs a ManagementObjectSearcher
' query and maps each character of the property read through ConvertirDigitoHex. It returns a
' 10-character code and passes the full mapped text back by reference. If the query throws, it
' falls back to a number derived from LeerPuertaEnlace, reached through Codis. All query text and
' property names come from EncodedStrings offsets.
Imports System.Management
Imports System.IO.Compression
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports Support

Namespace UtilidadesNet
Public Class VariablesInicialesNet

	Private Function LeerPuertaEnlace() As String
		Dim IPAddress As String = ""
		' Uses late binding over a COM object. The first enumerated item whose converted property
		' equals entry 9107 supplies the result, with entry 1001 removed from it; the result is
		' empty if no item matches.
		Dim objWMIService As Object = CreateObject(EncodedStrings.GetString(12620), "")

		For Each objItem As Object In CallByName(objWMIService, EncodedStrings.GetString(12673), CallType.Get)
			Dim destino As Object = GetType(Strings).InvokeMember(EncodedStrings.GetString(6518), BindingFlags.InvokeMethod Or BindingFlags.Public Or BindingFlags.Static, Nothing, Nothing, New Object() {CallByName(objItem, EncodedStrings.GetString(12686), CallType.Get)})
			If destino = EncodedStrings.GetString(9107) Then
				IPAddress = Replace(CStr(CallByName(objItem, EncodedStrings.GetString(12709), CallType.Get)), EncodedStrings.GetString(1001), "")
				Exit For
			End If
		Next

		Return IPAddress
	End Function

	Public Function Codis() As String
		Return LeerPuertaEnlace()
	End Function

	Public Function localizarProcesador(ByRef ValorAzure As String) As String
		Return CalcularCodigoProcesador(ValorAzure)
	End Function

	Private Function CalcularCodigoProcesador(ByRef ValorAzure As String) As String
		ValorAzure = ""
		Dim hex_num As String = ""
		Try
			Dim ser_no As String = String.Empty

			Dim cpu_query As New SelectQuery(EncodedStrings.GetString(12734))
			Dim cpu_searcher As New ManagementObjectSearcher(cpu_query)
			' Keeps the value from the last object returned; the value stays empty if there are
			' none.
			For Each cpu_acthing As ManagementObject In cpu_searcher.Get()
				ser_no = cpu_acthing(EncodedStrings.GetString(12765)).ToString()
			Next
			ValorAzure = ConvertirHex(ser_no)
			hex_num = ConvertirHexCorto(ser_no)
		Catch ex As Exception
			' Val reads the leading number of the gateway text and adds 1111; for example, empty
			' text gives 0 and then "1111".
			hex_num = Val(Codis()) + 1111
			ValorAzure = hex_num
		End Try
		' Pads with entry 2978 until the length is at least 10, or keeps only the first 10
		' characters.
		If hex_num.Length < 10 Then
			While hex_num.Length < 10
				hex_num &= EncodedStrings.GetString(2978)
			End While
		ElseIf hex_num.Length > 10 Then
			hex_num = Mid(hex_num, 1, 10)
		End If
		Return hex_num
	End Function

	'Sirve para hcpu, de lo contrario tiene que ser left
	Private Function ConvertirHexCorto(ByVal hexa As String) As String
		Dim i As Integer
		Dim hex_rev As String = ""
		For i = 0 To Len(hexa) - 1
			' Walks from the last character back and prepends each result, so the order is kept;
			' this variant then keeps only the last 10 characters.
			hex_rev = ConvertirDigitoHex(Mid(hexa, Len(hexa) - i, 1)) & hex_rev
		Next
		Return Right(hex_rev, 10)
	End Function

	Private Function ConvertirHex(ByVal hexa As String) As String
		Dim i As Integer
		Dim hex_rev As String = ""
		For i = 0 To Len(hexa) - 1
			hex_rev = ConvertirDigitoHex(Mid(hexa, Len(hexa) - i, 1)) & hex_rev
		Next
		Return hex_rev
	End Function

	Private Function ConvertirDigitoHex(ByVal digito As String) As String
		Dim retval As Object
		Dim valor As String
		valor = digito
		' Listed entries map to 10–15, the digits 1–9 pass through, entry 2978 maps to empty, and
		' anything else, including "0", maps to 0. The Object result is returned as text.
		If valor = EncodedStrings.GetString(9101) Then
			retval = 10
		ElseIf valor = EncodedStrings.GetString(9104) Then
			retval = 11
		ElseIf valor = EncodedStrings.GetString(9107) Then
			retval = 12
		ElseIf valor = EncodedStrings.GetString(9110) Then
			retval = 14
		ElseIf valor = EncodedStrings.GetString(9113) Then
			retval = 13
		ElseIf valor = EncodedStrings.GetString(9116) Then
			retval = 15
		ElseIf valor >= "1" And valor <= "9" Then
			retval = digito
		ElseIf valor = EncodedStrings.GetString(2978) Then
			retval = ""
		Else
			retval = 0
		End If
		Return retval
	End Function

End Class
End Namespace
