<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh SQLite file a test, made from the library's schema through the stand-in provider.
''' </summary>
Public Module BaseDatos

    Public Function NuevaBaseDatos(Optional ByVal nombre As String = "prueba") As OleDbConnection
        Dim ruta As String = IO.Path.Combine(IO.Path.GetTempPath(), nombre & "_" & Guid.NewGuid().ToString("N") & ".db")
        Dim conexion As New OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" & ruta)
        conexion.Open()
        Ejecutar(conexion, IO.File.ReadAllText(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "UtilidadesNet", "UtilidadesNet.sql")))
        Return conexion
    End Function

    Public Sub Ejecutar(ByVal conexion As OleDbConnection, ByVal sql As String, ByVal ParamArray valores() As Object)
        Using comando As New OleDbCommand(sql, conexion)
            For Each valor As Object In valores
                comando.Parameters.AddWithValue("?", valor)
            Next
            comando.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' The first column of every row the query returns, read late-bound.
    ''' </summary>
    Public Function Leer(ByVal conexion As OleDbConnection, ByVal sql As String) As List(Of Object)
        Dim filas As New List(Of Object)
        Dim bd As Object = New ConexionNet(conexion)
        Dim dr As Object = bd.ConsultaBD_DataTableReader(sql)
        While dr.Read()
            filas.Add(dr(0))
        End While
        Return filas
    End Function

End Module
