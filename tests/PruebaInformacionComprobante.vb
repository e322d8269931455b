Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarInformacionComprobante y ConsultarComprobanteIndividual sobre facturas (serie F221)
''' registradas y dadas de baja por el servicio.
''' </summary>
Public Class PruebaInformacionComprobante

    Private Shared Function Individual(tipoConsulta As Integer, numero As String) As XmlElement
        Return Llamar("ConsultarComprobanteIndividual", "<oENconsulta>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa & "</RucEmpresa><TipoConsulta>" & tipoConsulta &
            "</TipoConsulta><NComprobante><TipoComprobante>01</TipoComprobante><Serie>F221</Serie><Numero>" & numero & "</Numero>" &
            "<IdComprobanteCliente>221</IdComprobanteCliente></NComprobante></oENconsulta><Cadena></Cadena>")
    End Function

    ' Para dos facturas, el hash y el código de barras son los que devolvió Registrar.
    <Fact>
    Public Sub DevuelveElHashYElCodigoDeBarrasQueDioElRegistro()
        For i = 1 To 2
            Dim registro As XmlElement = Nothing
            Dim numero = RegistrarFactura("F221", registro)
            Dim respuesta = Llamar("ConsultarInformacionComprobante", "<oENPeticion>" & Autenticacion() & "<CodigoBarra>true</CodigoBarra><CodigoHash>true</CodigoHash>" &
                "<numero>" & numero & "</numero><serie>F221</serie><TipoComprobante>01</TipoComprobante><RucEmisor>" & RucEmpresa & "</RucEmisor></oENPeticion>")
            Assert.Equal("0", Valor(respuesta, "codigorespuesta"))
            Assert.Equal("Proceso correctamente", Valor(respuesta, "descripcionrespuesta"))
            Assert.NotEqual("", Valor(registro, "CodigoHash"))
            Assert.Equal(Valor(registro, "CodigoHash"), Valor(respuesta, "CodigoHash"))
            Assert.Equal(Convert.FromBase64String(Valor(registro, "CodigoBarras")), Convert.FromBase64String(Valor(respuesta, "Codigobarra")))
        Next
    End Sub

    <Fact>
    Public Sub SinPedirNingunCodigoRespondeMenosCinco()
        Dim respuesta = Llamar("ConsultarInformacionComprobante", "<oENPeticion>" & Autenticacion() & "<CodigoBarra>false</CodigoBarra><CodigoHash>false</CodigoHash>" &
            "<numero>1</numero><serie>F221</serie><TipoComprobante>01</TipoComprobante><RucEmisor>" & RucEmpresa & "</RucEmisor></oENPeticion>")
        Assert.Equal("-5", Valor(respuesta, "codigorespuesta"))
        Assert.Equal("No ha realizado ninguna peticion de codigo de barra o codigo Hash", Valor(respuesta, "descripcionrespuesta"))
    End Sub

    ' Una factura registrada (aún sin enviar a SUNAT) y otra dada de baja.
    <Fact>
    Public Sub DevuelveElEstadoDeUnaFacturaRegistradaYDeUnaDadaDeBaja()
        Dim registro As XmlElement = Nothing
        Dim registrada = RegistrarFactura("F221", registro)
        Dim respuesta = Individual(1, registrada)
        Assert.Equal("", Valor(respuesta, "Cadena"))
        Assert.Equal("2", Valor(respuesta, "Respuesta"))
        Assert.Equal("Comprobante pendiente de envio a SUNAT", Valor(respuesta, "DescripcionRespuesta"))
        Assert.Equal(registrada, Valor(respuesta, "Numero"))
        Assert.Equal("221", Valor(respuesta, "IdDocumentoCliente"))

        Dim anulada = RegistrarFactura("F221", registro)
        Dim hoy = Date.Today
        Assert.Equal("true", Valor(Llamar("RegistrarComunicacionBaja", ComunicacionBaja(hoy.ToString("yyyy-MM-dd"), hoy.ToString("yyyy-MM-dd"),
            DocumentoBaja(1, "01", "F221", anulada))), "RegistrarComunicacionBajaResult"))
        respuesta = Individual(1, anulada)
        Assert.Equal("3", Valor(respuesta, "Respuesta"))
        Assert.StartsWith("Comprobante dado de baja en la comunicacion RA-" & hoy.ToString("yyyyMMdd") & "-", Valor(respuesta, "DescripcionRespuesta"))
        Assert.Equal(anulada, Valor(respuesta, "Numero"))
    End Sub

    <Fact>
    Public Sub UnNumeroNoRegistradoRespondeMenosDos()
        Dim respuesta = Individual(1, "99999999")
        Assert.Equal("-2", Valor(respuesta, "Respuesta"))
        Assert.Equal("Error: Comprobante No Existe", Valor(respuesta, "Cadena"))
    End Sub

    <Fact>
    Public Sub ElTipoDeConsultaCincoRespondeMenosTres()
        Dim respuesta = Individual(5, "1")
        Assert.Equal("-3", Valor(respuesta, "Respuesta"))
        Assert.Equal("Parametro Comprobante , solo acepta los valores de busqueda por : 1(Comprobante) 2(Resumen Diario) y 3 (Comunicacion Baja)", Valor(respuesta, "Cadena"))
    End Sub
End Class
