' Checks and maintains a per-machine license record kept in database tables, keyed on a disk value
' and a processor value stored under a digit-substitution cipher (Cifrar/Descifrar with two
' 10-letter alphabets). Dates are stored as encrypted ddmmyy digits, read back by restarFecha_1
' and written through convertirRestar_1. GoTo10 drives the checks: it compares the numser and
' DATOS copies, then tests the date window or usage counters for the license type, and on failure
' calls ReparacionBD, which overwrites key columns and rewrites a .dat file from the 'ultimos'
' row. RegOk and related methods write registration columns using codes built from the current
' minute and run through Crypt with a key read from datosempresaHijo. Every query shares the disk
' and processor values given to the constructor and goes through the same ConexionNet.
Imports System.IO
Imports Microsoft.Win32

Namespace UtilidadesNet

Public Class Utilidades1Net

    ''' <summary>
    ''' Ten-character alphabet used by the "C2" cipher: digit d is written as character d+1 of this
    ''' string.
    ''' </summary>
    Const CLAVE_1 = "ZWTNMABCKL"
    ''' <summary>
    ''' Ten-character alphabet used by the "C1" cipher, with the same digit-to-position rule as
    ''' CLAVE_1.
    ''' </summary>
    Const CLAVE_2 = "NQPADSMT2B"

    ''' <summary>
    ''' Connection supplied by the caller; every read and write in this class goes through it.
    ''' </summary>
    Private BD As ConexionNet

    ''' <summary>
    ''' Raw disk value; it is encrypted per table before use as a lookup key, except in the
    ''' empeceComo and TIEMPOS lookups, which use it raw.
    ''' </summary>
    Property disco_num As String = ""
    ''' <summary>
    ''' Raw processor value, encrypted alongside disco_num in the same lookups.
    ''' </summary>
    Property ProcessCode As String = ""
    Property procAzure As String = ""
    Property cod_tipo_programa As Integer = -1
    ''' <summary>
    ''' Program name: its first three characters name the .dat file, its exact value picks usage
    ''' limits, and substring tests for "SP" and "TABLET" gate some checks.
    ''' </summary>
    Property tipo_programa As String = ""
    Property EstadoAz As Integer = 0
    Property TipoLicAz As Integer
    Property AzureExpiryDate As Date

    Private numIdValor As String
    ''' <summary>
    ''' Identifier sliced by Cifras; the slices there need it to hold at least 17 characters.
    ''' </summary>
    Property NumId() As String
        Get
            Return numIdValor
        End Get
        Set(value As String)
            numIdValor = value
        End Set
    End Property

    ''' <summary>
    ''' Folder prefixed to the .dat file name in RegOkWin.
    ''' </summary>
    Private RutaApp As String

    ''' <summary>
    ''' Argument order matters: param1 is the disk value, param2 the processor code, param3 the
    ''' program name and param4 the application folder.
    ''' </summary>
    Public Sub New(ByVal _bd As ConexionNet, ByVal param1 As String, ByVal param2 As String, _
                   ByVal param3 As String, ByVal param4 As String)

        disco_num = param1
        ProcessCode = param2
        tipo_programa = param3
        BD = _bd
        RutaApp = param4

    End Sub


    Function obtenerF_Instalacion() As Date

        Dim f_instalacion As Date = Date.Now
        ' Both key values are encrypted with the C1 alphabet because numser stores them that way;
        ' raw values would match no row, and no row leaves the result at Date.Now.
        Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("Select * from Numser where c11 = '" & cifrar(disco_num, "c1") & "' And ok2 = '" & cifrar(ProcessCode, "c1") & "'")
        If datos.Read Then
            ' Column c1 holds an encrypted ddmmyy string: decrypting gives the six digits and
            ' restarFecha_1 turns them into a Date in the 2000s.
            f_instalacion = restarFecha_1(Descifrar(CStr(datos("c1")), "C1"))
        End If

        Return f_instalacion

    End Function


    Function ObtenerFechaInicioLicencia() As Date

        Dim fechainicio As Date = Date.Now
        Dim dfi As String = ""

        ' License types 0 and 1 keep their start date in c4; every other type reads c1, the
        ' installation column, so for those the start equals the installation date. No row gives
        ' type 0 and thus c4.
        Select Case CStr(ObtenerTipoLic())
            Case "0"
                dfi = "c4"
            Case "1"
                dfi = "c4"
            Case Else
                dfi = "c1"
        End Select

        Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("Select " & dfi & " from Numser where c11 = '" & cifrar(disco_num, "c1") & "' And ok2 = '" & cifrar(ProcessCode, "c1") & "'")
        If datos.Read Then
            Dim valor As String = CStr(datos(dfi))
            valor = Descifrar(valor, "C1")
            ' The Date is turned into text and back with CDate, so this round trip relies on the
            ' current culture reading its own date format.
            valor = CStr(restarFecha_1(valor))
            fechainicio = CDate(valor)
        End If

        Return fechainicio

    End Function


    Function ObtenerFechaCaducidad() As Date

        Dim fechacad As Date = Date.Now
        Dim dfc As String = ""

        ' Type 0 reads c5, type 1 c6 and type 2 c8; any other type reads c1, making expiry the
        ' same as the installation date.
        Select Case CStr(ObtenerTipoLic())
            Case "0"
                dfc = "c5"
            Case "1"
                dfc = "c6"
            Case "2"
                dfc = "c8"
            Case Else
                dfc = "c1"
        End Select


        If dfc <> "" Then

            Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("Select " & dfc & " from Numser where c11 = '" & cifrar(disco_num, "c1") & "' And ok2 = '" & cifrar(ProcessCode, "c1") & "'")
            If datos.Read Then
                ' The column must not be null here; the value goes through the same
                ' decrypt-and-parse path as the start date.
                Dim valor As String = CStr(datos(dfc))
                valor = Descifrar(valor, "C1")
                valor = CStr(restarFecha_1(valor))
                fechacad = CDate(valor)
            End If

        Else
            fechacad = ObtenerFechaInicioLicencia.AddDays(180)

        End If


        Return fechacad

    End Function


    Function ObtenerTipoLic() As Integer

        Dim tipolic As Integer = 0

        Dim sTipoLic As String = ""
        Dim disco As String = cifrar(disco_num, "c1")
        Dim procesador As String = cifrar(ProcessCode, "c1")

        Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("Select c7 from Numser where c11 = '" & disco & "' AND ok2 = '" & procesador & "'")
        ' A missing row or a null c7 leaves the string empty, so the result stays 0.
        If datos.Read Then sTipoLic = CStr(IIf(IsDBNull(datos("c7")), "", datos("c7")))

        If sTipoLic.Length > 0 Then
            ' Only the third character of c7 carries the type: it is decrypted with the C1
            ' alphabet into one digit, e.g. the fourth letter of CLAVE_2 gives 3. c7 must hold at
            ' least three characters, and a character outside the alphabet decrypts to "-1".
            tipolic = CInt(Descifrar(sTipoLic.Substring(2, 1), "c1"))
        End If

        Return tipolic

    End Function


    ''' <summary>
    ''' Reports whether an empeceComo row exists for this machine; the key is the raw disk and
    ''' processor values joined, not encrypted.
    ''' </summary>
    Function ObtenerEmpeceComo() As Boolean

        Dim existe As Boolean = False
        Dim dp As String = disco_num & ProcessCode
        Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("Select id from empeceComo where c11 = '" & dp & "'")
        If datos.Read Then existe = True
        Return existe

    End Function


    Function numeroActual(ByVal tabla As String) As Integer

        Dim num As String = "0"
        Dim tno As String = ""

        ' Table C1 uses column prefix Clien and C2 uses Gener; the selected value is the bare
        ' prefix column and the key columns add "d" and "p". Any other table name leaves the
        ' prefix empty.
        Select Case UCase(tabla)
            Case "C1"
                tno = "Clien"
            Case "C2"
                tno = "Gener"
        End Select

        ' The table name also serves as the cipher name, so C1 keys are encrypted with CLAVE_2 and
        ' C2 keys with CLAVE_1.
        Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("Select " & tno & " From " & tabla & " where " & tno & "d = '" & cifrar(disco_num, tabla) & "' AND " & tno & "p = '" & cifrar(ProcessCode, tabla) & "'")
        If datos.Read Then num = CStr(datos(0))

        ' Val reads the leading number of the text and gives 0 for non-numeric text, so the result
        ' is 0 when no row matches.
        Return CInt(Val(num))

    End Function


    ''' <summary>
    ''' Formats a Date as six digits ddmmyy, padding day and month to two digits and keeping the
    ''' last two year digits; restarFecha_1 reads this form back.
    ''' </summary>
    Private Function convertirRestar_1(ByVal cad As Date) As String

        Dim dia As String = CStr(cad.Day)
        Dim mes As String = CStr(cad.Month)
        Dim año As String = Microsoft.VisualBasic.Right(CStr(Year(cad)), 2)

        dia = CStr(IIf(Len(dia) = 1, "0" & dia, dia))
        mes = CStr(IIf(Len(mes) = 1, "0" & mes, mes))

        Return dia & mes & año

    End Function


    ''' <summary>
    ''' Parses six digits ddmmyy: the first step inserts a dash after the day, the second inserts
    ''' one after the month and prefixes the year with "20", giving dd-mm-20yy. The year therefore
    ''' always falls in 2000-2099, and an invalid day or month throws from the Date constructor.
    ''' </summary>
    Private Function restarFecha_1(ByVal cad As String) As Date

        cad = Left(cad, 2) & "-" & Right(cad, 4)
        cad = Left(cad, 5) & "-20" & Right(cad, 2)

        Dim dia As Integer = CInt(Split(cad, "-")(0))
        Dim mes As Integer = CInt(Split(cad, "-")(1))
        Dim año As Integer = CInt(Split(cad, "-")(2))

        Dim R As New Date(año, mes, dia)
        Return R

    End Function


    ''' <summary>
    ''' Substitution over digits: each character's Val plus one indexes the chosen alphabet, "C1"
    ''' using CLAVE_2 and "C2" using CLAVE_1. A non-digit has Val 0 and encrypts like "0". An empty
    ''' input or an unknown cipher name returns an empty string.
    ''' </summary>
    Private Function Cifrar(ByVal cad As String, ByVal Cifrado As String) As String

        Dim texto_cifrado As String = ""

        If Len(cad) > 0 Then

            Select Case UCase(Cifrado)
                Case "C1"
                    For i As Integer = 0 To Len(cad) - 1
                        ' Example: "07" under C1 yields the characters at positions 1 and 8 of
                        ' CLAVE_2.
                        Dim valor As Integer = CInt(Val(Mid(cad, i + 1, 1)) + 1)
                        texto_cifrado = texto_cifrado & Mid(CLAVE_2, valor, 1)
                    Next
                Case "C2"
                    For i As Integer = 0 To Len(cad) - 1
                        Dim valor As Integer = CInt(Val(Mid(cad, i + 1, 1)) + 1)
                        texto_cifrado = texto_cifrado & Mid(CLAVE_1, valor, 1)
                    Next
            End Select

        End If

        Return texto_cifrado

    End Function


    ''' <summary>
    ''' Inverse of Cifrar: each character's 1-based position in the alphabet minus one is appended
    ''' as a digit, so a character missing from the alphabet gives "-1". The cipher name is matched
    ''' case-insensitively, so "c1" and "C1" pick the same alphabet.
    ''' </summary>
    Private Function Descifrar(ByVal cad As String, ByVal Cifrado As String) As String

        Dim texto_cifrado As String = ""

        If Len(cad) > 0 Then

            Select Case UCase(Cifrado)
                Case "C1"
                    For i As Integer = 0 To Len(cad) - 1
                        Dim o As String = Mid(cad, i + 1, 1)
                        texto_cifrado = texto_cifrado & CStr(InStr(1, CLAVE_2, o) - 1)
                    Next
                Case "C2"
                    For i As Integer = 0 To Len(cad) - 1
                        Dim o As String = Mid(cad, i + 1, 1)
                        texto_cifrado = texto_cifrado & CStr(InStr(1, CLAVE_1, o) - 1)
                    Next
            End Select

        End If

        Return texto_cifrado

    End Function


    Private Function primario(ByVal cad As Object) As Date

        Dim text As String = "01-01-1970"

        ' Only a five-character value is decoded; any other length parses the default text.
        ' Characters 3-4 are the day in hex, character 5 the month and characters 1-2 the year
        ' suffix, e.g. "0A0F3" gives day 15, month 3 and suffix 10.
        If Len(cad) = 5 Then
            text = ultimo(Mid(CStr(cad), 3, 1) & Mid(CStr(cad), 4, 1))
            text = text & "-" & ultimo(Mid(CStr(cad), 5, 1))
            Dim Mes As String = ultimo(Mid(CStr(cad), 1, 1) & Mid(CStr(cad), 2, 1))

            ' A one-digit year value is padded so that "20" is always followed by two digits.
            If Len(Mes) < 2 Then
                Mes = "0" & Mes
            End If
            text = text & "-20" & Mes
        End If

        ' CDate parses the day-month-year text according to the current culture.
        Return CDate(text)

    End Function


    ''' <summary>
    ''' Public entry point for the five-character hex date decoding in primario.
    ''' </summary>
    Function ObtenerFecha(ByVal cadena As Object) As Date
        Return primario(cadena)
    End Function


    ''' <summary>
    ''' Converts hex to decimal from the last two characters only: the last counts as units and the
    ''' one before it as sixteens, e.g. "1F" gives 15 + 1*16 = 31. Characters further left are read
    ''' into pos3-pos8 but do not reach the result. The trimmed input must hold at least one
    ''' character; a single character leaves pos2 at "0".
    ''' </summary>
    Private Function ultimo(ByVal cad As String) As String

        Dim pos1 As String = CStr(0)
        Dim pos2 As String = CStr(0)
        Dim pos3 As String = CStr(0)
        Dim pos4 As String = CStr(0)
        Dim pos5 As String = CStr(0)
        Dim pos6 As String = CStr(0)
        Dim pos7 As String = CStr(0)
        Dim pos8 As String = CStr(0)

        Dim texto As Object = UCase(Trim(cad))

        Dim contador As Integer = Len(texto)
        pos1 = Mid(CStr(texto), contador, 1)
        contador = contador - 1

        ' Each step moves one character to the left and stops once the start of the text is
        ' reached.
        If contador = 0 Then
        Else

            pos2 = Mid(CStr(texto), contador, 1)
            contador = contador - 1
            If contador <> 0 Then

                pos3 = Mid(CStr(texto), contador, 1)
                contador = contador - 1
                If contador <> 0 Then

                    pos4 = Mid(CStr(texto), contador, 1)
                    contador = contador - 1
                    If contador <> 0 Then

                        pos5 = Mid(CStr(texto), contador, 1)
                        contador = contador - 1
                        If contador <> 0 Then

                            pos6 = Mid(CStr(texto), contador, 1)
                            contador = contador - 1
                            If contador <> 0 Then

                                pos7 = Mid(CStr(texto), contador, 1)
                                contador = contador - 1
                                If contador <> 0 Then

                                    pos8 = Mid(CStr(texto), contador, 1)

                                End If
                            End If
                        End If
                    End If
                End If
            End If

        End If


        pos1 = venom(pos1)
        pos2 = venom(pos2)
        pos3 = venom(pos3)
        pos4 = venom(pos4)

        pos5 = venom(pos5)
        pos6 = venom(pos6)
        pos7 = venom(pos7)
        pos8 = venom(pos8)

        Return CStr(CDbl(pos1) + CDbl(pos2) * 16)

    End Function


    ''' <summary>
    ''' Maps one uppercase hex digit to its value as text: A-F give 10-15, 1-9 and 0 pass through,
    ''' and anything else becomes 0. ultimo uppercases first, so lowercase letters are handled too.
    ''' </summary>
    Private Function venom(ByVal pos As String) As String

        Dim tr As Object
        Select Case pos
            Case "A"
                tr = 10
            Case "B"
                tr = 11
            Case "C"
                tr = 12
            Case "E"
                tr = 14
            Case "D"
                tr = 13
            Case "F"
                tr = 15
            Case 1 To 9
                tr = pos
            Case "0"
                tr = "0"
            Case Else
                tr = 0
        End Select

        Return CStr(tr)

    End Function


    ''' <summary>
    ''' True as soon as any character has a code above 255, i.e. outside the single-byte range.
    ''' </summary>
    Function ContainsUnicode(ByVal inputstr As String) As Boolean

        Dim ss As Char() = inputstr.ToCharArray()
        For n As Integer = 0 To ss.Length - 1
            If ss(n) > ChrW(255) Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' Adds each input character's code to a key character's code, wrapping sums above 255 by
    ''' subtracting 255. The key position starts at 3^4 = 81 and moves forward; once it passes
    ''' 2^(Factor+1), Factor steps through the cycle 4, 1, 0, 6, 3, 5, 2 and the position restarts
    ''' at 2^Factor. Trace: character 1 uses key position 81, characters 2-4 positions 2-4,
    ''' characters 5-6 positions 1-2, then positions 64-128, so the key has to reach position 81 at
    ''' least.
    ''' </summary>
    Function Crypt(ByVal Inpu As String, ByVal CKey As String) As String

        Dim PhrAs As String = ""
        Dim Factor As Integer = 4
        Dim TempN As Double = 3 ^ Factor
        Dim int_Renamed As Integer = Len(Inpu)

        For i As Integer = 1 To int_Renamed
            ' An input with any character above 255 is replaced by a fixed phrase before its first
            ' character is used; the loop count still comes from the original length.
            If ContainsUnicode(Inpu) Then
                Inpu = "tpf no modificado"
            End If

            Dim X1 As Double = Asc(Mid(Inpu, i, 1)) + Asc(Mid(CKey, CInt(TempN), 1))
            If X1 < 0 Then X1 = 0
            ' Two codes sum to at most 510, so one subtraction keeps the result within 0-255.
            If X1 > 255 Then X1 = X1 - 255
            PhrAs = PhrAs & Chr(CInt(X1))
            TempN = TempN + 1
            If TempN > 2 ^ (Factor + 1) Then
                If Factor = 6 Then
                    Factor = 3
                ElseIf Factor = 3 Then
                    Factor = 5
                ElseIf Factor = 5 Then
                    Factor = 2
                ElseIf Factor = 2 Then
                    Factor = 4
                ElseIf Factor = 4 Then
                    Factor = 1
                ElseIf Factor = 1 Then
                    Factor = 0
                ElseIf Factor = 0 Then
                    Factor = 6
                End If
                TempN = 2 ^ Factor
            End If
        Next

        Return PhrAs

    End Function


    Function Cifras(ByVal rec_aux As String, ByVal nivel As Integer) As String

        Dim cad As String

        ' auxiliar is the 10 characters that end three characters before the end of NumId.
        Dim auxiliar As String = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(NumId, 13), 10)
        ' auxiliar2 is NumId without its last 15 characters and without its first two; below 17
        ' characters Left or Right would get a negative length.
        Dim auxiliar2 As String = Microsoft.VisualBasic.Right(Microsoft.VisualBasic.Left(NumId, Microsoft.VisualBasic.Len(NumId) - 15), Microsoft.VisualBasic.Len(Microsoft.VisualBasic.Left(NumId, Microsoft.VisualBasic.Len(NumId) - 15)) - 2)
        ' Four 4-character groups: cifra1 = first two of NumId + first two of auxiliar2; cifra2 =
        ' the characters 14th and 13th from the end + last two of auxiliar2; cifra3 = last four of
        ' auxiliar; cifra4 = last two of NumId + first two of auxiliar.
        Dim cifra1 As String = Microsoft.VisualBasic.Left(NumId, 2) & Microsoft.VisualBasic.Left(auxiliar2, 2)
        Dim cifra2 As String = Microsoft.VisualBasic.Left(Microsoft.VisualBasic.Right(NumId, 14), 2) & Microsoft.VisualBasic.Right(auxiliar2, 2)
        Dim cifra3 As String = Microsoft.VisualBasic.Right(auxiliar, 4)
        Dim cifra4 As String = Microsoft.VisualBasic.Right(NumId, 2) & Microsoft.VisualBasic.Left(auxiliar, 2)

        cad = cifra1 & cifra2 & cifra3 & cifra4


        ' The last digit of NumId picks a multiplier for every group: 1-5 give 5-9 and 6-8 give
        ' 2-4, while 0, 9 or a non-digit keep the groups as they are. Each product keeps only its
        ' first four characters, e.g. 2500 * 5 = 12500 becomes "1250" and 1234 * 5 = 6170 stays
        ' "6170"; a product under 1000 yields a shorter group.
        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 1 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 5), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 5), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 5), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 5), 4)

        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 2 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 6), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 6), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 6), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 6), 4)

        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 3 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 7), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 7), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 7), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 7), 4)

        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 4 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 8), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 8), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 8), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 8), 4)

        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 5 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 9), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 9), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 9), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 9), 4)

        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 6 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 2), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 2), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 2), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 2), 4)

        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 7 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 3), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 3), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 3), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 3), 4)

        If Microsoft.VisualBasic.Val(Microsoft.VisualBasic.Right(NumId, 1)) = 8 Then cad = Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra1) * 4), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra2) * 4), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra3) * 4), 4) & _
        Microsoft.VisualBasic.Left(CStr(Microsoft.VisualBasic.Val(cifra4) * 4), 4)


        Dim Frase1 As String = ""
        Frase1 = rec_aux

        Dim SerieEnviar As String = Nothing

        ' The key is applied five times in a row; an empty rec_aux leaves SerieEnviar as Nothing.
        If Frase1 <> "" Then

            SerieEnviar = Crypt(Crypt(Crypt(Crypt(Crypt(cad, Frase1), Frase1), Frase1), Frase1), Frase1)

        End If

        ' Each level reads four characters of the encrypted text, joins the character codes of two
        ' pairs as decimal text, adds the two numbers and keeps the last four digits. Level 1 with
        ' codes 65, 66, 67, 68 at positions 1, 3, 5, 7: "6566" + "6768" = 13334, giving "3334".
        ' Level 4 reads position 12, so the text must be that long.
        Select Case nivel
            Case 1
                SerieEnviar = CStr(Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Left(SerieEnviar, 1))) + CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 3, 1)))) + Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 5, 1))) + CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 7, 1)))))
                SerieEnviar = Microsoft.VisualBasic.Right(SerieEnviar, 4)
            Case 2
                SerieEnviar = CStr(Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Right(SerieEnviar, 1))) + CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 2, 1)))) + Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 4, 1))) + CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 6, 1)))))
                SerieEnviar = Microsoft.VisualBasic.Right(SerieEnviar, 4)
            Case 3
                SerieEnviar = CStr(Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 8, 1))) + CStr(Asc(Microsoft.VisualBasic.Left(SerieEnviar, 1)))) + Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Right(SerieEnviar, 1))) + CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 9, 1)))))
                SerieEnviar = Microsoft.VisualBasic.Right(SerieEnviar, 4)
            Case 4
                SerieEnviar = CStr(Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Right(SerieEnviar, 1))) + CStr(Asc(Microsoft.VisualBasic.Left(SerieEnviar, 1)))) + Microsoft.VisualBasic.Val(CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 10, 1))) + CStr(Asc(Microsoft.VisualBasic.Mid(SerieEnviar, 12, 1)))))
                SerieEnviar = Microsoft.VisualBasic.Right(SerieEnviar, 4)
        End Select

        ' Results shorter than four digits are left-padded with zeros, e.g. "42" becomes "0042";
        ' any other nivel returns the encrypted text unchanged.
        If Microsoft.VisualBasic.Len(SerieEnviar) = 1 Then
            SerieEnviar = "000" & SerieEnviar
        ElseIf Microsoft.VisualBasic.Len(SerieEnviar) = 2 Then
            SerieEnviar = "00" & SerieEnviar
        ElseIf Microsoft.VisualBasic.Len(SerieEnviar) = 3 Then
            SerieEnviar = "0" & SerieEnviar
        End If

        Return SerieEnviar

    End Function

    ''' <summary>
    ''' Rewrites the .dat file with the first 'ultimos' row for this machine, one field per line in
    ''' column order. On Error Resume Next passes over any failure along the way, such as a program
    ''' name shorter than three characters or a file error.
    ''' </summary>
    Sub RegOkWin()
        On Error Resume Next
        Dim nombredat As String = RutaApp & "\" & tipo_programa.Substring(0, 3) & ".dat"

        ' These two program names get fixed file names with no folder, so they resolve against the
        ' current working directory instead of RutaApp.
        If tipo_programa = "BUSPLUS" Then
            nombredat = tipo_programa & "32.dat"
        ElseIf tipo_programa = "LIBRE" Then
            nombredat = tipo_programa & "32_11.dat"
        End If

        Dim discoCifrado As String = cifrar(disco_num, "c1")
        Dim procCifrado As String = cifrar(ProcessCode, "c1")

        Dim fila As Integer
        Dim tabla As DataTableReader = BD.ConsultaBD_DataTableReader("Select * from ultimos where c11 = '" & discoCifrado & "' AND ok2 = '" & procCifrado & "'")
        ' The old file is deleted and an empty one created only when a row exists; without a row
        ' the existing file is left as it is.
        If tabla.Read Then
            If File.Exists(nombredat) Then
                File.Delete(nombredat)
            End If
            crearArchivo(nombredat)
            Dim sw As New IO.StreamWriter(nombredat)
            For fila = 0 To tabla.FieldCount - 1
                ' Each field is written through its ToString, so a null field writes an empty
                ' line.
                sw.WriteLine(tabla(fila))
                sw.Flush()
            Next
            sw.Close()
        End If
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Creates or truncates the file and closes it at once; returns False instead of throwing when
    ''' creation fails.
    ''' </summary>
    Function crearArchivo(ByVal nombre As String) As Boolean
        Dim creado As Boolean = True
        Try
            Dim fs As FileStream = File.Create(nombre)
            fs.Close()
            fs.Dispose()
        Catch ex As Exception
            creado = False
        End Try
        Return creado
    End Function


    Sub RegOk(ByVal cadenaR As String, ByVal tabla As String, ByVal numlic As String)

        Dim th As String = ""
        Dim tn As String = ""
        Dim tc As String = ""
        Dim d As String = ""
        Dim p As String = ""

        ' cadenaR is split on "@" as two-digit year, day, month and system code, e.g.
        ' "yy@dd@mm@1"; the fourth field picks which columns are written below.
        Dim sistema As String = Split(cadenaR, "@")(3)

        ' The year field is prefixed with "20", so it must be two digits for the year to land in
        ' the 2000s.
        Dim ffi As Date = New Date( _
                           CInt(CLng("20" & Split(cadenaR, "@")(0))), _
                           CInt(Split(cadenaR, "@")(2)), _
                           CInt(Split(cadenaR, "@")(1)))

        Dim ffi2 As Date = ffi

        ' Two codes come from the current minute: minutos is the minute padded to two digits, and
        ' segundos the first two digits of minute^4, e.g. minute 7 gives 2401 and "24", minute 1
        ' gives 1 padded to "01".
        Dim minutos As String = CStr(IIf(Date.Now.Minute.ToString.Length = 1, "0" & Date.Now.Minute.ToString, Date.Now.Minute.ToString))
        Dim segundos As String = CStr(IIf((Date.Now.Minute ^ 4).ToString.Length = 1, "0" & (Date.Now.Minute ^ 4).ToString, (Date.Now.Minute ^ 4).ToString))
        segundos = segundos.Substring(0, 2)

        Dim Frase1 As String = ""
        ' The Crypt key is the SerieEnviar column of the first datosempresaHijo row; with no row
        ' it stays empty.
        Dim tablaSP As DataTableReader = BD.ConsultaBD_DataTableReader("SELECT * from datosempresaHijo")
        If tablaSP.Read Then
            Frase1 = CStr(tablaSP("SerieEnviar"))
        End If

        ' Each code is encrypted three times and cut back to its first two characters, so both
        ' stay two characters long.
        minutos = Crypt(Crypt(Crypt(minutos, Frase1), Frase1), Frase1)
        segundos = Crypt(Crypt(Crypt(segundos, Frase1), Frase1), Frase1)
        minutos = minutos.Substring(0, 2)
        segundos = segundos.Substring(0, 2)

        ' clau wraps the encrypted system code between the two time codes: two characters, the
        ' cipher text, two characters.
        Dim clau As String = minutos & cifrar(sistema, tabla) & segundos

        ' The table name selects the column prefix (th), the key column names (tn, tc) and the
        ' cipher for every value; C1 values use CLAVE_2 and C2 values CLAVE_1.
        Select Case UCase(tabla)
            Case "C1"
                th = "Clien"
                tn = "numcl"
                tc = "dni"
                d = cifrar(disco_num, tabla)
                p = cifrar(ProcessCode, tabla)
            Case "C2"
                th = "Gener"
                tn = "numser"
                tc = "SERIE"
                d = cifrar(disco_num, tabla)
                p = cifrar(ProcessCode, tabla)
        End Select

        Dim query As String = ""
        ' The base column always gets the encrypted registration date. System code 1 adds num,
        ' ini, reg and, for SP programs, sp around code 0; code 2 adds num, reg and sp; code 7
        ' writes sp, ini, reg and num only for SP programs, with clau rebuilt around code 1. Each
        ' fragment ends with ", " and together they form the set list.
        query = query & th & " = '" & cifrar(convertirRestar_1(ffi2), tabla) & "', "
        Select Case sistema
            Case "1"
                query = query & th & "num = '" & clau & "', "
                query = query & th & "ini = '" & cifrar(convertirRestar_1(ffi2), tabla) & "', "
                query = query & th & "reg = '" & cifrar(convertirRestar_1(Date.Now), tabla) & "', "
                If tipo_programa.Contains("SP") Then query = query & th & "sp = '" & minutos & cifrar("0", tabla) & segundos & "', "

            Case "2"
                query = query & th & "num = '" & clau & "', "
                query = query & th & "reg = '" & cifrar(convertirRestar_1(Date.Now), tabla) & "', "
                If tipo_programa.Contains("SP") Then query = query & th & "sp = '" & minutos & cifrar("0", tabla) & segundos & "', "

            Case "7"
                If tipo_programa.Contains("SP") Then
                    clau = minutos & cifrar("1", tabla) & segundos
                    query = query & th & "sp = '" & minutos & cifrar("1", tabla) & segundos & "', "
                    query = query & th & "ini = '" & cifrar(convertirRestar_1(ffi2), tabla) & "', "
                    query = query & th & "reg = '" & cifrar(convertirRestar_1(Date.Now), tabla) & "', "
                    query = query & th & "num = '" & clau & "', "
                End If

        End Select


        ' When the stored installation date lies in the future, dnip receives today's date.
        If obtenerF_Instalacion() > Date.Now Then
            query = query & th & "dnip = '" & cifrar(convertirRestar_1(Date.Now), tabla) & "', "
        End If

        query = query & th & "instal = '" & cifrar(convertirRestar_1(Date.Now), tabla) & "', "
        query = query & th & "ok = '" & cifrar(disco_num, tabla) & "', "
        query = query & th & "ok2 = '" & cifrar(ProcessCode, tabla) & "', "
        ' nm is the current counter from numeroActual plus one, so each registration advances it.
        Dim nm As String = CStr(numeroActual(tabla) + 1)
        query = query & th & "nm = '" & nm & "', "

        ' The row is matched on the encrypted disk and processor values in the tn and tc columns.
        BD.Update_BD_Local(tabla, query, "id", False, _
               tn & " ='" & d & "' AND " & tc & " ='" & p & "'", False, "", "", "", -1)

    End Sub


    ''' <summary>
    ''' Stores a reason text in DATOS.motivo for this machine's row, with keys encrypted under the
    ''' C2 alphabet to match DATOS. The opening quote of the value sits in cad and the closing one
    ''' in the statement.
    ''' </summary>
    Sub GuardarMotivo(ByVal motivo As String)

        Dim cad As String = "motivo = '" & motivo
        Dim idproc = BD.GrabacionBD("UPDATE DATOS SET " & cad & "' WHERE c11 = '" & cifrar(disco_num, "c2") & "' AND [ok2] = '" & cifrar(ProcessCode, "c2") & "'")

    End Sub


    ''' <summary>
    ''' Sets num to a time code around the encrypted digit 5 and the base date column to yesterday
    ''' in ddmmyy form, for the row matched by this machine's encrypted disk and processor values.
    ''' </summary>
    Sub RepararDatosTerminal(ByVal tabla As String)

        Dim query As String = ""
        Dim th As String = ""
        Dim tn As String = ""
        Dim d As String = cifrar(disco_num, tabla)
        Dim tc As String = ""
        Dim p As String = cifrar(ProcessCode, tabla)
        Dim segundos As String

        Select Case UCase(tabla)
            Case "C1"
                th = "Clien"
                tn = "numcl"
                tc = "dni"
            Case "C2"
                th = "Gener"
                tn = "numser"
                tc = "SERIE"
        End Select

        segundos = cifrasTiempo("5", tabla)
        query = query & th & "num = '" & segundos & "', "
        query = query & th & " = '" & cifrar(convertirRestar_1(Date.Now.AddDays(-1)), tabla) & "', "
        BD.Update_BD_Local(tabla, query, "id", False, _
                          tn & " ='" & d & "' AND " & tc & " ='" & p & "'", False, "", "", "", -1)

    End Sub


    ''' <summary>
    ''' Builds the same minute-based wrapper as RegOk: two Crypt-derived characters from the minute,
    ''' Rec encrypted with the Tab cipher, and two characters from the first digits of minute^4.
    ''' Calls in different minutes wrap the same code differently, while the middle part for a given
    ''' Rec stays the same.
    ''' </summary>
    Private Function cifrasTiempo(ByVal Rec As String, ByVal Tab As String) As String


        Dim minutos As String = CStr(IIf(Date.Now.Minute.ToString.Length = 1, "0" & Date.Now.Minute.ToString, Date.Now.Minute.ToString))
        Dim segundos As String = CStr(IIf((Date.Now.Minute ^ 4).ToString.Length = 1, "0" & (Date.Now.Minute ^ 4).ToString, (Date.Now.Minute ^ 4).ToString))
        segundos = segundos.Substring(0, 2)

        Dim Frase1 As String = ""
        Dim tablaSP As DataTableReader = BD.ConsultaBD_DataTableReader("SELECT * from datosempresaHijo")
        If tablaSP.Read Then
            Frase1 = CStr(tablaSP("SerieEnviar"))
        End If

        minutos = Crypt(Crypt(Crypt(minutos, Frase1), Frase1), Frase1)
        segundos = Crypt(Crypt(Crypt(segundos, Frase1), Frase1), Frase1)
        minutos = minutos.Substring(0, 2)
        segundos = segundos.Substring(0, 2)

        Dim R As String = minutos & cifrar(Rec, Tab) & segundos

        Return R

    End Function


    ''' <summary>
    ''' Runs the license checks in order and returns today's day number, the raw disk value and the
    ''' first three characters of the program name joined. Repairs happen as side effects; the
    ''' returned text does not show whether any check failed.
    ''' </summary>
    Function GoTo10() As String

        Dim tipolic As Integer = ObtenerTipoLic()

        Dim fecha1 As String = CStr(Date.Now.Day) & disco_num & Left(tipo_programa, 3)

        ' The cross-table comparison runs first for every license type; a mismatch repairs and
        ' records the reason.
        If ComprobarIntegridadBD() = False Then
            ReparacionBD()
            GuardarMotivo("datos de licencia")
        End If

        ' tipolic is an Integer compared with string literals, which VB converts, so "0" matches
        ' type 0. Type 0 always gets the date window check, type 1 only when the program name
        ' lacks "SP".
        If tipolic = "0" Then
            If ComprobarFechas(tipolic) = False Then
                ReparacionBD()
                GuardarMotivo("20")
            End If
        Else
            If tipo_programa.Contains("SP") = False Then
                If tipolic = "1" Then
                    If ComprobarFechas(tipolic) = False Then
                        ReparacionBD()
                        GuardarMotivo("20")
                    End If
                End If
            End If
        End If

        ' Type 3 is checked by a usage counter instead of dates, and its failure repairs without
        ' recording a reason.
        If tipolic = "3" Then
            If ComprobacionExtra() = False Then
                ReparacionBD()
            End If
        End If

        Return fecha1

    End Function


    Private Function ComprobarIntegridadBD() As Boolean

        Dim licOk As Boolean = True

        Dim cmdtextC As String = "SELECT * from numser where c11 = '" & cifrar(disco_num, "c1") & "' And ok2 = '" & cifrar(ProcessCode, "c1") & "'"
        Dim cmdtextT As String = "SELECT * FROM DATOS WHERE c11 = '" & cifrar(disco_num, "c2") & "' and ok2 = '" & cifrar(ProcessCode, "c2") & "'"

        Dim fila As Integer
        Dim datosC As DataTableReader = BD.ConsultaBD_DataTableReader(cmdtextC)
        Dim datosT As DataTableReader = BD.ConsultaBD_DataTableReader(cmdtextT)

        ' Both tables need a row for this machine; either one missing counts as failure. Columns
        ' are compared by position, so numser and DATOS must keep the same column order, and DATOS
        ' needs at least as many columns as numser.
        If datosC.Read And datosT.Read Then
            fila = 0
            While fila < datosC.FieldCount And licOk
                ' Columns 3 and 11 are compared through their third character, each decrypted with
                ' its own table's alphabet, so the rest of those values may differ; values of one
                ' character or fewer are compared as stored.
                If fila = 3 Or fila = 11 Then
                    If datosC(fila).ToString.Length > 1 Then
                        If Descifrar(datosC(fila).ToString.Substring(2, 1), "C1") <> Descifrar(datosT(fila).ToString.Substring(2, 1), "C2") Then
                            licOk = False
                        End If
                    Else
                        If datosC(fila) <> datosT(fila) Then
                            licOk = False
                        End If
                    End If
                ElseIf fila = 13 Then
                    If datosC(fila) <> datosT(fila) Then
                        licOk = False
                    End If
                Else
                    ' Every other numser column must equal the DATOS value decrypted with C2 and
                    ' re-encrypted with C1, i.e. the same digits under the other alphabet. The
                    ' loop stops at the first mismatch.
                    If datosC(fila) <> cifrar(Descifrar(CStr(datosT(fila)), "c2"), "c1") Then
                        licOk = False
                    End If
                End If
                fila += 1
            End While
        Else
            licOk = False
        End If

        Return licOk

    End Function


    ''' <summary>
    ''' Overwrites numser.c11 and DATOS.dt for this machine with a time code around the encrypted
    ''' digit 4; motivoE "PROCESADOR" or "DISCO" also rewrites the processor or disk column. The
    ''' trailing comma is trimmed only when no extra column was appended. Finishes by rewriting the
    ''' .dat file through RegOkWin.
    ''' </summary>
    Private Sub ReparacionBD(Optional ByVal motivoE As String = "")

        Dim disco As String
        Dim disco1 As String

        Dim d As String = cifrasTiempo("4", "c1")
        disco1 = "c11 = '" & d & "',"
        d = cifrasTiempo("4", "c2")
        disco = "dt  = '" & d & "',"

        If motivoE <> "" Then
            Select Case UCase(motivoE)
                Case "PROCESADOR"
                    disco1 = disco1 & "ok2 = '" & cifrar(ProcessCode, "c1") & "'"
                    disco = disco & "[ok2] = '" & cifrar(ProcessCode, "c2") & "'"
                Case "DISCO"
                    disco1 = disco1 & "[c11] = '" & cifrar(disco_num, "c1") & "'"
                    disco = disco & "[dt] = '" & cifrar(disco_num, "c2") & "'"
            End Select
        End If

        If Right(disco1, 1) = "," Then disco1 = Mid(disco1, 1, Len(disco1) - 1)
        If Right(disco, 1) = "," Then disco = Mid(disco, 1, Len(disco) - 1)

        ' The WHERE clause uses the encrypted disk and processor values the row holds before this
        ' update.
        Dim idproc1 = BD.GrabacionBD("UPDATE NUMSER SET " & disco1 & " WHERE c11 = '" & _
        cifrar(disco_num, "c1") & "' AND ok2 = '" & cifrar(ProcessCode, "c1") & "'")
        Dim idproc2 = BD.GrabacionBD("UPDATE DATOS SET " & disco & " WHERE c11 = '" & _
        cifrar(disco_num, "c2") & "' AND [ok2] = '" & cifrar(ProcessCode, "c2") & "'")

        RegOkWin()

    End Sub


    ''' <summary>
    ''' Types 2 and 8 always pass and type 5 always fails; any other type passes only when today
    ''' lies between the stored start and expiry dates, both days included.
    ''' </summary>
    Function ComprobarFechas(ByVal param1 As Integer) As Boolean

        Dim CorrectoFechas As Boolean = False

        If (param1 = 2) Or (param1 = 8) Then
            CorrectoFechas = True
        ElseIf param1 = 5 Then
            CorrectoFechas = False
        Else
            Dim fechaI As Date = ObtenerFechaInicioLicencia()
            Dim fechaC As Date = ObtenerFechaCaducidad()
            If (DateDiff(DateInterval.Day, Date.Now, fechaI) <= 0 And DateDiff(DateInterval.Day, Date.Now, fechaC) >= 0) Then
                CorrectoFechas = True
            End If
        End If

        Return CorrectoFechas

    End Function


    ''' <summary>
    ''' Fails only when all three hold: at least ten months since installation, today is Monday to
    ''' Thursday, and the pasosN counter from TIEMPOS is above 220. The TIEMPOS key is the raw disk
    ''' and processor values joined; with no row the counter is 0 and the check passes.
    ''' </summary>
    Private Function ComprobacionExtra() As Boolean

        Dim micorrecto As Boolean = True

        Dim datos As DataTableReader

        Dim PasosNRapidos As Long = 0
        datos = BD.ConsultaBD_DataTableReader("Select * from TIEMPOS where c11 = '" & disco_num & ProcessCode & "'")
        If datos.Read Then
            PasosNRapidos = CLng(Val(datos("pasosN")))
        End If

        If obtenerF_Instalacion.AddMonths(10) <= Date.Now Then

            If Date.Now.DayOfWeek = DayOfWeek.Monday Or Date.Now.DayOfWeek = DayOfWeek.Tuesday Or Date.Now.DayOfWeek = DayOfWeek.Wednesday _
            Or Date.Now.DayOfWeek = DayOfWeek.Thursday Then

                If PasosNRapidos > 220 Then
                    micorrecto = False
                End If

            End If

        End If

        Return micorrecto

    End Function


    ''' <summary>
    ''' Compares usage counters against limits chosen by program name and records a reason through
    ''' GuardarMotivo on failure. An unlisted program name leaves every limit at 0, which makes the
    ''' final block fail once the installation date has passed.
    ''' </summary>
    Private Function ComprobacionItemsS() As Boolean

        Dim TotalItemsEscritorio As Integer
        Dim VentasActuales As Integer
        Dim VentasAño As Long
        Dim VentasMes As Long
        Dim ItemsNoF As Long
        Dim ItemsF As Long
        Dim AñosL As Long
        Dim AñoS As Long
        Dim ItemsFS As Long

        Dim micorrecto As Boolean = True

        Dim datos As DataTableReader

        Dim tipoP As String = UCase(tipo_programa)

        Select Case tipoP

            Case "MOVE", "BUS", "SP", "GOLF", "DELI", "CONTABLE", "ALQUILER", "FLORISTERIAPLUS"

                VentasAño = 2000
                VentasMes = 200
                ItemsNoF = 200
                ItemsF = 400
                AñosL = 180
                AñoS = VentasAño
                ItemsFS = ItemsF

            Case "VENTAS"

                VentasAño = 7000
                VentasMes = 1200
                ItemsNoF = 200
                ItemsF = 500
                AñosL = 180
                AñoS = VentasAño
                ItemsFS = ItemsF

            Case "DIETA"

                VentasAño = 2000
                VentasMes = 300
                ItemsNoF = 200
                ItemsF = 400
                AñosL = 180
                AñoS = VentasAño
                ItemsFS = ItemsF

            Case "HOTELPLUS"

                VentasAño = 7000
                VentasMes = 500
                ItemsNoF = 200
                ItemsF = 500
                AñosL = 180
                AñoS = VentasAño
                ItemsFS = ItemsF

            Case "PELUQUERIA", "VETERINARIA"

                VentasAño = 7000
                VentasMes = 400
                ItemsNoF = 200
                ItemsF = 500
                AñosL = 180
                AñoS = VentasAño
                ItemsFS = ItemsF

            Case "RESTAURANTE"

                VentasAño = 7000
                VentasMes = 400
                ItemsNoF = 400
                ItemsF = 500
                AñosL = 180
                AñoS = VentasAño
                ItemsFS = ItemsF

        End Select

        ' Each stage runs only while the earlier ones passed: yearly sales in contador, monthly
        ' sales in tiempos, the tpf count, then this machine's pasosN.
        Dim consTiempos As String = "SELECT * from contador"

        datos = BD.ConsultaBD_DataTableReader(consTiempos)
        If datos.Read Then
            VentasActuales = CInt(datos("pasos"))
            If VentasActuales > VentasAño Then
                micorrecto = False
                GuardarMotivo("ventas año")
            End If
        End If

        If micorrecto Then
            consTiempos = "SELECT * from tiempos"
            datos = BD.ConsultaBD_DataTableReader(consTiempos)
            If datos.Read Then
                ' datos("pasos") is an Object compared with a Long, so the comparison is resolved
                ' at run time.
                If datos("pasos") > VentasMes Then
                    micorrecto = False
                    GuardarMotivo("tpf no modificado")
                End If
            End If
        End If

        If micorrecto Then
            consTiempos = "SELECT * from tpf"
            datos = BD.ConsultaBD_DataTableReader(consTiempos)
            If datos.Read Then
                If datos("pasos") > ItemsNoF Then
                    micorrecto = False
                    GuardarMotivo("tpf modificado")
                End If
            End If
        End If

        If micorrecto Then

            ' This lookup matches c11 against the raw disk value but ok2 against the C2-encrypted
            ' processor code.
            datos = BD.ConsultaBD_DataTableReader("Select * from TIEMPOS where c11 = '" & disco_num & "' and ok2 = '" & cifrar(ProcessCode, "c2") & "'")
            If datos.Read Then
                TotalItemsEscritorio = CInt(Val(datos("pasosN")))
                If TotalItemsEscritorio > ItemsF Then
                    micorrecto = False
                    GuardarMotivo("acumulado tpf")
                End If
            End If

        End If

        If micorrecto Then
            ' After AñosL days from installation the limits tighten by fixed margins, e.g. VENTAS
            ' fails above 6000 sales (7000 - 1000) or 400 items (500 - 100); both tests can fire
            ' and record two reasons.
            If obtenerF_Instalacion.AddDays(AñosL) <= Date.Now Then

                If VentasActuales > AñoS - 1000 Then
                    micorrecto = False
                    GuardarMotivo("ventas año plazo")
                End If

                If TotalItemsEscritorio > ItemsFS - 100 Then
                    micorrecto = False
                    GuardarMotivo("acumulado tpf plazo")
                End If

            End If
        End If

        Return micorrecto

    End Function


    ''' <summary>
    ''' Same stages and reasons as ComprobacionItemsS, but every limit comes from the first
    ''' ITEMSCONTADOS row; with no row every limit stays 0.
    ''' </summary>
    Private Function ComprobacionItems() As Boolean
        Dim TotalItemsEscritorio As Integer
        Dim VentasActuales As Integer
        Dim micorrecto As Boolean = True
        Dim VentasAño As Long
        Dim VentasMes As Long
        Dim ItemsNoF As Long
        Dim ItemsF As Long
        Dim AñosL As Long
        Dim AñoS As Long
        Dim ItemsFS As Long

        Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("SELECT * FROM ITEMSCONTADOS")
        If datos.Read Then
            VentasAño = CLng(datos("ventasAnio"))
            VentasMes = CLng(datos("ventasMes"))
            ItemsNoF = CLng(datos("itemsNoF"))
            ItemsF = CLng(datos("itemsF"))
            AñosL = CLng(datos("diasLic"))
            AñoS = CLng(datos("ventasAnioS"))
            ItemsFS = CLng(datos("itemsFS"))
        End If

        datos = BD.ConsultaBD_DataTableReader("SELECT * from contador")
        If datos.Read Then
            ' CInt needs a numeric, non-null pasos value.
            VentasActuales = CInt(datos("pasos"))
            If VentasActuales > VentasAño Then
                micorrecto = False
                GuardarMotivo("ventas año")
            End If
        End If

        If micorrecto Then
            datos = BD.ConsultaBD_DataTableReader("SELECT * from tiempos")
            If datos.Read Then
                If datos("pasos") > VentasMes Then
                    micorrecto = False
                    GuardarMotivo("tpf no modificado")
                End If
            End If
        End If

        If micorrecto Then
            datos = BD.ConsultaBD_DataTableReader("SELECT * from tpf")
            If datos.Read Then
                If datos("pasos") > ItemsNoF Then
                    micorrecto = False
                    GuardarMotivo("tpf modificado")
                End If
            End If
        End If

        If micorrecto Then
            datos = BD.ConsultaBD_DataTableReader("Select * from TIEMPOS where c11 = '" & disco_num & "' and ok2 = '" & cifrar(ProcessCode, "c2") & "'")
            If datos.Read Then
                TotalItemsEscritorio = CInt(Val(datos("pasosN")))
                If TotalItemsEscritorio > ItemsF Then
                    micorrecto = False
                    GuardarMotivo("acumulado tpf")
                End If
            End If
        End If

        If micorrecto Then
            If obtenerF_Instalacion.AddDays(AñosL) <= Date.Now Then
                If VentasActuales > AñoS - 1000 Then
                    micorrecto = False
                    GuardarMotivo("ventas año plazo")
                End If

                If TotalItemsEscritorio > ItemsFS - 100 Then
                    micorrecto = False
                    GuardarMotivo("acumulado tpf plazo")
                End If
            End If
        End If

        Return micorrecto

    End Function


    ''' <summary>
    ''' True only when the third character of c7 decrypts to 1, the same digit ObtenerTipoLic reads;
    ''' a missing row or a null or empty c7 gives False.
    ''' </summary>
    Function LicCompleta() As Boolean

        Dim licc As Boolean = False
        Dim disco As String = cifrar(disco_num, "c1")
        Dim procesador As String = cifrar(ProcessCode, "c1")

        Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("SELECT c7 from numser where c11 = '" & disco & "' AND ok2 = '" & procesador & "'")
        If datos.Read Then
            If IsDBNull(datos(0)) = False Then
                If datos(0).ToString.Length > 0 Then
                    If Descifrar(datos(0).ToString.Substring(2, 1), "c1") = "1" Then licc = True
                End If
            End If
        End If

        Return licc

    End Function


    ''' <summary>
    ''' Applies row-count caps only to programs whose name contains "SP" or "TABLET" and whose
    ''' license type is 8; others get False. The table name, matched case-insensitively, picks the
    ''' cap, and reaching the cap counts as exceeded, e.g. CLIENTES with 6 rows reports True. An
    ''' unlisted table gives False.
    ''' </summary>
    Function ComprobarLimiteItems(ByVal tabla As String) As Boolean
        Dim LimiteSuperado As Boolean = False

        If (tipo_programa.Contains("SP") Or tipo_programa.Contains("TABLET")) And ObtenerTipoLic() = "8" Then

            ' The table name is placed straight into the statement, so it must be a plain table
            ' name.
            Dim datos As DataTableReader = BD.ConsultaBD_DataTableReader("SELECT COUNT(*) AS pasos from " & tabla)
            If datos.Read Then
                Select Case UCase(tabla)
                    Case "CLIENTES"
                        If datos("pasos") >= 6 Then
                            LimiteSuperado = True
                        End If
                    Case "GENER"
                        If tipo_programa = "LIBRE" Then
                            If datos("pasos") >= 300 Then
                                LimiteSuperado = True
                            End If
                        Else
                            If datos("pasos") >= 500 Then
                                LimiteSuperado = True
                            End If
                        End If
                    Case "VENTAS"
                        If datos("pasos") >= 5 Then
                            LimiteSuperado = True
                        End If
                    Case "OTROS"
                        If datos("pasos") >= 3 Then
                            LimiteSuperado = True
                        End If
                    Case "ALBCOM"
                        If tipo_programa = "LIBRE" Then
                            If datos("pasos") >= 4 Then
                                LimiteSuperado = True
                            End If
                        Else
                            If datos("pasos") >= 3 Then
                                LimiteSuperado = True
                            End If
                        End If
                    Case "DEPO"
                        If tipo_programa = "LIBRE" Then
                            If datos("pasos") >= 200 Then
                                LimiteSuperado = True
                            End If
                        Else
                            If datos("pasos") >= 50 Then
                                LimiteSuperado = True
                            End If
                        End If
                    Case "PRC"
                        If datos("pasos") >= 80 Then
                            LimiteSuperado = True
                        End If
                End Select

            End If
        End If

        Return LimiteSuperado

    End Function


    ''' <summary>
    ''' Daily cap on rows in table F for the same programs and license type: counts rows whose FECHA
    ''' falls on fechaventa, and a fechaventa of #1/1/2000# is replaced by today. The cap is 15,
    ''' lowered to 10 or 5 for the listed names; these comparisons are case-sensitive, so names must
    ''' match exactly.
    ''' </summary>
    Function ComprobarLimiteItems(ByVal tabla As String, ByVal fechaventa As Date) As Boolean
        Dim LimiteSuperado As Boolean = False

        If (tipo_programa.Contains("SP") Or tipo_programa.Contains("TABLET")) And ObtenerTipoLic() = "8" Then

            If tabla = "F" Then

                If fechaventa = #1/1/2000# Then
                    fechaventa = Date.Now
                End If

                ' CONVERT(date, FECHA) drops the time part on the server, so rows are matched by
                ' calendar day against the yyyy-MM-dd text.
                Dim consultatabla As DataTableReader = BD.ConsultaBD_DataTableReader("SELECT COUNT(*) AS pasos from f where '" & _
                                                                Format(fechaventa, "yyyy-MM-dd") & "' = CONVERT(date,FECHA);")

                If consultatabla.Read Then
                    Dim Limite As Integer = 15
                    If tipo_programa = "BUSPLUS" Or tipo_programa = "delcliplus" Or tipo_programa = "HOSTELPLUS" Or _
                    tipo_programa = "RESTOPLUS" Or tipo_programa = "COMPARTIRK" Or tipo_programa = "ELECTROPLUS" Or _
                    tipo_programa = "PERFUMERIAPLUS" Or tipo_programa = "controlhorario" Or tipo_programa = "MOVEPLUS" Then Limite = 10
                    If tipo_programa = "LIBRE" Or tipo_programa = "SAT" Or tipo_programa = "DEPILADORAS" Or _
                    tipo_programa = "CONT" Then Limite = 5
                    If consultatabla("pasos") >= Limite Then LimiteSuperado = True

                End If

            End If
        End If

        Return LimiteSuperado

    End Function


    ''' <summary>
    ''' Sets num to a time code around the encrypted digit 1 and writes fCad as the encrypted ddmmyy
    ''' start date (ini) for this machine's row.
    ''' </summary>
    Sub ModificarCad(ByVal tabla As String, ByVal fCad As Date)

        Dim query As String
        Dim th As String = ""
        Dim tn As String = ""
        Dim tc As String = ""
        Dim d As String = cifrar(disco_num, tabla)
        Dim p As String = cifrar(ProcessCode, tabla)
        Dim segundos As String

        Select Case UCase(tabla)
            Case "C1"
                th = "Clien"
                tn = "numcl"
                tc = "dni"
            Case "C2"
                th = "Gener"
                tn = "numser"
                tc = "SERIE"
        End Select

        segundos = cifrasTiempo("1", tabla)
        query = ""
        query = query & th & "num = '" & segundos & "', "
        query = query & th & "ini = '" & cifrar(convertirRestar_1(fCad), tabla) & "', "

        Dim idproc = BD.Update_BD_Local(tabla, query, "id", False, _
                          tn & " ='" & d & "' AND " & tc & " ='" & p & "'", False, "", "", "", -1)

    End Sub


    ''' <summary>
    ''' Takes the first subkey name under the machine-wide Installer Products key, then reads that
    ''' product's LocalPackage value from the current user's installer data and converts it with
    ''' CInt. Returns 0 when the second key or the value is absent, and -1 on any exception, such as
    ''' a missing first key, no subkeys, or a value CInt cannot convert.
    ''' </summary>
    Function ObtenerEscala() As Integer

        Dim escala As Integer = 0

        Try
            Dim ultimoProducto As String = ""
            Using key = Registry.LocalMachine.OpenSubKey("SOFTWARE\Classes\Installer\Products")
                Dim folderArray As String() = key.GetSubKeyNames
                ultimoProducto = folderArray(0)
            End Using

            If ultimoProducto.Length > 0 Then
                Using key_display = Registry.CurrentUser.OpenSubKey("Software\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\" & ultimoProducto)
                    If key_display IsNot Nothing Then
                        Dim value As Object = key_display.GetValue("LocalPackage")
                        If value IsNot Nothing Then
                            Dim valorEscala As Integer = CInt(value)
                            escala = valorEscala
                        End If
                    End If
                End Using
            End If

        Catch ex As Exception
            escala = -1
        End Try

        Return escala

    End Function

End Class

End Namespace
