Imports System.Globalization
Imports System.Threading

Public Class Utilidades1NetTest

    ' A key of Chr(1) adds one to every character code that Crypt encodes.
    Private Shared ReadOnly ClaveUno As New String(ChrW(1), 130)

    Private Shared Function SinBaseDatos() As Utilidades1Net
        Return New Utilidades1Net(Nothing, "123", "456", "VENTAS", IO.Path.GetTempPath())
    End Function

    <Fact>
    Public Sub ObtenerFecha_LeeAnioDiaYMesEnHexadecimal()
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        Thread.CurrentThread.CurrentCulture = New CultureInfo("es-ES")
        Try
            Assert.Equal(New Date(2024, 3, 10), SinBaseDatos().ObtenerFecha("180A3"))
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Fact>
    Public Sub Crypt_SustituyeElTextoConUnicode()
        Dim utilidades = SinBaseDatos()
        Assert.Equal("uqg!op!npejgjdbep", utilidades.Crypt("tpf no modificado", ClaveUno))
        Assert.Equal("uqg!op!npejgjdbep", utilidades.Crypt("Precio en €uros  ", ClaveUno))
        Assert.Equal("uqg", utilidades.Crypt("€ab", ClaveUno))
        Assert.Equal("Bcd", utilidades.Crypt("Abc", ClaveUno))
    End Sub

    <Theory>
    <InlineData(1, "1514")>
    <InlineData(2, "1615")>
    <InlineData(3, "1311")>
    <InlineData(4, "1511")>
    <InlineData(0, "8;68:8<57757;")>
    Public Sub Cifras_ReduceElNumIdSegunElNivel(ByVal nivel As Integer, ByVal esperado As String)
        ' The last digit 7 multiplies each block by 3: "3613537022026", then five Crypts add 5.
        Dim utilidades = SinBaseDatos()
        utilidades.NumId = "12345678901234567"
        Assert.Equal(esperado, utilidades.Cifras(ClaveUno, nivel))
    End Sub

End Class
