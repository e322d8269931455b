Imports System.Diagnostics
Imports Xunit

Public Class PruebaTipoCambio

    Private Shared Function Solicitud(moneda As String, tipoCambio As String, fecha As String) As String
        Return "<oENEnvioTipoCambio>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><CodigoMoneda>" & moneda &
            "</CodigoMoneda><TipoCambio>" & tipoCambio & "</TipoCambio><FechaTipoCambio>" & fecha &
            "T00:00:00</FechaTipoCambio></oENEnvioTipoCambio>"
    End Function

    ''' <summary>Primera columna de la primera fila de la consulta (psql sobre la base del servicio).</summary>
    Private Shared Function Consultar(sql As String) As String
        Dim inicio As New ProcessStartInfo("psql", "-h 127.0.0.1 -U efacturacion -d efacturacion -X -A -t -v ON_ERROR_STOP=1") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        inicio.EnvironmentVariables("PGPASSWORD") = "efacturacion"
        Using proceso = Process.Start(inicio)
            proceso.StandardInput.Write(sql)
            proceso.StandardInput.Close()
            Dim salida = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida.Trim()
        End Using
    End Function

    ' Dos monedas en dos fechas quedan guardadas; la misma moneda y fecha otra vez se rechaza.
    <Fact>
    Public Sub GuardaElTipoDeCambioUnaVezPorMonedaYFecha()
        Dim usd = Llamar("RegistrarTipoCambio", Solicitud("USD", "3.75", "2031-02-10"))
        Dim eur = Llamar("RegistrarTipoCambio", Solicitud("EUR", "4.10", "2031-02-11"))
        Assert.Equal("true", Valor(usd, "RegistrarTipoCambioResult"))
        Assert.Equal("Se registro el tipo de cambio correctamente", Valor(usd, "Cadena"))
        Assert.Equal("true", Valor(eur, "RegistrarTipoCambioResult"))
        Assert.Equal("USD 3.750000 2031-02-10|EUR 4.100000 2031-02-11", Consultar(
            "SELECT string_agg(codmoneda || ' ' || tipocambio || ' ' || fechatipocambio, '|' ORDER BY fechatipocambio) " &
            "FROM maestro.tipocambio WHERE fechatipocambio IN ('2031-02-10', '2031-02-11')"))

        Dim otraVez = Llamar("RegistrarTipoCambio", Solicitud("USD", "3.80", "2031-02-10"))
        Assert.Equal("false", Valor(otraVez, "RegistrarTipoCambioResult"))
        Assert.Equal("Ya existe registrado un tipo de cambio para la fecha indicada", Valor(otraVez, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaUnaMonedaQueLaEmpresaNoTiene()
        Dim respuesta = Llamar("RegistrarTipoCambio", Solicitud("GBP", "4.80", "2031-02-12"))
        Assert.Equal("false", Valor(respuesta, "RegistrarTipoCambioResult"))
        Assert.Equal("La moneda especificada no se encuentra activa o registrada en la base de datos", Valor(respuesta, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaUnTipoDeCambioCero()
        Dim respuesta = Llamar("RegistrarTipoCambio", Solicitud("USD", "0", "2031-02-13"))
        Assert.Equal("false", Valor(respuesta, "RegistrarTipoCambioResult"))
        Assert.Equal(RucEmpresa & " ,el tipo de cambio debe ser mayor a 0", Valor(respuesta, "Cadena"))
    End Sub
End Class
