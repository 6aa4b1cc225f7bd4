' Calls comint on the running service (bash run.sh test) by HTTP POST, as a caller does.
Public Class CompraTests

    Private Shared ReadOnly Cliente As New HttpClient()

    Private Shared Function Comprar(secuencia As Integer, tieneTarjeta As String, correo As String) As String
        Dim campos As New Dictionary(Of String, String) From {
            {"teatro", "1"}, {"secuencia", secuencia.ToString()}, {"can_entradas", "2"}, {"tarifa", "5"},
            {"tiene_tarjeta", tieneTarjeta}, {"correo", correo}, {"autorizacion_visa", "A1"},
            {"referencia", "1"}, {"sec_papaya", "1"}, {"monedapago", "USD"}, {"fecha_funcion", ""}, {"total_compra", "10"}}
        Dim respuesta = Cliente.PostAsync("http://127.0.0.1:8080/compra.asmx/comint", New FormUrlEncodedContent(campos)).Result
        Dim texto = respuesta.Content.ReadAsStringAsync().Result
        Assert.True(respuesta.IsSuccessStatusCode, texto)
        Return XDocument.Parse(texto).Root.Element("Respuesta").Value
    End Function

    Private Shared Function NuevaSecuencia() As Integer
        Return Random.Shared.Next(1, Integer.MaxValue)
    End Function

    <Fact>
    Public Sub NuevaCompraEsExitosa()
        Assert.Equal("Exitosa", Comprar(NuevaSecuencia(), "N", ""))
    End Sub

    <Fact>
    Public Sub MismaSecuenciaElMismoDiaEsFallida()
        Dim secuencia = NuevaSecuencia()
        Comprar(secuencia, "N", "")
        Assert.Equal("Fallida", Comprar(secuencia, "N", ""))
    End Sub

    <Fact>
    Public Sub CompraConTarjetaEliteEsExitosa()
        Assert.Equal("Exitosa", Comprar(NuevaSecuencia(), "S", "elite@example.com"))
    End Sub

End Class
