' Calls comint on the running service (bash run.sh test) by HTTP POST, as a caller does.
Public Class CompraTests

    ''' <summary>
    ''' One client is shared by every test, so all requests reuse the same instance.
    ''' </summary>
    Private Shared ReadOnly Cliente As New HttpClient()

    Private Shared Function Enviar(teatro As String, secuencia As Integer, tieneTarjeta As String, correo As String) As HttpResponseMessage
        ' Only theatre, sequence, card flag and email vary per call; every other form field is
        ' fixed, so each purchase is two tickets at rate 5 with total 10.
        Dim campos As New Dictionary(Of String, String) From {
            {"teatro", teatro}, {"secuencia", secuencia.ToString()}, {"can_entradas", "2"}, {"tarifa", "5"},
            {"tiene_tarjeta", tieneTarjeta}, {"correo", correo}, {"autorizacion_visa", "A1"},
            {"referencia", "1"}, {"sec_papaya", "1"}, {"monedapago", "USD"}, {"fecha_funcion", ""}, {"total_compra", "10"}}
        ' Blocks on .Result and returns the response without checking its status, so callers can
        ' assert on failures.
        Return Cliente.PostAsync("http://127.0.0.1:8080/compra.asmx/comint", New FormUrlEncodedContent(campos)).Result
    End Function

    ''' <summary>
    ''' Always buys for theatre "1", fails the test with the body as message on a non-success
    ''' status, and returns the text of the root's Respuesta child.
    ''' </summary>
    Private Shared Function Comprar(secuencia As Integer, tieneTarjeta As String, correo As String) As String
        Dim respuesta = Enviar("1", secuencia, tieneTarjeta, correo)
        Dim texto = respuesta.Content.ReadAsStringAsync().Result
        Assert.True(respuesta.IsSuccessStatusCode, texto)
        Return XDocument.Parse(texto).Root.Element("Respuesta").Value
    End Function

    Private Shared Function NuevaSecuencia() As Integer
        ' The upper bound is exclusive, so sequences range from 1 to Integer.MaxValue - 1.
        Return Random.Shared.Next(1, Integer.MaxValue)
    End Function

    <Fact>
    Public Sub NuevaCompraEsExitosa()
        Assert.Equal("Exitosa", Comprar(NuevaSecuencia(), "N", ""))
    End Sub

    <Fact>
    Public Sub MismaSecuenciaElMismoDiaEsFallida()
        Dim secuencia = NuevaSecuencia()
        ' This first purchase only sets up the duplicate; its result is not checked.
        Comprar(secuencia, "N", "")
        Assert.Equal("Fallida", Comprar(secuencia, "N", ""))
    End Sub

    <Fact>
    Public Sub TeatroDesconocidoNoRecibeOtraRespuesta()
        ' A normal purchase first shows that the service is answering, so the failure below comes
        ' from theatre "999".
        Comprar(NuevaSecuencia(), "N", "")
        Assert.False(Enviar("999", NuevaSecuencia(), "N", "").IsSuccessStatusCode)
    End Sub

    <Fact>
    Public Sub CompraConTarjetaEliteQuedaEnLaFactura()
        Dim secuencia = NuevaSecuencia()
        Assert.Equal("Exitosa", Comprar(secuencia, "S", "elite@example.com"))
        Using conexion As New OdbcConnection("DSN=TEATRO1;UID=score;PWD=<password>;")
            conexion.Open()
            Dim consulta As New OdbcCommand("SELECT elifac FROM datfac WHERE secfac = ?", conexion)
            ' ODBC binds the ? placeholder by position, so the parameter name has no effect.
            consulta.Parameters.AddWithValue("@secfac", secuencia)
            Assert.Equal(1234, CInt(consulta.ExecuteScalar()))
        End Using
    End Sub

End Class
