''' <summary>
''' Tests IdiomasNet against rows of sis_idiomas, each pairing a source text with its translation.
''' TraducirFormulario walks into panels, changing label and button texts and the column headers of
''' grids at any depth. It leaves texts that have no row, and the control named "Pic", as they were.
''' TraducirPrincipalWindows8 translates the panel's children but not the panel's own text.
''' </summary>
Public Class IdiomasNetTest

    <Fact>
    Public Sub TraducirFormulario_TraduceEtiquetasBotonesYCabeceras()
        Dim conexion = NuevaBaseDatos()
        Ejecutar(conexion, "INSERT INTO sis_idiomas VALUES (?, ?), (?, ?), (?, ?)", "Nombre", "Name", "Guardar", "Save", "Precio", "Price")
        Dim form As New Form
        Dim panel As New Panel
        Dim etiqueta As New Label With {.Text = "Nombre"}
        Dim boton As New Button With {.Text = "Guardar"}
        Dim sinFila As New Label With {.Text = "Otro"}
        Dim pic As New Label With {.Name = "Pic", .Text = "Nombre"}
        Dim grid As New DataGridView
        grid.Columns.Add("precio", "Precio")
        Dim gridEnPanel As New DataGridView
        gridEnPanel.Columns.Add("nombre", "Nombre")
        panel.Controls.AddRange({etiqueta, boton, sinFila, pic, gridEnPanel})
        form.Controls.AddRange({panel, grid})

        Call New IdiomasNet().TraducirFormulario(conexion, form)

        Assert.Equal("Name", etiqueta.Text)
        Assert.Equal("Save", boton.Text)
        Assert.Equal("Price", grid.Columns(0).HeaderText)
        Assert.Equal("Name", gridEnPanel.Columns(0).HeaderText)
        Assert.Equal("Otro", sinFila.Text)
        Assert.Equal("Nombre", pic.Text)
    End Sub

    <Fact>
    Public Sub TraducirPrincipalWindows8_TraduceLosHijosNoElPanel()
        Dim conexion = NuevaBaseDatos()
        Ejecutar(conexion, "INSERT INTO sis_idiomas VALUES (?, ?), (?, ?)", "Nombre", "Name", "Principal", "Main")
        Dim panel As New Panel With {.Text = "Principal"}
        Dim etiqueta As New Label With {.Text = "Nombre"}
        panel.Controls.Add(etiqueta)

        Call New IdiomasNet().TraducirPrincipalWindows8(conexion, panel)

        Assert.Equal("Name", etiqueta.Text)
        Assert.Equal("Principal", panel.Text)
    End Sub

End Class
