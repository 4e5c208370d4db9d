Imports System.Globalization
Imports System.Threading

Public Class Utilidades1NetTest

    ' A key of Chr(1) adds one to every character code that Crypt encodes.
    Private Shared ReadOnly ClaveUno As New String(ChrW(1), 130)

    ''' <summary>
    ''' With no ConexionNet, this instance only suits calls that do not read the database:
    ''' ObtenerFecha, Crypt, Cifras and ObtenerEscala.
    ''' </summary>
    Private Shared Function SinBaseDatos() As Utilidades1Net
        Return New Utilidades1Net(Nothing, "123", "456", "VENTAS", IO.Path.GetTempPath())
    End Function

    <Fact>
    Public Sub ObtenerFecha_LeeAnioDiaYMesEnHexadecimal()
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The culture is fixed to es-ES for the date conversion and restored in Finally, so that
        ' other tests keep theirs.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Try
            ' Following the test name's order, "18" is year 24, "0A" is day 10 and "3" is month 3.
            Assert.Equal(New Date(2024, 3, 10), SinBaseDatos().ObtenerFecha("180A3"))
            Assert.Equal(New Date(1970, 1, 1), SinBaseDatos().ObtenerFecha("1A1E"))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Fact>
    Public Sub Crypt_SustituyeElTextoConUnicode()
        Dim utilidades = SinBaseDatos()
        Assert.Equal("uqg!op!npejgjdbep", utilidades.Crypt("tpf no modificado", ClaveUno))
        ' Any text containing "€" is swapped for "tpf no modificado" cut to the input's length
        ' before encoding. Both 17-character inputs therefore encode alike, and "€ab" keeps only
        ' "tpf".
        Assert.Equal("uqg!op!npejgjdbep", utilidades.Crypt("Precio en €uros  ", ClaveUno))
        Assert.Equal("uqg", utilidades.Crypt("€ab", ClaveUno))
        Assert.Equal("Bcd", utilidades.Crypt("Abc", ClaveUno))
    End Sub

    <Theory>
    <InlineData(1, "1514")>
    <InlineData(2, "1615")>
    <InlineData(3, "1311")>
    <InlineData(4, "1511")>
    <InlineData(0, "8;68:8<57757;")>
    Public Sub Cifras_ReduceElNumIdSegunElNivel(ByVal nivel As Integer, ByVal esperado As String)
        ' The last digit 7 multiplies each block by 3: "3613537022026", then five Crypts add 5.
        Dim utilidades = SinBaseDatos()
        utilidades.NumId = "12345678901234567"
        ' Level 0 returns the whole 13-character result, while levels 1 to 4 return four
        ' characters of it.
        Assert.Equal(esperado, utilidades.Cifras(ClaveUno, nivel))
    End Sub

    ' Digit strings stored as the code stores them: through Cifrar "c1" (Numser, C1) and "c2"
    ' (DATOS, C2), dates as ddMMyy.
    Private Const DiscoNum As String = "123"
    Private Const Proceso As String = "456"

    Private Shared Function C1(ByVal digitos As String) As String
        ' Each digit d picks the character at index d of the table, since its code minus 48 turns
        ' '0' into 0.
        Return String.Concat(digitos.Select(Function(d) "NQPADSMT2B"(AscW(d) - 48)))
    End Function

    Private Shared Function C2(ByVal digitos As String) As String
        Return String.Concat(digitos.Select(Function(d) "ZWTNMABCKL"(AscW(d) - 48)))
    End Function

    Private Shared Function Ddmmyy(ByVal fecha As Date) As String
        Return fecha.ToString("ddMMyy")
    End Function

    ''' <summary>
    ''' A fresh database whose SerieEnviar is the Crypt key, and a fresh folder for the .dat export.
    ''' </summary>
    Private Shared Function BaseLicencia(ByRef carpeta As String) As OleDbConnection
        Dim conexion = NuevaBaseDatos()
        Ejecutar(conexion, "INSERT INTO datosempresaHijo VALUES (?)", ClaveUno)
        carpeta = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(carpeta)
        Return conexion
    End Function

    Private Shared Function Crear(ByVal conexion As OleDbConnection, ByVal carpeta As String, Optional ByVal tipo As String = "VENTAS") As Utilidades1Net
        Return New Utilidades1Net(New ConexionNet(conexion), DiscoNum, Proceso, tipo, carpeta)
    End Function

    ''' <summary>
    ''' This machine's Numser row and its DATOS copy: install date in c1, start in c4, expiry in
    ''' c5, c6 and c8, the licence type as the third character of c7.
    ''' </summary>
    Private Shared Sub GrabarLicencia(ByVal conexion As OleDbConnection, ByVal tipo As Integer, ByVal inicio As Date, ByVal caducidad As Date, Optional ByVal instalacionEnDatos As Date = Nothing)
        Dim instalacion As Date = inicio.AddDays(-30)
        ' An omitted Date equals Nothing, and that is treated as "use the Numser install date".
        If instalacionEnDatos = Nothing Then instalacionEnDatos = instalacion
        ' The order follows the columns: c1 is install, c4 is start, c5 and c6 are expiry, and c7
        ' is "00" plus the type. Then come c8 as expiry, and the machine codes for c11 and ok2.
        Dim campos = {Ddmmyy(instalacion), Ddmmyy(inicio), Ddmmyy(caducidad), Ddmmyy(caducidad), "00" & tipo, Ddmmyy(caducidad), DiscoNum, Proceso}
        Ejecutar(conexion, "INSERT INTO Numser VALUES (?, ?, ?, ?, ?, ?, ?, ?)", campos.Select(Function(c) CObj(C1(c))).ToArray())
        ' Only DATOS's c1 can differ from Numser, which is the mismatch GoTo10 repairs in its
        ' second case.
        campos(0) = Ddmmyy(instalacionEnDatos)
        Ejecutar(conexion, "INSERT INTO DATOS (c1, c4, c5, c6, c7, c8, c11, ok2) VALUES (?, ?, ?, ?, ?, ?, ?, ?)", campos.Select(Function(c) CObj(C2(c))).ToArray())
    End Sub

    <Fact>
    Public Sub SinLicencia_TipoCeroYFechasDeHoy()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        Dim utilidades = Crear(conexion, carpeta)
        Assert.Equal(0, utilidades.ObtenerTipoLic())
        Assert.False(utilidades.LicCompleta())
        Assert.Equal(Date.Today, utilidades.obtenerF_Instalacion().Date)
        Assert.Equal(Date.Today, utilidades.ObtenerFechaInicioLicencia().Date)
        Assert.Equal(Date.Today, utilidades.ObtenerFechaCaducidad().Date)
        ' With no licence rows, levels 2 and 8 pass and level 5 does not.
        Assert.True(utilidades.ComprobarFechas(2))
        Assert.True(utilidades.ComprobarFechas(8))
        Assert.False(utilidades.ComprobarFechas(5))
        ' A Numser row holding only the machine codes still gives type 0.
        Ejecutar(conexion, "INSERT INTO Numser (c11, ok2) VALUES (?, ?)", C1(DiscoNum), C1(Proceso))
        Assert.Equal(0, utilidades.ObtenerTipoLic())
    End Sub

    <Fact>
    Public Sub LicenciaCaducada_LeeC4YC5YNoPasa()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        GrabarLicencia(conexion, 0, Date.Today.AddDays(-60), Date.Today.AddDays(-1))
        Dim utilidades = Crear(conexion, carpeta)
        Assert.Equal(Date.Today.AddDays(-60), utilidades.ObtenerFechaInicioLicencia())
        Assert.Equal(Date.Today.AddDays(-1), utilidades.ObtenerFechaCaducidad())
        Assert.False(utilidades.ComprobarFechas(0))
    End Sub

    <Fact>
    Public Sub GoTo10_ReparaLaLicenciaCaducadaYLaQueNoCoincide()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        GrabarLicencia(conexion, 0, Date.Today.AddDays(-60), Date.Today.AddDays(-1))
        Ejecutar(conexion, "INSERT INTO ultimos VALUES (?, ?)", C1(DiscoNum), C1(Proceso))

        ' For the expired licence, the result is today's day number, DiscoNum and the type's first
        ' three letters.
        Assert.Equal(Date.Now.Day & DiscoNum & "VEN", Crear(conexion, carpeta).GoTo10())

        ' Only the middle character of each five-character value is fixed; the pattern leaves the
        ' other four free.
        Assert.Matches("^..D..$", CStr(Leer(conexion, "SELECT c11 FROM Numser")(0)))
        Assert.Matches("^..M..$", CStr(Leer(conexion, "SELECT dt FROM DATOS")(0)))
        ' An expired licence records the reason "20". The second case, valid but with a
        ' mismatching install date, records "datos de licencia".
        Assert.Equal("20", Leer(conexion, "SELECT motivo FROM DATOS")(0))
        ' The export, named by the type's first three letters, holds the ultimos row's two values,
        ' one per line.
        Assert.Equal({C1(DiscoNum), C1(Proceso)}, IO.File.ReadAllLines(IO.Path.Combine(carpeta, "VEN.dat")))

        ' The ByRef argument gives the second case a new folder as well as a new database.
        conexion = BaseLicencia(carpeta)
        GrabarLicencia(conexion, 0, Date.Today.AddDays(-60), Date.Today.AddDays(30), Date.Today.AddDays(-1))
        Crear(conexion, carpeta).GoTo10()
        Assert.Equal("datos de licencia", Leer(conexion, "SELECT motivo FROM DATOS")(0))
    End Sub

    <Fact>
    Public Sub RegOk_GrabaLaFilaDeC1YC2SegunElSistema()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        Ejecutar(conexion, "INSERT INTO C1 (id, numcl, dni) VALUES (1, ?, ?)", C1(DiscoNum), C1(Proceso))
        Ejecutar(conexion, "INSERT INTO C2 (id, numser, SERIE) VALUES (1, ?, ?)", C2(DiscoNum), C2(Proceso))
        Dim hoy As String = Ddmmyy(Date.Today)

        ' The parts are year, day, month and system, so "24@05@03" is stored as ddMMyy "050324".
        ' System 1 writes table C1: the start date twice, today twice, the machine codes and "1".
        Crear(conexion, carpeta).RegOk("24@05@03@1", "C1", "")
        Assert.Equal(New Object() {C1("050324"), C1("050324"), C1(hoy), C1(hoy), C1(DiscoNum), C1(Proceso), "1"},
                     {"Clien", "Clienini", "Clienreg", "Clieninstal", "Clienok", "Clienok2", "Cliennm"}.Select(Function(c) Leer(conexion, "SELECT " & c & " FROM C1")(0)))
        Assert.Matches("^..Q..$", CStr(Leer(conexion, "SELECT Cliennum FROM C1")(0)))

        ' Table C2 uses the Gener columns and the C2 table. System 2 leaves Generini NULL.
        Crear(conexion, carpeta).RegOk("24@05@03@2", "C2", "")
        Assert.Equal(C2("050324"), Leer(conexion, "SELECT Gener FROM C2")(0))
        Assert.Matches("^..T..$", CStr(Leer(conexion, "SELECT Genernum FROM C2")(0)))
        Assert.IsType(Of DBNull)(Leer(conexion, "SELECT Generini FROM C2")(0))

        ' System 7 writes Genersp only when the type is VENTASSP.
        Crear(conexion, carpeta).RegOk("24@05@03@7", "C2", "")
        Assert.IsType(Of DBNull)(Leer(conexion, "SELECT Genersp FROM C2")(0))
        Crear(conexion, carpeta, "VENTASSP").RegOk("24@05@03@7", "C2", "")
        Assert.Matches("^..W..$", CStr(Leer(conexion, "SELECT Genersp FROM C2")(0)))
    End Sub

    <Fact>
    Public Sub RegOkWin_ExportaUltimosYCrearArchivoFallaSinCarpeta()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        Ejecutar(conexion, "INSERT INTO ultimos VALUES (?, ?)", C1(DiscoNum), C1(Proceso))
        Dim directorio As String = Environment.CurrentDirectory
        ' The current directory and the constructor folder both point at carpeta, so the
        ' assertions find the files wherever RegOkWin writes them.
        Environment.CurrentDirectory = carpeta
        Try
            Crear(conexion, carpeta, "BUSPLUS").RegOkWin()
            Crear(conexion, carpeta, "LIBRE").RegOkWin()
        Finally
            Environment.CurrentDirectory = directorio
        End Try
        Assert.Equal({C1(DiscoNum), C1(Proceso)}, IO.File.ReadAllLines(IO.Path.Combine(carpeta, "BUSPLUS32.dat")))
        Assert.True(IO.File.Exists(IO.Path.Combine(carpeta, "LIBRE32_11.dat")))
        ' A missing folder makes crearArchivo return False rather than throw.
        Assert.False(Crear(conexion, carpeta).crearArchivo(IO.Path.Combine(carpeta, "no", "existe.dat")))
    End Sub

    <Fact>
    Public Sub ModificarCadYRepararDatosTerminal_CambianNumIniYFecha()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        Ejecutar(conexion, "INSERT INTO C1 (id, numcl, dni) VALUES (1, ?, ?)", C1(DiscoNum), C1(Proceso))
        Dim utilidades = Crear(conexion, carpeta)

        ' ModificarCad writes the new date into Clienini as "090725".
        utilidades.ModificarCad("C1", New Date(2025, 7, 9))
        Assert.Matches("^..Q..$", CStr(Leer(conexion, "SELECT Cliennum FROM C1")(0)))
        Assert.Equal(C1("090725"), Leer(conexion, "SELECT Clienini FROM C1")(0))

        ' RepararDatosTerminal sets Clien to yesterday's date.
        utilidades.RepararDatosTerminal("C1")
        Assert.Matches("^..S..$", CStr(Leer(conexion, "SELECT Cliennum FROM C1")(0)))
        Assert.Equal(C1(Ddmmyy(Date.Today.AddDays(-1))), Leer(conexion, "SELECT Clien FROM C1")(0))
    End Sub

    <Fact>
    Public Sub GuardarMotivoEmpeceComoYNumeroActual()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        Dim utilidades = Crear(conexion, carpeta)
        Assert.False(utilidades.ObtenerEmpeceComo())
        Assert.Equal(0, utilidades.numeroActual("C1"))

        GrabarLicencia(conexion, 0, Date.Today, Date.Today)
        ' The empeceComo value joins the two machine codes, "123456".
        Ejecutar(conexion, "INSERT INTO empeceComo VALUES (1, ?)", DiscoNum & Proceso)
        ' The number is stored unencoded. numeroActual finds the row by the encoded machine codes
        ' in Cliend and Clienp.
        Ejecutar(conexion, "INSERT INTO C1 (Clien, Cliend, Clienp) VALUES ('7', ?, ?)", C1(DiscoNum), C1(Proceso))
        Ejecutar(conexion, "INSERT INTO C2 (Gener, Generd, Generp) VALUES ('9', ?, ?)", C2(DiscoNum), C2(Proceso))
        utilidades.GuardarMotivo("prueba")

        Assert.Equal("prueba", Leer(conexion, "SELECT motivo FROM DATOS")(0))
        Assert.True(utilidades.ObtenerEmpeceComo())
        Assert.Equal(7, utilidades.numeroActual("C1"))
        Assert.Equal(9, utilidades.numeroActual("C2"))
    End Sub

    Private Shared Sub Filas(ByVal conexion As OleDbConnection, ByVal tabla As String, ByVal cantidad As Integer)
        ' A recursive SQLite CTE inserts the values 1 to cantidad into the table's single column.
        Ejecutar(conexion, "WITH RECURSIVE n(i) AS (SELECT 1 UNION ALL SELECT i + 1 FROM n WHERE i < ?) INSERT INTO " & tabla & " SELECT i FROM n", cantidad)
    End Sub

    <Theory>
    <InlineData("CLIENTES", 6)>
    <InlineData("GENER", 500)>
    <InlineData("VENTAS", 5)>
    <InlineData("OTROS", 3)>
    <InlineData("ALBCOM", 3)>
    <InlineData("DEPO", 50)>
    <InlineData("PRC", 80)>
    Public Sub ComprobarLimiteItems_TipoOchoSpLlegaAlLimite(ByVal tabla As String, ByVal limite As Integer)
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        GrabarLicencia(conexion, 8, Date.Today, Date.Today)
        ' With limite - 1 rows the check is False; one more row makes it True. The type VENTAS
        ' never reaches it.
        Filas(conexion, tabla, limite - 1)
        Assert.False(Crear(conexion, carpeta, "VENTASSP").ComprobarLimiteItems(tabla))
        Filas(conexion, tabla, 1)
        Assert.True(Crear(conexion, carpeta, "VENTASSP").ComprobarLimiteItems(tabla))
        Assert.False(Crear(conexion, carpeta, "VENTAS").ComprobarLimiteItems(tabla))
    End Sub

    <Fact>
    Public Sub ComprobarLimiteItems_SoloConLicenciaTipoOcho()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        ' With licence type 0 there is no limit, even with six CLIENTES rows.
        GrabarLicencia(conexion, 0, Date.Today, Date.Today)
        Filas(conexion, "CLIENTES", 6)
        Assert.False(Crear(conexion, carpeta, "VENTASSP").ComprobarLimiteItems("CLIENTES"))
    End Sub

    <Fact>
    Public Sub ComprobarLimiteItems_CuentaLasVentasDeHoyEnF()
        Dim carpeta As String = Nothing
        Dim conexion = BaseLicencia(carpeta)
        GrabarLicencia(conexion, 8, Date.Today, Date.Today)
        Dim hoy As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss")
        ' Ten rows are dated today and ten yesterday, so only today's count for F.
        For i As Integer = 1 To 10
            Ejecutar(conexion, "INSERT INTO f VALUES (?), (?)", hoy, Date.Now.AddDays(-1).ToString("yyyy-MM-dd HH:mm:ss"))
        Next
        ' Ten sales today reach BUSPLUS's limit but not VENTASSP's. Fifteen reach VENTASSP's.
        Assert.True(Crear(conexion, carpeta, "BUSPLUS").ComprobarLimiteItems("F", #1/1/2000#))
        Assert.False(Crear(conexion, carpeta, "VENTASSP").ComprobarLimiteItems("F", #1/1/2000#))
        For i As Integer = 1 To 5
            Ejecutar(conexion, "INSERT INTO f VALUES (?)", hoy)
        Next
        Assert.True(Crear(conexion, carpeta, "VENTASSP").ComprobarLimiteItems("F", #1/1/2000#))
    End Sub

    <Fact>
    Public Sub ObtenerEscala_LeeLocalPackageDelPrimerProducto()
        Const Productos As String = "SOFTWARE\Classes\Installer\Products"
        Const Datos As String = "Software\Microsoft\Windows\CurrentVersion\Installer\UserData\S-1-5-18\Products\PRODUCTOPRUEBA"
        Dim utilidades = SinBaseDatos()
        Try
            ' With no product key the result is -1. A product without LocalPackage gives 0, and a
            ' LocalPackage of "3" gives 3.
            Assert.Equal(-1, utilidades.ObtenerEscala())
            Microsoft.Win32.Registry.LocalMachine.CreateSubKey(Productos & "\PRODUCTOPRUEBA").Close()
            Assert.Equal(0, utilidades.ObtenerEscala())
            Using clave = Microsoft.Win32.Registry.CurrentUser.CreateSubKey(Datos)
                clave.SetValue("LocalPackage", "3")
            End Using
            Assert.Equal(3, utilidades.ObtenerEscala())
        Finally
            ' Finally removes both keys even when an assertion fails, so later runs again start
            ' with no product.
            Microsoft.Win32.Registry.LocalMachine.DeleteSubKeyTree(Productos, False)
            Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree(Datos, False)
        End Try
    End Sub

End Class
