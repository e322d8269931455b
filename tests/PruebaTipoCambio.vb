Imports Xunit

Public Class PruebaTipoCambio

    ' Dos monedas en dos fechas quedan guardadas; la misma moneda y fecha otra vez se rechaza.
    <Fact>
    Public Sub GuardaElTipoDeCambioUnaVezPorMonedaYFecha()
        ' Uses dates that no other test in this class uses.
        Dim usd = Llamar("RegistrarTipoCambio", SolicitudTipoCambio("USD", "3.75", "2031-02-10"))
        Dim eur = Llamar("RegistrarTipoCambio", SolicitudTipoCambio("EUR", "4.10", "2031-02-11"))
        Assert.Equal("true", Valor(usd, "RegistrarTipoCambioResult"))
        Assert.Equal("Se registro el tipo de cambio correctamente", Valor(usd, "Cadena"))
        Assert.Equal("true", Valor(eur, "RegistrarTipoCambioResult"))
        ' Reads the stored rows back through psql, ordered by date so USD comes first, and expects
        ' rates printed with six decimals.
        Assert.Equal("USD 3.750000 2031-02-10|EUR 4.100000 2031-02-11", Psql(
            "SELECT string_agg(codmoneda || ' ' || tipocambio || ' ' || fechatipocambio, '|' ORDER BY fechatipocambio) " &
            "FROM maestro.tipocambio WHERE fechatipocambio IN ('2031-02-10', '2031-02-11')"))

        ' Same currency and date with a different rate; the rejection message mentions only the
        ' date.
        Dim otraVez = Llamar("RegistrarTipoCambio", SolicitudTipoCambio("USD", "3.80", "2031-02-10"))
        Assert.Equal("false", Valor(otraVez, "RegistrarTipoCambioResult"))
        Assert.Equal("Ya existe registrado un tipo de cambio para la fecha indicada", Valor(otraVez, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaUnaMonedaQueLaEmpresaNoTiene()
        ' GBP is expected to be inactive or unregistered for the company.
        Dim respuesta = Llamar("RegistrarTipoCambio", SolicitudTipoCambio("GBP", "4.80", "2031-02-12"))
        Assert.Equal("false", Valor(respuesta, "RegistrarTipoCambioResult"))
        Assert.Equal("La moneda especificada no se encuentra activa o registrada en la base de datos", Valor(respuesta, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaUnTipoDeCambioCero()
        ' A rate of "0" is rejected; the message starts with the RUC followed by " ,".
        Dim respuesta = Llamar("RegistrarTipoCambio", SolicitudTipoCambio("USD", "0", "2031-02-13"))
        Assert.Equal("false", Valor(respuesta, "RegistrarTipoCambioResult"))
        Assert.Equal(RucEmpresa & " ,el tipo de cambio debe ser mayor a 0", Valor(respuesta, "Cadena"))
    End Sub
End Class
