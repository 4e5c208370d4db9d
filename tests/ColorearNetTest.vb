''' <summary>
''' Tests ColorearNet on fresh SQLite databases. BaseConPaleta builds a palette whose n-th colour
''' column holds (n,0,0), so each Rojo(n) in an assertion names the column a control was given.
''' CrearPasos adds a restriction table per form, with rows for this machine and for another one.
''' The tests cover colouring by control type and name, disabling listed controls, saving control
''' texts as titles, and reading and cycling the machine's palette index. They also cover the colour
''' properties' fallbacks and the label-only recolouring.
''' </summary>
Public Class ColorearNetTest

    ' This machine's codes, and the column that they name.
    Private Const Disco As String = "Disco"
    ''' <summary>
    ''' Together the two codes spell "DiscoProc", the column name written literally into the SQL
    ''' below. Changing either code breaks those statements.
    ''' </summary>
    Private Const Proc As String = "Proc"

    ''' <summary>
    ''' Row 1 names palette 2 for this machine; palette 2 holds "n,0,0" in its n-th colour column,
    ''' from CampoColorPadre (1) to CampoColor_MarcoBoton (15).
    ''' </summary>
    Private Shared Function BaseConPaleta() As OleDbConnection
        Dim conexion = NuevaBaseDatos()
        Ejecutar(conexion, "ALTER TABLE CONFIGURACION_COLOREARas ADD COLUMN DiscoProc TEXT")
        ' Row 1 gets only its ID and the machine value, so its colour columns stay NULL.
        Ejecutar(conexion, "INSERT INTO CONFIGURACION_COLOREARas (ID, DiscoProc) VALUES (1, ?)", "2")
        Dim paleta As New List(Of Object) From {2}
        ' For i from 1 to 15 this gives "1,0,0" through "15,0,0", so CampoColorPadre holds (1,0,0)
        ' and CampoColor_MarcoBoton holds (15,0,0).
        For i As Integer = 1 To 15
            paleta.Add(i & ",0,0")
        Next
        ' The 17 placeholders are ID 2, the fifteen colours, and NULL for DiscoProc, which ALTER
        ' TABLE added as the last column.
        Ejecutar(conexion, "INSERT INTO CONFIGURACION_COLOREARas VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, NULL)", paleta.ToArray())
        Return conexion
    End Function

    ''' <summary>
    ''' Pasos<formulario> lists each control under the caller's column: one row for this machine
    ''' and one, btnOtraMaquina, for another.
    ''' </summary>
    Private Shared Sub CrearPasos(ByVal conexion As OleDbConnection, ByVal formulario As String, ByVal columna As String, ByVal ParamArray controles() As String)
        Ejecutar(conexion, "CREATE TABLE Pasos" & formulario & " (Modificar BOOLEAN, " & columna & " TEXT, DiscoProc BOOLEAN)")
        ' btnOtraMaquina has 0 in the machine column. The FrmSinFila test relies on such a row not
        ' counting as a restriction.
        Ejecutar(conexion, "INSERT INTO Pasos" & formulario & " VALUES (1, ?, 0)", "btnOtraMaquina")
        For Each control As String In controles
            Ejecutar(conexion, "INSERT INTO Pasos" & formulario & " VALUES (1, ?, 1)", control)
        Next
    End Sub

    Private Shared Function Rojo(ByVal n As Integer) As Color
        Return Color.FromArgb(n, 0, 0)
    End Function

    <Fact>
    Public Sub New_RegistraUnaVezAlLlamadorNuevo()
        Dim conexion = NuevaBaseDatos()
        ' Two instances with the same caller title must leave a single row, so the constructor
        ' inserts the title only when it is missing.
        Dim primero As New ColorearNet(conexion, Disco, Proc, "Ventas-2")
        Dim segundo As New ColorearNet(conexion, Disco, Proc, "Ventas-2")
        Assert.Equal(1, Leer(conexion, "SELECT Titulo FROM coloreartitulossql WHERE Titulo = 'Ventas-2'").Count)
    End Sub

    <Fact>
    Public Sub ColorearFormulario_ColoreaPorTipoRestringeYGuardaTitulos()
        Dim conexion = BaseConPaleta()
        CrearPasos(conexion, "FrmPrueba", "CampoVentas", "btnBorrar")
        ' A title already stored at id 5 is not stored again. The new titles continue from id 6,
        ' which is why MAX(id) is checked against 5 + 6.
        Ejecutar(conexion, "INSERT INTO coloreartitulossql VALUES (5, ?)", "Guardar")
        Dim form As New Form With {.Name = "FrmPrueba"}
        Dim datos As New Panel With {.Name = "pnlDatos"}
        Dim interior As New Panel With {.Name = "pnlInterior"}
        Dim cabecera As New Panel With {.Name = "cabeceraPrueba"}
        Dim pie As New Panel With {.Name = "pieresPrueba"}
        ' The NoColoreable tag keeps this panel's own Olive back colour. The label inside it is
        ' still coloured with column 6.
        Dim propio As New Panel With {.Tag = "NoColoreable", .BackColor = Color.Olive}
        Dim etiqueta As New Label With {.Text = "Nombre del cliente"}
        ' The one-character text "X" is expected not to be saved as a title.
        Dim corta As New Label With {.Text = "X"}
        Dim etiquetaPropia As New Label With {.Text = "Total"}
        Dim texto As New TextBox
        Dim nuevo As New Button With {.Name = "BtnNuevo", .Text = "Nuevo"}
        Dim guardar As New Button With {.Name = "btn_guardar", .Text = "Guardar"}
        Dim borrar As New Button With {.Name = "btnBorrar", .Text = "Borrar"}
        Dim otro As New Button With {.Name = "btnOtro", .Text = "Otro", .Enabled = False}
        Dim grid As New DataGridView
        grid.Columns.Add("importe", "Importe")
        Dim linea As New LineaHorizontal.LineaHorizontal With {.BackColor = Color.Navy, .ForeColor = Color.Navy}
        interior.Controls.Add(corta)
        datos.Controls.AddRange({interior, etiqueta, texto, nuevo, guardar, borrar, otro, grid, linea})
        propio.Controls.Add(etiquetaPropia)
        Dim logo As New PictureBox With {.Name = "LogoFrame2"}
        form.Controls.AddRange({datos, cabecera, pie, propio, logo})
        Dim carpetaLogo As String = IO.Path.Combine(Application.StartupPath, "ArchivosConfiguracion")
        ' The folder is removed afterwards only if this test created it.
        Dim carpetaNueva As Boolean = Not IO.Directory.Exists(carpetaLogo)
        IO.Directory.CreateDirectory(carpetaLogo)
        Dim archivoLogo As String = IO.Path.Combine(carpetaLogo, "logo_" & Guid.NewGuid().ToString("N") & ".png")
        Using imagen As New Bitmap(3, 2)
            imagen.Save(archivoLogo, Imaging.ImageFormat.Png)
        End Using
        Ejecutar(conexion, "INSERT INTO empresas VALUES (?)", IO.Path.GetFileName(archivoLogo))
        Dim colorear As New ColorearNet(conexion, Disco, Proc, "Ventas-2")

        ' Finally deletes the logo even when colouring throws.
        Try
            colorear.ColorearFormulario(form)
        Finally
            IO.File.Delete(archivoLogo)
            If carpetaNueva Then IO.Directory.Delete(carpetaLogo)
        End Try

        ' Reading the assertions: pnlDatos gets column 1 and a nested panel gets 2. Names starting
        ' with "cabecera" get 9 and names starting with "pieres" get 12. Labels get 6 and text
        ' boxes get 5. BtnNuevo gets 8, btn_guardar gets 9, and the disabled btnOtro gets 7 with a
        ' border of 15.
        Assert.Equal(Rojo(1), datos.BackColor)
        Assert.Equal(Rojo(2), interior.BackColor)
        Assert.Equal(Rojo(9), cabecera.BackColor)
        Assert.Equal(Rojo(12), pie.BackColor)
        Assert.Equal(Color.Olive, propio.BackColor)
        Assert.Equal(Rojo(6), etiquetaPropia.ForeColor)
        Assert.Equal(Rojo(6), etiqueta.ForeColor)
        Assert.Equal(Rojo(5), texto.BackColor)
        Assert.Equal(Rojo(8), nuevo.BackColor)
        Assert.Equal(Rojo(9), guardar.BackColor)
        Assert.Equal(Rojo(7), otro.BackColor)
        Assert.Equal(Rojo(15), otro.FlatAppearance.BorderColor)
        Assert.Equal(Rojo(9), grid.BackgroundColor)
        Assert.Equal(Rojo(8), grid.ColumnHeadersDefaultCellStyle.BackColor)
        Assert.Equal(Rojo(10), grid.DefaultCellStyle.SelectionBackColor)
        Assert.Equal(Color.Navy, linea.BackColor)
        Assert.Equal(New Size(3, 2), logo.Image.Size)
        ' btnBorrar is listed for this machine in PasosFrmPrueba, so it is disabled. btnOtro is
        ' not listed, so it ends enabled even though it started disabled.
        Assert.False(borrar.Enabled)
        Assert.True(otro.Enabled)
        Dim titulos = Leer(conexion, "SELECT Titulo FROM coloreartitulossql WHERE id IS NOT NULL ORDER BY id")
        ' Both lists are sorted, so insertion order does not matter. Spaces become underscores, as
        ' in "Nombre_del_cliente". The caller's row is excluded by the id filter.
        Assert.Equal({"Guardar", "Nombre_del_cliente", "Nuevo", "Borrar", "Otro", "Importe", "Total"}.OrderBy(Function(t) t), titulos.Cast(Of String).OrderBy(Function(t) t))
        ' SQLite returns MAX as Int64, hence the Long literal.
        Assert.Equal(5L + 6, Leer(conexion, "SELECT MAX(id) FROM coloreartitulossql")(0))

        Dim extra As New Label With {.Text = "Descuento"}
        form.Controls.Add(extra)
        ' The count stays at 8, the seven titled rows plus the caller's row. So this second call
        ' on the same instance saves no title for the new "Descuento" label.
        colorear.ColorearFormulario(form)
        Assert.Equal(8, Leer(conexion, "SELECT id FROM coloreartitulossql").Count)
    End Sub

    <Fact>
    Public Sub ColorearFormulario_PanelReportsLeeLasRestriccionesDeFrmReportes()
        Dim conexion = BaseConPaleta()
        ' A "PanelReports" caller reads PasosFrmReportes under CampoPanelReports, even though the
        ' form is named FrmListado.
        CrearPasos(conexion, "FrmReportes", "CampoPanelReports", "btnImprimir")
        Dim form As New Form With {.Name = "FrmListado"}
        Dim imprimir As New Button With {.Name = "btnImprimir"}
        form.Controls.Add(imprimir)

        Call New ColorearNet(conexion, Disco, Proc, "PanelReports-1").ColorearFormulario(form)

        Assert.False(imprimir.Enabled)
    End Sub

    <Fact>
    Public Sub AplicarRestricciones_DesactivaLosListadosYActivaLosDemas()
        Dim conexion = BaseConPaleta()
        ' Listed controls other than buttons, such as the DateTimePicker, are disabled as well.
        CrearPasos(conexion, "FrmPrueba", "CampoVentas", "btnBorrar", "dtpFecha")
        Dim form As New Form With {.Name = "FrmPrueba"}
        Dim panel As New Panel
        Dim borrar As New Button With {.Name = "btnBorrar"}
        Dim fecha As New DateTimePicker With {.Name = "dtpFecha"}
        Dim otro As New Button With {.Name = "btnOtro", .Enabled = False}
        panel.Controls.AddRange({borrar, fecha, otro})
        form.Controls.Add(panel)

        Call New ColorearNet(conexion, Disco, Proc, "Ventas-2").AplicarRestricciones(form)

        Assert.False(borrar.Enabled)
        Assert.False(fecha.Enabled)
        Assert.True(otro.Enabled)
    End Sub

    <Fact>
    Public Sub ObtenerRestriccionModificar_FalsoConFilaParaEstaMaquina()
        Dim conexion = BaseConPaleta()
        CrearPasos(conexion, "FrmConFila", "CampoVentas", "btnBorrar")
        CrearPasos(conexion, "FrmSinFila", "CampoVentas")
        Dim colorear As New ColorearNet(conexion, Disco, Proc, "Ventas-2")

        ' A row with True for this machine makes the form not modifiable. FrmSinFila, with only
        ' the other machine's row, gives True.
        Assert.False(colorear.ObtenerRestriccionModificar("FrmConFila"))
        Assert.True(colorear.ObtenerRestriccionModificar("FrmSinFila"))
    End Sub

    <Fact>
    Public Sub ObtenerIndicecol_LeeLaColumnaDeLaMaquinaOElNombreDeLaBase()
        ' The index comes from row 1's DiscoProc value "2".
        Assert.Equal(2, New ColorearNet(BaseConPaleta(), Disco, Proc, "Ventas").ObtenerIndicecol())
        ' This database has no palette row, so the index comes from its file name, which starts
        ' "CampoColorZoom3_". The test fixes the result at 5.
        Assert.Equal(5, New ColorearNet(NuevaBaseDatos("CampoColorZoom3"), Disco, Proc, "Ventas").ObtenerIndicecol())
    End Sub

    <Fact>
    Public Sub AumentarIndicecol_PasaAlSiguienteIdYVuelveAlPrimero()
        Dim conexion = BaseConPaleta()
        ' Row 3 carries the "Configuración" marker that AumentarIndicecol moves.
        Ejecutar(conexion, "INSERT INTO CONFIGURACION_COLOREARas (ID, DiscoProc) VALUES (3, ?)", "Configuración")
        Dim colorear As New ColorearNet(conexion, Disco, Proc, "Ventas")

        Ejecutar(conexion, "UPDATE CONFIGURACION_COLOREARas SET DiscoProc = '1' WHERE ID = 1")
        ' With the machine on palette 1, the marker moves to ID 2. With it on palette 2 (below),
        ' the marker goes back to ID 1.
        colorear.AumentarIndicecol()
        Assert.Equal(2L, Leer(conexion, "SELECT ID FROM CONFIGURACION_COLOREARas WHERE DiscoProc = 'Configuración'")(0))

        Ejecutar(conexion, "UPDATE CONFIGURACION_COLOREARas SET DiscoProc = '2' WHERE ID = 1")
        colorear.AumentarIndicecol()
        Assert.Equal(1L, Leer(conexion, "SELECT ID FROM CONFIGURACION_COLOREARas WHERE DiscoProc = 'Configuración'")(0))
    End Sub

    <Fact>
    Public Sub PropiedadesDeColor_DanElRespaldoHastaQueHayPaleta()
        Dim conexion = BaseConPaleta()
        CrearPasos(conexion, "FrmPrueba", "CampoVentas")
        ' A colour name is accepted as well as "r,g,b": 'amarillo' comes back as Color.Yellow.
        Ejecutar(conexion, "UPDATE CONFIGURACION_COLOREARas SET CampoColor_Foco = 'amarillo' WHERE ID = 2")
        Dim colorear As New ColorearNet(conexion, Disco, Proc, "Ventas")
        ' Before any form is coloured, the properties return fallbacks such as WhiteSmoke. They
        ' return the palette's values only after ColorearFormulario.
        Assert.Equal(Color.WhiteSmoke, colorear.ObtenerColorPadre)

        colorear.ColorearFormulario(New Form With {.Name = "FrmPrueba"})

        Assert.Equal(Rojo(1), colorear.ObtenerColorPadre)
        Assert.Equal(Rojo(14), colorear.ObtenerColor_Resalto)
        Assert.Equal(Color.Yellow, colorear.ObtenerColor_Foco)
    End Sub

    <Fact>
    Public Sub CambiarColorLetra_SoloLasEtiquetasDirectas()
        Dim panel As New Panel
        Dim directa As New Label With {.ForeColor = Color.Black}
        Dim interior As New Panel
        Dim anidada As New Label With {.ForeColor = Color.Black}
        interior.Controls.Add(anidada)
        panel.Controls.AddRange({directa, interior})

        ' Only labels that are direct children of the panel change. The label inside the nested
        ' panel keeps black.
        Call New ColorearNet(NuevaBaseDatos(), Disco, Proc, "Ventas").CambiarColorLetra(panel, Color.Red)

        Assert.Equal(Color.Red, directa.ForeColor)
        Assert.Equal(Color.Black, anidada.ForeColor)
    End Sub

End Class
