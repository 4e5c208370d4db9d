' Translates the texts of a form's controls by looking each one up in the sis_idiomas table
' through a ConexionNet object built from the given connection. Both public entry points create
' objIdiomas, then walk the control tree: containers are descended into recursively, and leaf
' controls and DataGridViews have their text or column headers replaced. A text with no matching
' row keeps its original value.
Imports System.Data.OleDb
Imports System.Windows

Namespace UtilidadesNet
Public Class IdiomasNet

    ''' <summary>
    ''' Shared by every lookup; it must be created by a public entry point before tSetHijos or
    ''' tSetHijC run.
    ''' </summary>
    Private objIdiomas As ConexionNet

    Public Sub TraducirFormulario(ByVal Conexion As OleDbConnection, ByRef form As Form)
        ' Si tiene hijos seteamos sus Caption
        Dim c As Control
        objIdiomas = New ConexionNet(Conexion)
        For Each c In form.Controls
            ' With this, an error on one control is skipped and the loop moves on to the next
            ' control.
            On Error Resume Next
            ' A DataGridView counts as a leaf even with children, so that its column headers are
            ' translated.
            If c.HasChildren And Not TypeOf c Is DataGridView Then
                tSetHijos(c)
            Else
                tSetHijC(c)
            End If
            On Error GoTo 0
        Next

    End Sub
    Private Sub tSetHijos(ByRef c As Control)
        '' Si el control contiene hijos seteamos sus Caption
        Dim tControl As Control
        For Each tControl In c.Controls
            On Error Resume Next
            If tControl.HasChildren And Not TypeOf tControl Is DataGridView Then
                tSetHijos(tControl)
            Else
                tSetHijC(tControl)
            End If
            On Error GoTo 0
        Next
    End Sub

    ''' <summary>
    ''' The recursion starts at the given control's children, so that control's own Text is not
    ''' translated.
    ''' </summary>
    Public Sub TraducirPrincipalWindows8(ByVal Conexion As OleDbConnection, ByRef form As Control)

        ' Si tiene hijos seteamos sus Caption
        objIdiomas = New ConexionNet(Conexion)
        tSetHijos(form)
    End Sub

    Private Sub tSetHijC(ByVal c As Control)
        '' Settea el texto de los objetos con caption
        If c.Name = "DateCalendar1" Or c.Name = "vcWebBrowser" Or c.Name = "vcPopup2" Or
       c.Name = "tvAdmin" Or c.Name = "Pic" Or c.Name = "vcPopup1" Or c.Name = "LineaVertical" Or c.Name = "LineaHorizontal" Then
        Else
            If TypeOf c Is DataGridView Then
                Dim grid As DataGridView = c
                For Each columna As DataGridViewColumn In grid.Columns
                    ' Empty headers are skipped, so no query runs for them.
                    If columna.HeaderText.Length > 0 Then
                        columna.HeaderText = GetTexto(columna.HeaderText)
                    End If

                Next
            Else
                If c.Text.Length > 0 Then
                    c.Text = GetTexto(c.Text)
                End If
            End If
        End If

    End Sub

    Private Function GetTexto(ByVal Cadena As String) As String
        Dim aux As String
        aux = Cadena
        Dim rs As DataTableReader

        rs = objIdiomas.ConsultaBD_DataTableReader("SELECT " _
                            + " sis_idiomas.textoIdioma" _
                            + " FROM" _
                            + " sis_idiomas" _
                            + " WHERE" _
                            + " sis_idiomas.textoOriginal = '" + Replace(Cadena, "'", "''") + "'" _
                            + " ")

        ' Only the first matching row is used.
        If rs.Read Then
            aux = rs.Item("textoIdioma")
        End If
        rs.Close()
        Return aux
    End Function

End Class
End Namespace
