''' <summary>
''' Checks that frmEscala shows images on its cmd_Salir button and PictureBox1, and that clicking
''' cmd_Salir closes and disposes the form.
''' </summary>
Public Class frmEscalaTest

    <Fact>
    Public Sub frmEscala_ConSusImagenesYAceptarLaCierra()
        Dim form As New frmEscala
        Dim aceptar = CType(form.Controls.Find("cmd_Salir", True)(0), Button)
        Assert.NotNull(aceptar.Image)
        Assert.NotNull(CType(form.Controls.Find("PictureBox1", True)(0), PictureBox).Image)

        ' The form must be visible first, because PerformClick raises Click only when the button
        ' can be selected.
        form.Show()
        aceptar.PerformClick()

        Assert.True(form.IsDisposed)
    End Sub

End Class
