Imports System.Data.OleDb

Namespace UtilidadesNet
''' <summary>
''' Runs the library's SQL on the open connection that the calling program hands in. Errors
''' propagate as OleDb raises them.
''' </summary>
Public Class ConexionNet

    Private conexionDatos As OleDbConnection

    Public Sub New(ByVal Conexion As OleDbConnection)
        conexionDatos = Conexion
    End Sub

    ''' <summary>
    ''' The whole result is read into a DataTable, so the reader needs no open connection.
    ''' </summary>
    Public Function ConsultaBD_DataTableReader(ByVal sql As String) As DataTableReader
        Dim tabla As New DataTable
        Dim adaptador As New OleDbDataAdapter(sql, conexionDatos)
        adaptador.Fill(tabla)
        Return tabla.CreateDataReader
    End Function

    ''' <summary>
    ''' Returns the number of rows the statement changed.
    ''' </summary>
    Public Function GrabacionBD(ByVal sql As String) As Integer
        Using comando As New OleDbCommand(sql, conexionDatos)
            Return comando.ExecuteNonQuery()
        End Using
    End Function

    ''' <summary>
    ''' asignaciones is a SET list that ends in ", ". Only tabla, asignaciones and condicion are
    ''' used; the other arguments are passed by the callers and not needed here.
    ''' </summary>
    Public Function Update_BD_Local(ByVal tabla As String, ByVal asignaciones As String, ByVal campoId As String,
                                    ByVal opcion1 As Boolean, ByVal condicion As String, ByVal opcion2 As Boolean,
                                    ByVal texto1 As String, ByVal texto2 As String, ByVal texto3 As String,
                                    ByVal numero As Integer) As Integer
        Return GrabacionBD("UPDATE " & tabla & " SET " & asignaciones.TrimEnd(","c, " "c) & " WHERE " & condicion)
    End Function

End Class
End Namespace
