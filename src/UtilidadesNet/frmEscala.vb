' Closes this form when its exit button is clicked.
Namespace UtilidadesNet
Public Class frmEscala

    Private Sub cmd_Salir_Click(sender As Object, e As EventArgs) Handles cmd_Salir.Click
        Me.Close()
    End Sub
End Class
End Namespace
