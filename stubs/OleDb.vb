' Stand-in OLE DB provider. Mono does not implement System.Data.OleDb, so off Windows this file is
' compiled into the library in its place: the file named by "Data Source=" is opened as a SQLite
' database through Mono.Data.Sqlite, and each statement runs there as given.
Imports Mono.Data.Sqlite

Namespace System.Data.OleDb
Public Class OleDbConnection

    Friend ReadOnly Sqlite As SqliteConnection

    Public ReadOnly Property DataSource As String

    Public Sub New(ByVal connectionString As String)
        For Each parte As String In connectionString.Split(";"c)
            Dim igual As Integer = parte.IndexOf("="c)
            If igual > 0 AndAlso parte.Substring(0, igual).Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase) Then
                DataSource = parte.Substring(igual + 1).Trim()
            End If
        Next
        Sqlite = New SqliteConnection("Data Source=" & DataSource)
    End Sub

    Public Sub Open()
        Sqlite.Open()
    End Sub

    Public Sub Close()
        Sqlite.Close()
    End Sub

    ''' <summary>
    ''' SQLite has no CONVERT(date, ...), the one SQL Server form that the library sends.
    ''' </summary>
    Friend Shared Function ComoSqlite(ByVal sql As String) As String
        Return sql.Replace("CONVERT(date,FECHA)", "date(FECHA)")
    End Function
End Class

Public Class OleDbCommand
    Implements IDisposable

    Private ReadOnly comando As New SqliteCommand()

    Public ReadOnly Property Parameters As New OleDbParameterCollection(comando.Parameters)

    Public Sub New(ByVal sql As String, ByVal conexion As OleDbConnection)
        comando.CommandText = OleDbConnection.ComoSqlite(sql)
        comando.Connection = conexion.Sqlite
    End Sub

    ''' <summary>
    ''' As in OLE DB, the connection must already be open: SQLite throws InvalidOperationException
    ''' otherwise.
    ''' </summary>
    Public Function ExecuteNonQuery() As Integer
        Return comando.ExecuteNonQuery()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        comando.Dispose()
    End Sub
End Class

Public Class OleDbParameterCollection

    Private ReadOnly parametros As SqliteParameterCollection

    Friend Sub New(ByVal parametros As SqliteParameterCollection)
        Me.parametros = parametros
    End Sub

    ''' <summary>
    ''' OLE DB binds "?" placeholders by position, so the name is not handed on.
    ''' </summary>
    Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
        parametros.Add(New SqliteParameter() With {.Value = value})
    End Sub
End Class

Public Class OleDbDataAdapter

    Private ReadOnly adaptador As SqliteDataAdapter

    Public Sub New(ByVal sql As String, ByVal conexion As OleDbConnection)
        adaptador = New SqliteDataAdapter(OleDbConnection.ComoSqlite(sql), conexion.Sqlite)
    End Sub

    ''' <summary>
    ''' Opens a closed connection for the query and closes it again, as OLE DB's adapter does.
    ''' </summary>
    Public Function Fill(ByVal tabla As DataTable) As Integer
        Return adaptador.Fill(tabla)
    End Function
End Class
End Namespace
