''' <summary>
''' A short program that uses the library as the maker's programs do: it opens its database, adds
''' this machine's palette, two translations and one restriction, then translates, colours and
''' shows a form, and prints what the licence calls return.
''' </summary>
Module Ejemplo

    ' This machine's codes; the column they name holds its palette ID.
    Private Const Disco As String = "Ejemplo"
    Private Const Proc As String = "Maquina1"

    Sub Main(ByVal args() As String)
        ' The database file defaults to the temp folder; a first command-line argument replaces
        ' that path.
        Dim ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), "UtilidadesNetEjemplo.db")
        If args.Length > 0 Then ruta = args(0)
        ' The OleDbConnection in stubs/OleDb.vb reads only the Data Source part of this string and
        ' opens that file as SQLite.
        Dim conexion As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ruta)
        ' The connection has to be open before any statement runs, because ExecuteNonQuery does
        ' not open it.
        conexion.Open()
        Dim bd As New ConexionNet(conexion)

        Try
            ' This probe fails when sis_idiomas does not exist, and that failure is what makes the
            ' program create its tables. Any other failure here also leads to CrearTablas.
            bd.GrabacionBD("SELECT 1 FROM sis_idiomas")
        Catch ex As Exception
            CrearTablas(conexion)
        End Try

        Dim form As Form = CrearFormulario()
        ' ColorearFormulario saves the controls' current texts as titles, as the tests show.
        ' Translating first means those saved titles are the translated texts.
        Call New IdiomasNet().TraducirFormulario(conexion, form)
        Call New ColorearNet(conexion, Disco, Proc, "Ejemplo").ColorearFormulario(form)

        ' The last argument is the folder for the licence's .dat exports. The tests find files
        ' such as VEN.dat there.
        Dim licencia As New Utilidades1Net(bd, Disco, Proc, "EJEMPLO", IO.Path.GetTempPath())
        Console.WriteLine("GoTo10: " & licencia.GoTo10())
        Console.WriteLine("ObtenerTipoLic: " & licencia.ObtenerTipoLic())
        Console.WriteLine("LicCompleta: " & licencia.LicCompleta())
        ' With no licence rows this prints today's date, as the SinLicencia test expects.
        Console.WriteLine("ObtenerFechaCaducidad: " & licencia.ObtenerFechaCaducidad().ToShortDateString())

        ' Run blocks until the form closes, so the connection stays open while the form uses it.
        Application.Run(form)
        conexion.Close()
    End Sub

    ''' <summary>
    ''' The library's tables, then this program's own: its machine column with one palette row,
    ''' two translations, its Pasos table restricting btnBorrar, and the Crypt key of the licence
    ''' time codes.
    ''' </summary>
    Private Sub CrearTablas(ByVal conexion As OleDbConnection)
        Dim esquema As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UtilidadesNet", "UtilidadesNet.sql")
        Ejecutar(conexion, IO.File.ReadAllText(esquema))
        ' The column is named by joining the two codes, "EjemploMaquina1". Since it is added last,
        ' it follows the fifteen colour columns.
        Ejecutar(conexion, "ALTER TABLE CONFIGURACION_COLOREARas ADD COLUMN " & Disco & Proc & " TEXT")
        ' There are 17 values: ID 1, fifteen "r,g,b" colours, and "1" in the machine column. Row 1
        ' therefore both holds the palette and names palette 1 for this machine.
        Ejecutar(conexion, "INSERT INTO CONFIGURACION_COLOREARas VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)",
                 1, "225,235,245", "200,215,235", "180,200,225", "160,185,215", "255,255,250", "20,40,90",
                 "235,240,250", "120,200,140", "70,110,170", "230,150,150", "200,200,120", "40,70,130",
                 "255,230,120", "255,200,90", "90,110,150", "1")
        ' The two rows translate the label "Cliente" and the grid header "Importe" in the form
        ' built below.
        Ejecutar(conexion, "INSERT INTO sis_idiomas VALUES (?, ?), (?, ?)", "Cliente", "Customer", "Importe", "Amount")
        ' The table name is "Pasos" plus the form's Name. The control column follows the tests'
        ' pattern of Campo plus the caller title, as with "Ventas-2" and CampoVentas.
        Ejecutar(conexion, "CREATE TABLE PasosFrmEjemplo (Modificar BOOLEAN, CampoEjemplo TEXT, " & Disco & Proc & " BOOLEAN)")
        ' The True in the machine column makes ColorearFormulario disable btnBorrar on this
        ' machine.
        Ejecutar(conexion, "INSERT INTO PasosFrmEjemplo VALUES (?, ?, ?)", True, "btnBorrar", True)
        Ejecutar(conexion, "INSERT INTO datosempresaHijo VALUES (?)", New String(ChrW(1), 130))
    End Sub

    ''' <summary>
    ''' Values bind to the "?" placeholders by position only, so their order must match the SQL.
    ''' </summary>
    Private Sub Ejecutar(ByVal conexion As OleDbConnection, ByVal sql As String, ByVal ParamArray valores() As Object)
        Using comando As New OleDbCommand(sql, conexion)
            For Each valor As Object In valores
                comando.Parameters.AddWithValue("?", valor)
            Next
            comando.ExecuteNonQuery()
        End Using
    End Sub

    Private Function CrearFormulario() As Form
        ' The Name "FrmEjemplo" selects the PasosFrmEjemplo table.
        Dim form As New Form With {.Name = "FrmEjemplo", .Text = "UtilidadesNet", .ClientSize = New Size(420, 300)}
        Dim panel As New Panel With {.Name = "pnlDatos", .Dock = DockStyle.Fill}
        Dim etiqueta As New Label With {.Text = "Cliente", .Location = New Point(12, 15), .AutoSize = True}
        Dim texto As New TextBox With {.Location = New Point(100, 12), .Width = 300}
        Dim grid As New DataGridView With {.Location = New Point(12, 45), .Size = New Size(388, 150)}
        grid.Columns.Add("importe", "Importe")
        Dim linea As New LineaHorizontal.LineaHorizontal With {.Location = New Point(12, 205), .Size = New Size(388, 9), .ForeColor = Color.SteelBlue}
        Dim borrar As New Button With {.Name = "btnBorrar", .Text = "Borrar", .Location = New Point(12, 225), .Size = New Size(120, 40), .FlatStyle = FlatStyle.Flat}
        Dim escala As New Button With {.Name = "btnEscala", .Text = "Escala", .Location = New Point(280, 225), .Size = New Size(120, 40), .FlatStyle = FlatStyle.Flat}
        AddHandler escala.Click, Sub() Call New frmEscala().ShowDialog()
        panel.Controls.AddRange({etiqueta, texto, grid, linea, borrar, escala})
        form.Controls.Add(panel)
        Return form
    End Function

End Module
