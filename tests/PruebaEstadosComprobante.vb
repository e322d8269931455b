Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarComprobanteResumen (boletas B231 en un resumen registrado por RegistrarResumen) y
''' ConsultaDetalleEstadosComprobante (facturas F231 registradas, otorgadas y dadas de baja por el
''' servicio). La respuesta de SUNAT, que ningún método web escribe, la deja PruebaEstadosComprobante.sql.
''' </summary>
Public Class PruebaEstadosComprobante

    ''' <summary>
    ''' Queries the daily summary that contains boleta serie-numero, with type 03 fixed. The tests
    ''' expect a series that does not start with B to be refused.
    ''' </summary>
    Private Shared Function Resumen(serie As String, numero As String) As XmlElement
        Return Llamar("ConsultarComprobanteResumen", "<enConsultarResumen>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>03</TipoComprobante>" &
            "<Serie>" & serie & "</Serie><Numero>" & numero & "</Numero></enConsultarResumen>")
    End Function

    ''' <summary>
    ''' Friend so other test classes can reuse it; PruebaInformacionComprobante calls it with serie
    ''' F221. Type 01 is fixed.
    ''' </summary>
    Friend Shared Function Estados(numero As String, Optional serie As String = "F231") As XmlElement
        Return Llamar("ConsultaDetalleEstadosComprobante", "<enConsultaIndividual>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante>" &
            "<Serie>" & serie & "</Serie><Numero>" & numero & "</Numero></enConsultaIndividual>")
    End Function

    ' La boleta B231-3 está en el resumen de B231 1-5 que se acaba de registrar: se devuelven su código y sus fechas.
    <Fact>
    Public Sub DevuelveElResumenQueIncluyeLaBoleta()
        ' A fresh correlativo keeps the RC code unique across runs. The summary dated 2033-02-03
        ' and generated 2033-02-04 is therefore expected as RC-20330204-correlativo.
        Dim correlativo = NumeroNuevo()
        ' One line covers B231 numbers 1 to 5, with 500.00 plus 90.00 making 590.00.
        Assert.Equal("true", Valor(Llamar("RegistrarResumen", ResumenDiario("2033-02-03", "2033-02-04", correlativo, 231,
            LineaResumen("B231", 1, 5, "500.00", "90.00", "590.00"))), "RegistrarResumenResult"))

        ' 3 is inside the 1 to 5 range just registered, so the summary is found with Estado P.
        Dim respuesta = Resumen("B231", "3")
        Assert.Equal("0", Valor(respuesta, "Codigo"))
        Assert.Equal("P", Valor(respuesta, "Estado"))
        Dim consolidado = Parte(respuesta, "Resumen")
        Assert.Equal("RC-20330204-" & correlativo, Valor(consolidado, "Codigo"))
        Assert.StartsWith("2033-02-03T00:00:00", Valor(consolidado, "FechaEmision"))
        Assert.StartsWith("2033-02-04T00:00:00", Valor(consolidado, "FechaGeneracion"))
    End Sub

    <Fact>
    Public Sub UnaBoletaEnNingunResumenRespondeOnce()
        ' 99999999 lies outside any registered range, which gives Codigo 11 and no Resumen
        ' element.
        Dim respuesta = Resumen("B231", "99999999")
        Assert.Equal("11", Valor(respuesta, "Codigo"))
        Assert.Equal("El comprobante B231-99999999 no se encuentra incluido en ningun resumen diario.", Valor(respuesta, "Mensaje"))
        Assert.Equal(0, respuesta.GetElementsByTagName("Resumen", Ns).Count)
    End Sub

    ' Una factura registrada, otorgada y aceptada por SUNAT: sus tres estados.
    <Fact>
    Public Sub DevuelveLosEstadosDeUnaFacturaOtorgadaYAceptada()
        Dim numero = RegistrarFactura("F231")
        ' Resultado 1 means the single number sent was granted.
        Assert.Equal("1", Valor(Otorgar("F231", "2031-07-08T09:10:11", numero), "Resultado"))
        ' Runs after registering because the seed is keyed on this numero. It writes the SUNAT
        ' answer with the given description.
        CargarSql("PruebaEstadosComprobante.sql", "serie", "F231", "numero", numero, "descripcion", "La Factura numero F231-" & numero & ", ha sido aceptada")

        Dim respuesta = Estados(numero)
        Assert.Equal("0", Valor(respuesta, "Codigo"))
        Dim otorgado = Parte(respuesta, "Otorgado")
        Assert.Equal("true", Valor(otorgado, "Activo"))
        Assert.StartsWith("2031-07-08T09:10:11", Valor(otorgado, "FechaOtorgado"))
        Assert.Equal("false", Valor(Parte(respuesta, "Leido"), "Activo"))
        Assert.Equal("false", Valor(Parte(respuesta, "Rechazo"), "Activo"))
        Dim sunat = Parte(respuesta, "EstadoSUNAT")
        Assert.Equal("ACEPTADO", Valor(sunat, "EstadoSUNAT"))
        Assert.Equal("La Factura numero F231-" & numero & ", ha sido aceptada", Valor(sunat, "MensajeEstado"))
        ' The transmission state is E and CodigoComunicado is empty, since no baja was filed for
        ' this invoice.
        Dim transmision = Parte(respuesta, "EstadoTransmision")
        Assert.Equal("E", Valor(transmision, "EstadoTransmision"))
        Assert.Equal("", Valor(transmision, "CodigoComunicado"))
    End Sub

    ' Una factura dada de baja: su comunicación de baja y el motivo.
    <Fact>
    Public Sub DevuelveLaBajaDeUnaFacturaAnulada()
        Dim numero = RegistrarFactura("F231")
        ' Date.Today is read once, so the request dates, the expected RA prefix and FechaEstado
        ' all use the same day.
        Dim hoy = Date.Today
        ' The fifth DocumentoBaja argument is the reason, expected back as MotivoBaja.
        Assert.Equal("true", Valor(Llamar("RegistrarComunicacionBaja", ComunicacionBaja(hoy.ToString("yyyy-MM-dd"), hoy.ToString("yyyy-MM-dd"),
            DocumentoBaja(1, "01", "F231", numero, "ERROR EN EL RUC DEL CLIENTE"))), "RegistrarComunicacionBajaResult"))

        Dim respuesta = Estados(numero)
        Assert.Equal("0", Valor(respuesta, "Codigo"))
        ' With no SUNAT answer, the SUNAT state is PENDIENTE while the transmission state is
        ' already B with the RA code.
        Assert.Equal("PENDIENTE", Valor(Parte(respuesta, "EstadoSUNAT"), "EstadoSUNAT"))
        Dim transmision = Parte(respuesta, "EstadoTransmision")
        Assert.Equal("B", Valor(transmision, "EstadoTransmision"))
        Assert.StartsWith("RA-" & hoy.ToString("yyyyMMdd") & "-", Valor(transmision, "CodigoComunicado"))
        Assert.Equal("ERROR EN EL RUC DEL CLIENTE", Valor(transmision, "MotivoBaja"))
        Assert.StartsWith(hoy.ToString("yyyy-MM-dd"), Valor(transmision, "FechaEstado"))
    End Sub

    <Fact>
    Public Sub UnaSerieQueNoEmpiezaConBRespondeDiez()
        ' F001 does not start with B, which gives Codigo 10.
        Dim respuesta = Resumen("F001", "1")
        Assert.Equal("10", Valor(respuesta, "Codigo"))
        Assert.Equal("La serie del comprobante debe iniciar con la letra B.", Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub UnNumeroDeNueveDigitosRespondeNueve()
        ' Nine digits exceed the eight allowed, which gives Codigo 9.
        Dim respuesta = Estados("123456789")
        Assert.Equal("9", Valor(respuesta, "Codigo"))
        Assert.Equal("El número del comprobante debe constar como máximo de 8 dígitos.", Valor(respuesta, "Mensaje"))
    End Sub
End Class
