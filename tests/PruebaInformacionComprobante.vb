Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarInformacionComprobante y ConsultarComprobanteIndividual sobre facturas (serie F221)
''' registradas y dadas de baja por el servicio.
''' </summary>
Public Class PruebaInformacionComprobante

    ''' <summary>
    ''' Builds a query of type tipoConsulta for 01-F221-numero, with IdComprobanteCliente 221 that
    ''' comes back as IdDocumentoCliente. An empty Cadena element follows oENconsulta in the body.
    ''' </summary>
    Private Shared Function Individual(tipoConsulta As Integer, numero As String) As XmlElement
        Return Llamar("ConsultarComprobanteIndividual", "<oENconsulta>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa & "</RucEmpresa><TipoConsulta>" & tipoConsulta &
            "</TipoConsulta><NComprobante><TipoComprobante>01</TipoComprobante><Serie>F221</Serie><Numero>" & numero & "</Numero>" &
            "<IdComprobanteCliente>221</IdComprobanteCliente></NComprobante></oENconsulta><Cadena></Cadena>")
    End Function

    ''' <summary>ConsultarComprobanteIndividual de un resumen diario (2) o una comunicación de baja (3) por su fecha de emisión y el id del cliente.</summary>
    Private Shared Function IndividualPorFecha(tipoConsulta As Integer, fecha As String, idCliente As Integer) As XmlElement
        ' Type 2 selects NResumenDiario with IdConsolidadoCliente; any other value selects
        ' NComunicacionBaja with IdResumenCliente. For example, (2, "2034-02-03", 221) sends
        ' FechaEmision 2034-02-03T00:00:00 inside NResumenDiario with IdConsolidadoCliente 221.
        Dim elemento = If(tipoConsulta = 2, "NResumenDiario", "NComunicacionBaja")
        Dim id = If(tipoConsulta = 2, "IdConsolidadoCliente", "IdResumenCliente")
        Return Llamar("ConsultarComprobanteIndividual", "<oENconsulta>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa & "</RucEmpresa><TipoConsulta>" & tipoConsulta &
            "</TipoConsulta><" & elemento & "><FechaEmision>" & fecha & "T00:00:00</FechaEmision><" & id & ">" & idCliente & "</" & id & "></" & elemento &
            "></oENconsulta><Cadena></Cadena>")
    End Function

    ' Para una factura de la empresa sembrada (PDF417) y otra de una que dibuja QR (PruebaInformacionComprobante.sql), el hash y
    ' el código de barras son los que devolvió Registrar.
    <Fact>
    Public Sub DevuelveElHashYElCodigoDeBarrasQueDioElRegistro()
        CargarSql("PruebaInformacionComprobante.sql")
        ' The SQL adds the second company. For each RUC, every occurrence of the seeded RUC in the
        ' invoice XML is replaced, and authentication uses the same RUC.
        For Each ruc In {RucEmpresa, "20100066620"}
            Dim numero = NumeroNuevo()
            Dim registro = Llamar("Registrar", Factura("F221", numero).Replace(RucEmpresa, ruc))
            Assert.Equal("true", Valor(registro, "RegistrarResult"))
            Dim respuesta = Llamar("ConsultarInformacionComprobante", "<oENPeticion>" & Autenticacion(ruc) & "<CodigoBarra>true</CodigoBarra><CodigoHash>true</CodigoHash>" &
                "<numero>" & numero & "</numero><serie>F221</serie><TipoComprobante>01</TipoComprobante><RucEmisor>" & ruc & "</RucEmisor></oENPeticion>")
            Assert.Equal("0", Valor(respuesta, "codigorespuesta"))
            Assert.Equal("Proceso correctamente", Valor(respuesta, "descripcionrespuesta"))
            ' The hash must be non-empty so that two blanks cannot pass the equality check. The
            ' barcode is compared as bytes after Base64 decoding.
            Assert.NotEqual("", Valor(registro, "CodigoHash"))
            Assert.Equal(Valor(registro, "CodigoHash"), Valor(respuesta, "CodigoHash"))
            Assert.Equal(Convert.FromBase64String(Valor(registro, "CodigoBarras")), Convert.FromBase64String(Valor(respuesta, "Codigobarra")))
        Next
    End Sub

    <Fact>
    Public Sub SinPedirNingunCodigoRespondeMenosCinco()
        ' Both flags are false, so nothing is requested and the answer is -5.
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
        ' A registered but unsent invoice answers 2 with an empty Cadena. IdDocumentoCliente
        ' repeats the 221 that Individual sends.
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
        ' After the baja, the same query answers 3 and names the RA communication dated today.
        respuesta = Individual(1, anulada)
        Assert.Equal("3", Valor(respuesta, "Respuesta"))
        Assert.StartsWith("Comprobante dado de baja en la comunicacion RA-" & hoy.ToString("yyyyMMdd") & "-", Valor(respuesta, "DescripcionRespuesta"))
        Assert.Equal(anulada, Valor(respuesta, "Numero"))
    End Sub

    ' Un resumen diario rechazado por SUNAT responde 1 con sus errores.
    <Fact>
    Public Sub UnResumenRechazadoRespondeUnoConSusErrores()
        ' A fresh correlativo names the RC file. The id 221 given to ResumenDiario is the one
        ' IndividualPorFecha looks up, together with the emission date 2034-02-03.
        Dim correlativo = NumeroNuevo()
        Assert.Equal("true", Valor(Llamar("RegistrarResumen", ResumenDiario("2034-02-03", "2034-02-04", correlativo, 221,
            LineaResumen("B221", 1, 3, "300.00", "54.00", "354.00"))), "RegistrarResumenResult"))
        ' Records a SUNAT rejection with code 2282 for the file
        ' RucEmpresa-RC-20340204-correlativo, whose date part is the generation date 2034-02-04.
        PruebaRespuestaComprobante.Responder("", "", RucEmpresa & "-RC-20340204-" & correlativo, 2282, "El resumen ha sido rechazado", New Byte() {},
            "2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID")
        Dim respuesta = IndividualPorFecha(2, "2034-02-03", 221)
        Assert.Equal("1", Valor(respuesta, "Respuesta"))
        Assert.Equal({"2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID"}, Textos(respuesta, "string"))
    End Sub

    ' Una comunicación de baja rechazada por SUNAT responde 1 con sus errores y su factura sigue en su propio estado
    ' (ConsultarComprobanteIndividual, ConsultaDetalleEstadosComprobante, Obtener_ResultadosComprobante); aceptada, la factura queda de baja.
    <Fact>
    Public Sub UnaBajaRechazadaNoAnulaSuFacturaYUnaAceptadaSi()
        Dim hoy = Date.Today.ToString("yyyy-MM-dd")
        Dim registro As XmlElement = Nothing
        ' 2324 runs first as a rejection and 0 second as an acceptance, each on a newly registered
        ' invoice.
        For Each respuestaSunat In {2324, 0}
            Dim numero = RegistrarFactura("F221", registro)
            ' IdCliente is set to 221 so that IndividualPorFecha(3, hoy, 221) looks up the
            ' communication by that id.
            Assert.Equal("true", Valor(Llamar("RegistrarComunicacionBaja", ComunicacionBaja(hoy, hoy, DocumentoBaja(1, "01", "F221", numero)).
                Replace("<IdCliente>1<", "<IdCliente>221<")), "RegistrarComunicacionBajaResult"))
            ' Before any SUNAT answer, the description already names the RA communication, as the
            ' earlier baja test asserts. Its last space-separated word is that code.
            Dim comunicacion = Valor(Individual(1, numero), "DescripcionRespuesta").Split(" "c).Last()
            ' The SUNAT answer is recorded under RucEmpresa-RA code. Code 0 carries no error texts
            ' and 2324 carries one.
            PruebaRespuestaComprobante.Responder("", "", RucEmpresa & "-" & comunicacion, respuestaSunat, "La comunicacion " & comunicacion & " ha sido procesada",
                New Byte() {}, If(respuestaSunat = 0, New String() {}, {"2324 - El comprobante ya fue informado en otra comunicacion de baja"}))
            Dim baja = IndividualPorFecha(3, hoy, 221)
            Dim factura = Individual(1, numero)
            ' The same invoice is read through three queries: the individual answer, the
            ' transmission state from PruebaEstadosComprobante, and Rpt_Anulacion from
            ' PruebaObtener.
            Dim transmision = Valor(Parte(PruebaEstadosComprobante.Estados(numero, "F221"), "EstadoTransmision"), "EstadoTransmision")
            Dim anulacion = Valor(PruebaObtener.Resultados(numero, "F221"), "Rpt_Anulacion")
            If respuestaSunat = 0 Then
                Assert.Equal("0", Valor(baja, "Respuesta"))
                Assert.Equal({"3", "B", "true"}, {Valor(factura, "Respuesta"), transmision, anulacion})
            Else
                Assert.Equal("1", Valor(baja, "Respuesta"))
                Assert.Equal({"2324 - El comprobante ya fue informado en otra comunicacion de baja"}, Textos(baja, "string"))
                ' After a rejection the invoice stays pending (2, P and false). An acceptance
                ' gives 3, B and true.
                Assert.Equal({"2", "P", "false"}, {Valor(factura, "Respuesta"), transmision, anulacion})
            End If
        Next
    End Sub

    <Fact>
    Public Sub UnNumeroNoRegistradoRespondeMenosDos()
        ' An unregistered number answers -2, with the error in Cadena.
        Dim respuesta = Individual(1, "99999999")
        Assert.Equal("-2", Valor(respuesta, "Respuesta"))
        Assert.Equal("Error: Comprobante No Existe", Valor(respuesta, "Cadena"))
    End Sub

    <Fact>
    Public Sub ElTipoDeConsultaCincoRespondeMenosTres()
        ' Only types 1, 2 and 3 are accepted, so 5 answers -3.
        Dim respuesta = Individual(5, "1")
        Assert.Equal("-3", Valor(respuesta, "Respuesta"))
        Assert.Equal("Parametro Comprobante , solo acepta los valores de busqueda por : 1(Comprobante) 2(Resumen Diario) y 3 (Comunicacion Baja)", Valor(respuesta, "Cadena"))
    End Sub
End Class
