' Paints a Windows Forms form and its nested controls with a colour scheme stored as
' comma-separated "R,G,B" text in CONFIGURACION_COLOREARas, disables buttons and date pickers
' listed in a per-form Pasos table, and records control captions in coloreartitulossql. The
' constructor decides once, through EsLlamadorNuevo, whether captions are collected for this
' caller. ColorearFormulario drives the work: it loads the restriction list, picks a scheme row
' via ObtenerIndicecol and ObtenerColores, walks the top-level controls, and recurses into
' containers through AplicarColorHijos, which changes the background shade by nesting level.
' Captions gathered along the way are saved by GuardarTitulos after the walk. The Obtener… colour
' properties read the fields ObtenerColores fills, and fall back to fixed colours until then or
' when a value cannot be parsed.
Imports System.Drawing
Imports System.Windows.Forms

Namespace UtilidadesNet
Public Class ColorearNet


    ''' <summary>
    ''' Colour fields hold "R,G,B" text as read by ObtenerColores; a DBNull column is stored as "0",
    ''' which has no second part, so every parse of it fails.
    ''' </summary>
    Private colorPadre As String
    Private colorHijo As String
    Private colorNieto As String
    Private colorBisNieto As String
    Private colorTextBox As String
    Private colorFondoBoton As String
    Private colorLetra As String
    Private colorZoom1 As String
    Private colorZoom2 As String
    Private colorZoom3 As String
    Private colorZoom4 As String
    Private colorBarras As String
    Private colorFoco As String
    Private colorResalto As String
    Private colorMarcoBoton As String
    ''' <summary>
    ''' Captions gathered by RecogerTitulosDeControl during a colouring pass; duplicates are kept
    ''' here and filtered only when GuardarTitulos checks the table.
    ''' </summary>
    Private titulos As New List(Of String)
    Private conexionDatos As OleDb.OleDbConnection
    ''' <summary>
    ''' discoActual and procActual are concatenated to name a column used in the scheme, restriction
    ''' and index-update queries.
    ''' </summary>
    Private discoActual As String
    Private procActual As String
    ''' <summary>
    ''' Caller name; the part before the first "-" selects the Campo column of the restriction
    ''' tables, and containing "PanelReports" redirects the table to PasosFrmReportes.
    ''' </summary>
    Private llamadorActual As String
    ''' <summary>
    ''' True only while this caller had not been seen before; GuardarTitulos clears it, so captions
    ''' are stored at most once per instance.
    ''' </summary>
    Private recogerTitulos As Boolean = True
    ''' <summary>
    ''' Control names to disable, loaded by AplicarRestricciones or ColorearFormulario; the Hijos
    ''' methods read it and rely on one of those having run first.
    ''' </summary>
    Private restricciones As List(Of String)

    Sub New(ByVal Conexion As System.Data.OleDb.OleDbConnection, disco As String, proc As String, llamador As String)



        llamadorActual = llamador
        conexionDatos = Conexion
        discoActual = disco
        procActual = proc
        ' Must run after llamadorActual and conexionDatos are set, since EsLlamadorNuevo queries
        ' with both; for an unseen caller it also inserts the name, so a second instance for the
        ' same caller collects no captions.
        recogerTitulos = EsLlamadorNuevo()

    End Sub


    ''' <summary>
    ''' Each Obtener… property splits its field on commas and builds the colour from the first three
    ''' parts, e.g. "200,10,30" gives R=200, G=10, B=30 and extra parts are ignored; fewer than
    ''' three parts, non-numeric text or a part outside 0–255 throws and returns the fixed fallback
    ''' instead.
    ''' </summary>
    Public ReadOnly Property ObtenerColorPadre As Color
        Get
            Try

                Dim partes As String() = Split(colorPadre, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                ' Also returned before ColorearFormulario has loaded any scheme, because the field
                ' is still Nothing and splits into a single empty part.
                Return System.Drawing.Color.WhiteSmoke

            End Try

        End Get
    End Property
    Public ReadOnly Property ObtenercolorHijo As Color
        Get
            Try


                Dim partes As String() = Split(colorHijo, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Gray

            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorNieto As Color
        Get
            Try


                Dim partes As String() = Split(colorNieto, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.DarkGray

            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorBisNieto As Color
        Get
            Try


                Dim partes As String() = Split(colorBisNieto, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.WhiteSmoke

            End Try
        End Get
    End Property
    Public ReadOnly Property ObtenercolorTextBox As Color

        Get
            Try


                Dim partes As String() = Split(colorTextBox, “,”)


                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))


            Catch ex As Exception
                Return System.Drawing.Color.White

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenercolorFondoBoton As Color

        Get
            Try


                Dim partes As String() = Split(colorFondoBoton, “,”)


                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))


            Catch ex As Exception
                Return System.Drawing.Color.White

            End Try


        End Get
    End Property

    Public ReadOnly Property Obtenercolorletra As Color

        Get
            Try


                Dim partes As String() = Split(colorLetra, “,”)


                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))


            Catch ex As Exception
                Return System.Drawing.Color.Black

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenercolorZoom1 As Color
        Get
            Try


                Dim partes As String() = Split(colorZoom1, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Gray

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenercolorZoom2 As Color
        Get
            Try


                Dim partes As String() = Split(colorZoom2, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Gray

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenercolorZoom3 As Color
        Get
            Try


                Dim partes As String() = Split(colorZoom3, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Gray

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenercolorZoom4 As Color
        Get
            Try


                Dim partes As String() = Split(colorZoom4, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Gray

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenerColor_Barras As Color
        Get
            Try


                Dim partes As String() = Split(colorBarras, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Gray

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenerColor_Foco As Color
        Get
            Try


                Dim partes As String() = Split(colorFoco, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Yellow

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenerColor_Resalto As Color
        Get
            Try


                Dim partes As String() = Split(colorResalto, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Yellow

            End Try


        End Get
    End Property
    Public ReadOnly Property ObtenerColor_MarcoBoton As Color
        Get
            Try


                Dim partes As String() = Split(colorMarcoBoton, “,”)

                Return System.Drawing.Color.FromArgb(partes(0), partes(1), partes(2))

            Catch ex As Exception
                Return System.Drawing.Color.Silver

            End Try


        End Get
    End Property

    ''' <summary>
    ''' Picks the scheme row ID: starts at 1, lets each marker text found in the connection's
    ''' DataSource overwrite it in turn so the last matching test wins, then replaces that with the
    ''' first row's value of the disco+proc column if the query succeeds. For example a DataSource
    ''' containing both "CampoColorHijo" and "CampoColorZoom3" yields 5 before the query, and 5 is
    ''' returned if the query fails or has no row.
    ''' </summary>
    Public Function ObtenerIndicecol() As Integer

        Dim sql As String
        Dim dr As System.Data.DataTableReader = Nothing
        Dim resultado As Integer = 1

        If conexionDatos.DataSource.Contains("CampoColorPadre") Then resultado = 3
        If conexionDatos.DataSource.Contains("CampoColorHijo") Then resultado = 1
        If conexionDatos.DataSource.Contains("CampoColorNieto") Then resultado = 2
        If conexionDatos.DataSource.Contains("CampoColorBisNieto") Then resultado = 4
        If conexionDatos.DataSource.Contains("CampoColorZoom1") Then resultado = 2
        If conexionDatos.DataSource.Contains("CampoColorZoom2") Then resultado = 3
        If conexionDatos.DataSource.Contains("CampoColorZoom3") Then resultado = 5
        If conexionDatos.DataSource.Contains("CampoColorTextBox") Then resultado = 3
        If conexionDatos.DataSource.Contains("CampoColorletra") Then resultado = 2
        If conexionDatos.DataSource.Contains("CampoColor_Foco") Then resultado = 1
        If conexionDatos.DataSource.Contains("CampoColorZoom4") Then resultado = 3
        If conexionDatos.DataSource.Contains("CampoColor_Barras") Then resultado = 4
        If conexionDatos.DataSource.Contains("CampoColor_Resalto") Then resultado = 5


        Try

            sql = "SELECT " & discoActual & procActual & " FROM CONFIGURACION_COLOREARas"
            Dim DA As New OleDb.OleDbDataAdapter(sql, conexionDatos)
            Dim DT As New DataTable
            DA.Fill(DT)
            dr = DT.CreateDataReader

            If dr.Read Then
                ' The value is converted to Integer implicitly; a DBNull or non-numeric value
                ' throws into the empty Catch, leaving the DataSource-based result.
                resultado = dr.GetValue(0)
            End If

        Catch ex As Exception

        End Try

        ' The reader is Nothing only when the query failed before CreateDataReader.
        If Not dr Is Nothing Then dr.Close()

        Return resultado


    End Function

    ''' <summary>
    ''' Loads every colour field from the scheme row whose ID equals indicador. DBNull columns
    ''' become "0", which later fails to parse and triggers the fallbacks; if no row matches or the
    ''' query fails, the fields keep whatever they held, which on a fresh instance is Nothing.
    ''' </summary>
    Private Sub ObtenerColores(indicador As Integer)

        Dim sql As String
        Dim dr As System.Data.DataTableReader = Nothing

        Try

            sql = "SELECT * FROM CONFIGURACION_COLOREARas WHERE ID = " & indicador
            Dim DA As New OleDb.OleDbDataAdapter(sql, conexionDatos)
            Dim DT As New DataTable
            DA.Fill(DT)
            dr = DT.CreateDataReader

            If dr.Read Then
                colorPadre = (IIf(IsDBNull(dr!CampoColorPadre), 0, dr!CampoColorPadre))
                colorHijo = (IIf(IsDBNull(dr!CampoColorHijo), 0, dr!CampoColorHijo))
                colorNieto = (IIf(IsDBNull(dr!CampoColorNieto), 0, dr!CampoColorNieto))
                colorBisNieto = (IIf(IsDBNull(dr!CampoColorBisNieto), 0, dr!CampoColorBisNieto))
                colorTextBox = (IIf(IsDBNull(dr!CampoColorTextBox), 0, dr!CampoColorTextBox))
                colorLetra = (IIf(IsDBNull(dr!Campocolorletra), 0, dr!Campocolorletra))
                colorFondoBoton = (IIf(IsDBNull(dr!Campocolorfondoboton), 0, dr!Campocolorfondoboton))
                colorZoom1 = (IIf(IsDBNull(dr!CampoColorZoom1), 0, dr!CampoColorZoom1))
                colorZoom2 = (IIf(IsDBNull(dr!CampoColorZoom2), 0, dr!CampoColorZoom2))
                colorZoom3 = (IIf(IsDBNull(dr!CampoColorZoom3), 0, dr!CampoColorZoom3))
                colorZoom4 = (IIf(IsDBNull(dr!CampoColorZoom4), 0, dr!CampoColorZoom4))
                colorBarras = (IIf(IsDBNull(dr!CampoColor_Barras), 0, dr!CampoColor_Barras))
                colorFoco = (IIf(IsDBNull(dr!CampoColor_Foco), 0, dr!CampoColor_Foco))
                colorResalto = (IIf(IsDBNull(dr!CampoColor_Resalto), 0, dr!CampoColor_Resalto))
                colorMarcoBoton = (IIf(IsDBNull(dr!CampoColor_MarcoBoton), 0, dr!CampoColor_MarcoBoton))


            End If

        Catch ex As Exception

        End Try

        If Not dr Is Nothing Then dr.Close()

    End Sub

    ''' <summary>
    ''' Returns False as soon as the restriction query yields any row, True otherwise. The table is
    ''' Pasos plus the form name (PasosFrmReportes for a PanelReports caller), the column is Campo
    ''' plus the caller's part before the first "-", and rows need Modificar and the disco+proc
    ''' column both True. Example: caller "Ventas-2" on form "FrmClientes" queries CampoVentas from
    ''' PasosFrmClientes. There is no error handling, so query failures reach the caller.
    ''' </summary>
    Public Function ObtenerRestriccionModificar(formulario As String) As Boolean

        Dim resultado As Boolean = True
        Dim sql As String
        Dim Procedimiento As String = llamadorActual

        If LCase(llamadorActual).Contains(LCase("PanelReports")) Then
            formulario = "FrmReportes"
        End If

        ' Only the first piece of the split is used; a caller without "-" is used whole.
        If llamadorActual.Contains("-") Then
            Procedimiento = llamadorActual.Split("-")(0)
        End If

        sql = (" SELECT Campo" & Procedimiento & " FROM Pasos" & formulario & " WHERE Modificar = True AND " & discoActual & procActual & " = True")


        Dim accesoBD As New ConexionNet(conexionDatos)


        Dim dr As DataTableReader = accesoBD.ConsultaBD_DataTableReader(sql)

        If dr.Read Then

            resultado = False

        End If

        Return resultado


    End Function

    ''' <summary>
    ''' Builds the same query as ObtenerRestriccionModificar for the given table suffix and returns
    ''' every row's Campo value, which the walks compare against control names; no rows gives an
    ''' empty list, so nothing gets disabled.
    ''' </summary>
    Private Function ObtenerRestricciones(nombre As String) As List(Of String)

        Dim resultado As New List(Of String)
        Dim Procedimiento As String = llamadorActual

        If llamadorActual.Contains("-") Then
            Procedimiento = llamadorActual.Split("-")(0)
        End If


        Dim sql As String = ("SELECT Campo" & Procedimiento & " FROM Pasos" & nombre & " WHERE Modificar = True AND " & discoActual & procActual & " = True")

        Dim accesoBD As New ConexionNet(conexionDatos)

        Dim dr As DataTableReader = accesoBD.ConsultaBD_DataTableReader(sql)

        While dr.Read

            resultado.Add(dr("Campo" & Procedimiento))

        End While

        Return resultado


    End Function
    ''' <summary>
    ''' Enables or disables controls without changing colours. Containers are descended before their
    ''' own checks, except the three named action buttons; every Button is re-enabled and then
    ''' disabled if its name is listed, while a DateTimePicker is only ever disabled here, never
    ''' re-enabled.
    ''' </summary>
    Public Sub AplicarRestricciones(ByRef form As Form)

        Dim nombre As String = form.Name
        If LCase(llamadorActual).Contains(LCase("PanelReports")) Then
            nombre = "FrmReportes"
        End If
        restricciones = ObtenerRestricciones(nombre)

        Dim c As Control
        ' Only direct children are iterated here; deeper levels come from
        ' AplicarRestriccionesHijos.
        For Each c In form.Controls

            ' Resume Next is set for each control, so an error on one control skips the failing
            ' statement and the walk continues; GoTo 0 turns it off before the next control.
            On Error Resume Next

            ' LineaHorizontal and LineaVertical controls are left untouched.
            If TypeOf c Is LineaHorizontal.LineaHorizontal Or TypeOf c Is LineaVertical.LineaVertical Then

            Else

                If c.Name <> "btn_guardar" And c.Name <> "BtnNuevo" And c.Name <> "btn_eliminar" Then
                    If c.HasChildren Then


                        AplicarRestriccionesHijos(c)
                    End If
                End If

                If TypeOf c Is Button Then
                    c.Enabled = True

                    If restricciones.Contains(c.Name) Then
                        c.Enabled = False
                    End If
                End If

                If TypeOf c Is DateTimePicker Then

                    If restricciones.Contains(c.Name) Then
                        c.Enabled = False
                    End If
                End If

            End If

            On Error GoTo 0

        Next


    End Sub

    ''' <summary>
    ''' Same rules as AplicarRestricciones applied to one container's children and recursively to
    ''' theirs, reading the restricciones list loaded by the caller; called on its own it sees
    ''' whatever list was loaded last.
    ''' </summary>
    Public Sub AplicarRestriccionesHijos(ByRef form As Control)

        Dim c As Control
        For Each c In form.Controls

            On Error Resume Next

            If TypeOf c Is LineaHorizontal.LineaHorizontal Or TypeOf c Is LineaVertical.LineaVertical Then

            Else

                If c.Name <> "btn_guardar" And c.Name <> "BtnNuevo" And c.Name <> "btn_eliminar" Then
                    If c.HasChildren Then


                        AplicarRestriccionesHijos(c)
                    End If
                End If

                If TypeOf c Is Button Then
                    c.Enabled = True

                    If restricciones.Contains(c.Name) Then
                        c.Enabled = False
                    End If
                End If

                If TypeOf c Is DateTimePicker Then

                    If restricciones.Contains(c.Name) Then
                        c.Enabled = False
                    End If
                End If

            End If

            On Error GoTo 0

        Next


    End Sub

    ''' <summary>
    ''' Reloads restrictions and the colour scheme on every call, then colours each top-level
    ''' control, recursing into containers at level 2 so their children use colorHijo. Colours are
    ''' built with FromArgb on the split text without the properties' fallbacks, so a malformed
    ''' scheme value makes that assignment fail and, under Resume Next, the control keeps its
    ''' previous colour.
    ''' </summary>
    Public Sub ColorearFormulario(ByRef form As Form)

        Dim nombre As String = form.Name
        If LCase(llamadorActual).Contains(LCase("PanelReports")) Then
            nombre = "FrmReportes"
        End If
        restricciones = ObtenerRestricciones(nombre)

        ' ObtenerIndicecol runs first and its result selects the scheme row.
        ObtenerColores(ObtenerIndicecol)


        Dim colores(3) As String

        Dim coloresMarco As String() = Split(colorMarcoBoton, “,”) ‘color de los bordes de los botones


        Dim c As Control
        For Each c In form.Controls

            On Error Resume Next

            If TypeOf c Is LineaHorizontal.LineaHorizontal Or TypeOf c Is LineaVertical.LineaVertical Then
                colores = Split(colorZoom2, “,”)


            Else

                ' The three action buttons are excluded from recursion only; they are still
                ' coloured below.
                If c.Name <> "btn_guardar" And c.Name <> "BtnNuevo" And c.Name <> "btn_eliminar" Then
                    If c.HasChildren Then


                        ' Children are coloured before the container itself gets its own
                        ' background.
                        AplicarColorHijos(c, 2)
                    End If
                End If
                ' Controls tagged with text containing "NoColoreable" keep their colours and skip
                ' the restriction checks, but their children were already coloured above and their
                ' captions are still collected.
                If Not c.Tag.ToString.Contains("NoColoreable") Then
                    If TypeOf c Is Panel Or TypeOf c Is GroupBox Then
                        ' A top-level Panel or GroupBox whose name contains "cabecera" uses
                        ' colorZoom2, "pieres" uses colorBarras, anything else colorPadre;
                        ' lowering the name makes the binary match case-insensitive, e.g.
                        ' "PanelCabecera1" becomes "panelcabecera1" and matches.
                        If InStr(LCase(c.Name), "cabecera", CompareMethod.Binary) > 0 Then
                            colores = Split(colorZoom2, “,”)

                        ElseIf InStr(LCase(c.Name), "pieres", CompareMethod.Binary) > 0 Then
                            colores = Split(colorBarras, “,”)


                        Else

                            colores = Split(colorPadre, “,”)
                        End If

                    ElseIf TypeOf c Is TextBox Or TypeOf c Is ListBox Or TypeOf c Is ComboBox Or TypeOf c Is ProgressBar Or TypeOf c Is MaskedTextBox Or TypeOf c Is NumericUpDown Then
                        colores = Split(colorTextBox, “,”)

                    ElseIf TypeOf c Is Label Or TypeOf c Is CheckBox Or TypeOf c Is RadioButton Or TypeOf c Is TrackBar Then
                        colores = Split(colorLetra, “,”)

                    ElseIf TypeOf c Is Button Then

                        ' BtnNuevo, btn_guardar, btn_eliminar and btn_nuevawin get colorZoom1 to
                        ' colorZoom4 respectively; any other button gets colorFondoBoton.
                        If c.Name = "BtnNuevo" Then
                            colores = Split(colorZoom1, “,”)
                        ElseIf c.Name = "btn_guardar" Then
                            colores = Split(colorZoom2, “,”)
                        ElseIf c.Name = "btn_eliminar" Then
                            colores = Split(colorZoom3, “,”)
                        ElseIf c.Name = "btn_nuevawin" Then
                            colores = Split(colorZoom4, “,”)
                        Else

                            colores = Split(colorFondoBoton, “,”)
                        End If

                        ' Re-enabling before the check means a button disabled by an earlier pass
                        ' becomes usable again once it is no longer listed.
                        c.Enabled = True

                        If restricciones.Contains(c.Name) Then
                            c.Enabled = False
                        End If

                    End If

                    If TypeOf c Is DateTimePicker Then


                        If restricciones.Contains(c.Name) Then
                            c.Enabled = False
                        End If
                    End If

                    ' Labels only get a foreground colour, colorLetra; their background is left as
                    ' is.
                    If TypeOf c Is Label Then

                        If c.BackColor = form.BackColor Then

                            c.ForeColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        Else

                            c.ForeColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        End If

                    ElseIf TypeOf c Is CheckBox Or TypeOf c Is RadioButton Or TypeOf c Is TrackBar Then


                        c.BackColor = Color.Transparent
                        c.ForeColor = Color.FromArgb(colores(0), colores(1), colores(2))


                    ElseIf TypeOf c Is DataGridView Then


                        ' Grids ignore the colour picked above and take background Zoom2, header
                        ' Zoom1 and selection Zoom3, with black selection text.
                        Dim g As DataGridView = c

                        colores = Split(colorZoom2, “,”)
                        g.BackgroundColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        colores = Split(colorZoom1, “,”)

                        g.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        colores = Split(colorZoom3, “,”)

                        g.DefaultCellStyle.SelectionBackColor = Color.FromArgb(colores(0), colores(1), colores(2))
                        g.DefaultCellStyle.SelectionForeColor = Color.Black

                    ElseIf TypeOf c Is MonthCalendar Then
                        Dim m As MonthCalendar = c

                        colores = Split(colorTextBox, “,”)

                        m.BackColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        colores = Split(colorBarras, “,”)

                        m.TitleBackColor = Color.FromArgb(colores(0), colores(1), colores(2))


                    Else

                        ' Remaining control kinds, buttons and input controls included, get the
                        ' selected colour as background; buttons also get the colorMarcoBoton
                        ' border, which WinForms shows only with a flat style.
                        If TypeOf c Is PictureBox Then

                            c.BackColor = Color.Transparent

                        Else

                            c.BackColor = Color.FromArgb(colores(0), colores(1), colores(2))

                            If TypeOf c Is Button Then
                                Dim Boton As Button = c
                                Boton.FlatAppearance.BorderColor = Color.FromArgb(coloresMarco(0), coloresMarco(1), coloresMarco(2))
                            Else

                                If TypeOf c Is PictureBox Then

                                    c.BackColor = Color.Transparent

                                End If
                            End If

                        End If
                    End If
                    If TypeOf c Is PictureBox Then

                        ' A PictureBox named LogoFrame2 is cleared and reloaded from the file
                        ' named in the first empresas row, looked for under ArchivosConfiguracion
                        ' beside the executable; if the file is absent the picture stays empty.
                        If c.Name = "LogoFrame2" Then
                            Dim Picture As PictureBox = c

                            Dim accesoBD As New ConexionNet(conexionDatos)

                            Picture.Image = Nothing
                            Dim dr As DataTableReader = accesoBD.ConsultaBD_DataTableReader("SELECT * FROM empresas")


                            If dr.Read Then

                                If System.IO.File.Exists(IO.Path.Combine(Application.StartupPath, "ArchivosConfiguracion", dr("LogoFrame2"))) Then
                                    Picture.Load(IO.Path.Combine(Application.StartupPath, "ArchivosConfiguracion", dr("LogoFrame2")))

                                End If

                            End If

                        End If


                    End If
                End If
            End If
            ' Caption collection runs for every top-level control, including lines and
            ' NoColoreable ones.
            If recogerTitulos Then

                RecogerTitulosDeControl(c)

            End If

            On Error GoTo 0

        Next


        ' Captions from nested levels were appended by AplicarColorHijos, so saving waits until
        ' the whole tree is walked.
        If recogerTitulos Then

            GuardarTitulos()

        End If

    End Sub

    ''' <summary>
    ''' Colours the children of one container, with nivel choosing the Panel and GroupBox
    ''' background: 1 Padre, 2 Hijo, 3 Nieto, 4 and deeper BisNieto. A form holding panel, group
    ''' box, panel, panel therefore gives colorPadre, colorHijo, colorNieto, colorBisNieto. Other
    ''' rules match ColorearFormulario, except that no "cabecera" check is made at these levels.
    ''' </summary>
    Private Sub AplicarColorHijos(ByRef contenedor As Control, nivel As Integer)

        Dim colores(3) As String
        Dim colorFondo As String

        Dim coloresMarco As String() = Split(colorMarcoBoton, “,”) ‘color de los bordes de los botones

        Select Case nivel

            Case 1
                colorFondo = colorPadre

            Case 2
                colorFondo = colorHijo

            Case 3
                colorFondo = colorNieto

            Case 4
                colorFondo = colorBisNieto

            Case Else
                colorFondo = colorBisNieto


        End Select


        Dim c As Control
        For Each c In contenedor.Controls

            On Error Resume Next

            If TypeOf c Is LineaHorizontal.LineaHorizontal Or TypeOf c Is LineaVertical.LineaVertical Then
                colores = Split(colorZoom2, “,”)


            Else

                If c.Name <> "btn_guardar" And c.Name <> "BtnNuevo" And c.Name <> "btn_eliminar" Then
                    If c.HasChildren Then

                        ' Each level down adds one, so nivel grows with nesting depth.
                        AplicarColorHijos(c, nivel + 1)
                    End If
                End If
                If Not c.Tag.ToString.Contains("NoColoreable") Then
                    If TypeOf c Is Panel Or TypeOf c Is GroupBox Then
                        ' Only "pieres" is special here; a nested "cabecera" panel takes the level
                        ' colour.
                        If InStr(LCase(c.Name), "pieres", CompareMethod.Binary) > 0 Then
                            colores = Split(colorBarras, “,”)

                        Else

                            colores = Split(colorFondo, “,”)
                        End If

                    ElseIf TypeOf c Is TextBox Or TypeOf c Is ListBox Or TypeOf c Is ComboBox Or TypeOf c Is ProgressBar Or TypeOf c Is MaskedTextBox Or TypeOf c Is NumericUpDown Then
                        colores = Split(colorTextBox, “,”)

                    ElseIf TypeOf c Is Label Or TypeOf c Is CheckBox Or TypeOf c Is RadioButton Or TypeOf c Is TrackBar Then
                        colores = Split(colorLetra, “,”)

                    ElseIf TypeOf c Is Button Then

                        If c.Name = "BtnNuevo" Then
                            colores = Split(colorZoom1, “,”)
                        ElseIf c.Name = "btn_guardar" Then
                            colores = Split(colorZoom2, “,”)
                        ElseIf c.Name = "btn_eliminar" Then
                            colores = Split(colorZoom3, “,”)
                        ElseIf c.Name = "btn_nuevawin" Then
                            colores = Split(colorZoom4, “,”)
                        Else

                            colores = Split(colorFondoBoton, “,”) ' en caso de que llegue a haber otro boton
                        End If


                        c.Enabled = True

                        If restricciones.Contains(c.Name) Then
                            c.Enabled = False
                        End If
                    End If


                    If TypeOf c Is DateTimePicker Then


                        If restricciones.Contains(c.Name) Then
                            c.Enabled = False
                        End If
                    End If
                    If TypeOf c Is Label Then

                        If c.BackColor = contenedor.BackColor Then

                            c.ForeColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        Else

                            c.ForeColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        End If

                    ElseIf TypeOf c Is CheckBox Or TypeOf c Is RadioButton Or TypeOf c Is TrackBar Then


                        c.BackColor = Color.Transparent
                        c.ForeColor = Color.FromArgb(colores(0), colores(1), colores(2))


                    ElseIf TypeOf c Is DataGridView Then


                        Dim g As DataGridView = c

                        colores = Split(colorZoom2, “,”)
                        g.BackgroundColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        colores = Split(colorZoom1, “,”)

                        g.ColumnHeadersDefaultCellStyle.BackColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        colores = Split(colorZoom3, “,”)

                        g.DefaultCellStyle.SelectionBackColor = Color.FromArgb(colores(0), colores(1), colores(2))
                        g.DefaultCellStyle.SelectionForeColor = Color.Black

                    ElseIf TypeOf c Is MonthCalendar Then
                        Dim m As MonthCalendar = c

                        colores = Split(colorTextBox, “,”)

                        m.BackColor = Color.FromArgb(colores(0), colores(1), colores(2))

                        colores = Split(colorBarras, “,”)

                        m.TitleBackColor = Color.FromArgb(colores(0), colores(1), colores(2))
                    Else

                        If TypeOf c Is PictureBox Then

                            c.BackColor = Color.Transparent

                        Else

                            c.BackColor = Color.FromArgb(colores(0), colores(1), colores(2))

                            If TypeOf c Is Button Then
                                Dim Boton As Button = c
                                Boton.FlatAppearance.BorderColor = Color.FromArgb(coloresMarco(0), coloresMarco(1), coloresMarco(2))
                            End If
                        End If

                    End If
                    If TypeOf c Is PictureBox Then

                        If c.Name = "LogoFrame2" Then
                            Dim Picture As PictureBox = c
                            Dim accesoBD As New ConexionNet(conexionDatos)

                            Picture.Image = Nothing

                            Dim dr As DataTableReader = accesoBD.ConsultaBD_DataTableReader("SELECT * FROM empresas")


                            If dr.Read Then

                                If System.IO.File.Exists(IO.Path.Combine(Application.StartupPath, "ArchivosConfiguracion", dr("LogoFrame2"))) Then
                                    Picture.Load(IO.Path.Combine(Application.StartupPath, "ArchivosConfiguracion", dr("LogoFrame2")))

                                End If

                            End If

                        End If
                    End If
                End If
            End If
            ' Captions of nested controls go into the same list that ColorearFormulario saves at
            ' the end.
            If recogerTitulos Then

                RecogerTitulosDeControl(c)

            End If

            On Error GoTo 0

        Next



    End Sub

    ''' <summary>
    ''' Advances the scheme ID, wrapping to 1 after the highest: with ObtenerIndicecol giving 3 and
    ''' MAX(ID) 5 the update writes 4; with 5 or more it writes 1. The new ID goes to rows whose
    ''' disco+proc column contains "Configuraci". Any failure, such as a Null maximum that cannot
    ''' convert to Integer, is swallowed and nothing is written.
    ''' </summary>
    Public Sub AumentarIndicecol()

        Dim sql As String
        Dim cmd As System.Data.OleDb.OleDbCommand = Nothing
        Dim dr As System.Data.DataTableReader = Nothing
        Dim resultado As Integer = 1
        Dim maximo As Integer = ObtenerIndicecol()

        Try

            sql = "SELECT max(ID) from CONFIGURACION_COLOREARAS"
            Dim DA As New OleDb.OleDbDataAdapter(sql, conexionDatos)
            Dim DT As New DataTable
            DA.Fill(DT)
            dr = DT.CreateDataReader

            If dr.Read Then
                resultado = dr.GetValue(0)
            End If

            If maximo >= resultado Then
                maximo = 0

            End If

            ' maximo + 1 is evaluated before the concatenation because + binds tighter than &.
            sql = "UPDATE CONFIGURACION_COLOREARAS SET ID= " & maximo + 1 & " WHERE " & discoActual & procActual & " LIKE '%Configuraci%'"
            cmd = New OleDb.OleDbCommand(sql, conexionDatos)
            cmd.ExecuteNonQuery()

        Catch ex As Exception

        End Try

        If Not cmd Is Nothing Then cmd.Dispose()
        If Not dr Is Nothing Then dr.Close()


    End Sub

    ''' <summary>
    ''' The listed zoom and file menu names are excluded. A grid contributes each non-empty column
    ''' header, any other control its Text; only the control itself is read, its children being
    ''' reached through the colouring recursion.
    ''' </summary>
    Private Sub RecogerTitulosDeControl(elemento As Control)

        If elemento.Name = "ZoomabarcoToolStripMenuItem" _
            Or elemento.Name = "ZoomMargenesToolStripMenuItem" _
            Or elemento.Name = "ZoomAltodelaPaginaToolStripMenuItem" _
            Or elemento.Name = "Zoom100_ToolStripMenuItem" _
            Or elemento.Name = "ZoomAltodeloscontenidosToolStripMenuItem" _
            Or elemento.Name = "ZoomAnchodelapaginaToolStripMenuItem" _
            Or elemento.Name = "ZoomDosPaginasToolStripMenuItem" _
            Or elemento.Name = "Zoom150_ToolStripMenuItem" _
            Or elemento.Name = "Zoom200_ToolStripMenuItem" _
            Or elemento.Name = "Zoom500_ToolStripMenuItem" _
            Or elemento.Name = "ArchivoToolStripMenuItem" Then

        Else


            If TypeOf elemento Is DataGridView Then
                Dim DGV As DataGridView = elemento
                Dim c As DataGridViewColumn
                For Each c In DGV.Columns
                    If c.HeaderText.Length > 0 Then EscribirTitulo(c.HeaderText)
                Next
            Else
                If elemento.Text.Length > 0 Then EscribirTitulo(elemento.Text)

            End If


        End If


    End Sub

    Private Sub EscribirTitulo(ByVal titulo As String)

        ' Single-character captions, and those with no letter or digit, are ignored.
        If titulo.Length > 1 Then

            ' The pattern accepts ASCII letters, digits, Spanish accented vowels and ñ; the
            ' lowered text is tested but the original caption is stored, e.g. "Total:" is kept as
            ' "Total:" while "--" is dropped.
            Dim r As New System.Text.RegularExpressions.Regex("([a-záéíóúñ0-9A-ZÁÉÍÓÚÑ])+")
            Dim mc As System.Text.RegularExpressions.MatchCollection = r.Matches(LCase(titulo)) ‘aqui lo pasamos en minuscula para que la reconozca

            If Not mc.Count <= 0 Then
                titulos.Add(titulo)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes collected captions to coloreartitulossql with consecutive ids starting after the
    ''' current MAX(id), a Null maximum starting at 1. Each caption is cut to 255 characters, spaces
    ''' become underscores and apostrophes are removed, and it is inserted only if no row has that
    ''' Titulo, e.g. "Fecha de alta" is stored as "Fecha_de_alta". Resume Next covers the whole
    ''' routine, so a failing query or insert skips that statement and the loop carries on.
    ''' </summary>
    Private Sub GuardarTitulos()

        On Error Resume Next
        Dim indicador As Long = 1
        Dim dr As System.Data.DataTableReader


        Dim accesoBD As New ConexionNet(conexionDatos)
        dr = accesoBD.ConsultaBD_DataTableReader("SELECT MAX(id) FROM coloreartitulossql")

        If dr.Read Then

            indicador = IIf(IsDBNull(dr(0)), 0, dr(0)) + 1


        End If

        dr.Close()


        For Each t As String In titulos

            If t.Length > 1 Then
                If t.Length > 255 Then
                    t = t.Substring(0, 255) 'nos aseguramos que el campo sea de un tamaño y no de mas
                End If
                If t.Contains(" ") Then
                    t = t.Replace(" ", "_")

                End If

                ' The lookup strips apostrophes the same way as the insert, so the duplicate check
                ' compares the stored form.
                dr = accesoBD.ConsultaBD_DataTableReader("SELECT * FROM coloreartitulossql WHERE Titulo = '" & Replace(t, "'", "") & "'")


                If Not dr.Read Then

                    dr.Close()

                    accesoBD.GrabacionBD("INSERT INTO coloreartitulossql VALUES (" & indicador & ", '" & Replace(t, "'", "") & "');")

                    indicador = indicador + 1

                End If

            End If
        Next

        ' Cleared even after errors, so later ColorearFormulario calls on this instance stop
        ' collecting.
        recogerTitulos = False


        On Error GoTo 0



    End Sub

    ''' <summary>
    ''' Looks the caller name up in coloreartitulossql, escaping apostrophes by doubling them. If
    ''' found returns False; otherwise inserts the name as a Titulo, leaving the id to the table,
    ''' and returns True. Because captions share this table, a caller name equal to a stored caption
    ''' counts as already seen.
    ''' </summary>
    Private Function EsLlamadorNuevo() As Boolean


        Dim resultado As Boolean = True
        Dim accesoBD As New ConexionNet(conexionDatos)


        Dim dr As DataTableReader = accesoBD.ConsultaBD_DataTableReader("SELECT * FROM coloreartitulossql WHERE Titulo = '" & Replace(llamadorActual, "'", "''") & "'")

        If dr.Read Then

            resultado = False

        Else

            accesoBD.GrabacionBD("INSERT INTO coloreartitulossql (Titulo) VALUES ('" & Replace(llamadorActual, "'", "''") & "');")

        End If

        Return resultado

    End Function

    ''' <summary>
    ''' Sets the fore colour of Labels directly inside the panel only; labels in nested containers
    ''' are not reached.
    ''' </summary>
    Public Sub CambiarColorLetra(frame As Panel, col As Color)


        For Each h As Control In frame.Controls
            If TypeOf h Is Label Then
                h.ForeColor = col
            End If
        Next


    End Sub

End Class
End Namespace
