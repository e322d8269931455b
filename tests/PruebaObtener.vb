Imports System.Xml
Imports Xunit

''' <summary>
''' Obtener_XML, Obtener_PDF y Obtener_ResultadosComprobante sobre facturas (serie F181) registradas,
''' otorgadas, rechazadas por el receptor y dadas de baja por el servicio. La representación impresa
''' y la respuesta de SUNAT, que ningún método web escribe, las deja PruebaObtener.sql.
''' </summary>
Public Class PruebaObtener

    ''' <summary>
    ''' Builds the request that Obtener_XML and Obtener_PDF share for one F181 invoice (type 01) of
    ''' the test company. The number is pasted into the XML as given. The trailing empty Cadena
    ''' element is where each response carries its error text, and the tests expect it to be empty
    ''' on success.
    ''' </summary>
    Private Shared Function Peticion(numero As String) As String
        Return "<oENPeticion>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F181</Serie><Numero>" & numero &
            "</Numero><IndicadorComprobante>1</IndicadorComprobante></oENPeticion><Cadena></Cadena>"
    End Function

    ''' <summary>
    ''' Friend, so other test classes can query results for any series. The Rechazo,
    ''' FechaOtorgamiento, RptCDR and Rpt_Anulacion values sent are only fillers, because the tests
    ''' read these fields back and expect the service's values. For example, the granted date that
    ''' comes back differs from the one sent, and Rechazo comes back true for the rejected invoice
    ''' although false is sent.
    ''' </summary>
    Friend Shared Function Resultados(numero As String, Optional serie As String = "F181") As XmlElement
        Return Llamar("Obtener_ResultadosComprobante", "<oENComprobante>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante>" &
            "<Serie>" & serie & "</Serie><Numero>" & numero & "</Numero></oENComprobante><Rechazo>false</Rechazo><FechaOtorgamiento>2000-01-01T00:00:00</FechaOtorgamiento>" &
            "<RptCDR></RptCDR><Rpt_Anulacion>false</Rpt_Anulacion><strError></strError>")
    End Function

    ' El XML de cada factura es el guardado, con la marca de orden de bytes que pide su Encoding UTF-8.
    <Fact>
    Public Sub DevuelveElXmlGuardadoDeDosFacturas()
        ' Both invoices are registered before the loop body runs, because the array literal is
        ' evaluated first. Each one is then checked on its own.
        For Each numero In {RegistrarFactura("F181"), RegistrarFactura("F181")}
            Dim nombre = RucEmpresa & "-01-F181-" & numero & ".xml"
            Dim respuesta = Llamar("Obtener_XML", Peticion(numero))
            Assert.Equal("", Valor(respuesta, "Cadena"))
            Assert.Equal(nombre, Valor(respuesta, "NombreXML"))
            Dim guardado = BytesDeHex(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x WHERE x.nombrearchivoxml = '" & nombre & "'"))
            ' The stored file ends on the closing '>', so no trailing byte is stored. The expected
            ' response is therefore exactly the three BOM bytes followed by the stored bytes.
            Assert.Equal(AscW(">"c), guardado.Last())
            Assert.Equal(New Byte() {&HEF, &HBB, &HBF}.Concat(guardado).ToArray(), Convert.FromBase64String(Valor(respuesta, "ArchivoXML")))
        Next
    End Sub

    <Fact>
    Public Sub DevuelveLaRepresentacionImpresaGuardada()
        Dim numero = RegistrarFactura("F181")
        Dim pdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & "% representacion impresa F181-" & numero & vbLf & "%%EOF" & vbLf)
        ' The PDF goes to the SQL script as hex. BitConverter gives "25-50-..." for "%P", and
        ' removing the dashes leaves "2550...".
        CargarSql("PruebaObtener.sql", "serie", "F181", "numero", numero, "nombre", RucEmpresa & "-01-F181-" & numero & ".pdf", "pdf", BitConverter.ToString(pdf).Replace("-", ""))
        Dim respuesta = Llamar("Obtener_PDF", Peticion(numero))
        Assert.Equal("", Valor(respuesta, "Cadena"))
        Assert.Equal(RucEmpresa & "-01-F181-" & numero & ".pdf", Valor(respuesta, "NombrePDF"))
        Assert.Equal(pdf, Convert.FromBase64String(Valor(respuesta, "ArchivoPDF")))
    End Sub

    ' Una factura otorgada y aceptada por SUNAT; otra rechazada por el receptor y dada de baja.
    <Fact>
    Public Sub DevuelveLosEstadosGuardados()
        Dim otorgada = RegistrarFactura("F181")
        Assert.Equal("1", Valor(Otorgar("F181", "2031-05-06T07:08:09", otorgada), "Resultado"))
        ' The same script, given a description instead of a PDF, stores the response for the
        ' granted invoice; that text comes back unchanged in RptCDR.
        CargarSql("PruebaObtener.sql", "serie", "F181", "numero", otorgada, "descripcion", "La Factura numero F181-" & otorgada & ", ha sido aceptada")
        Dim estados = Resultados(otorgada)
        Assert.Equal("true", Valor(estados, "Obtener_ResultadosComprobanteResult"))
        Assert.Equal("2031-05-06T07:08:09", Valor(estados, "FechaOtorgamiento"))
        Assert.Equal("false", Valor(estados, "Rechazo"))
        Assert.Equal("La Factura numero F181-" & otorgada & ", ha sido aceptada", Valor(estados, "RptCDR"))
        Assert.Equal("false", Valor(estados, "Rpt_Anulacion"))

        Dim anulada = RegistrarFactura("F181")
        ' Otorgado false, Leido true and Rechazo true together record the receiver's rejection of
        ' this invoice.
        Assert.Equal("Se realizo un procesado correctamente", Valor(ConfirmarEstado("<ListaConfirmacionComprobante><ENListaConfirmacionComprobante><TipoComprobante>01</TipoComprobante>" &
            "<Serie>F181</Serie><Numero>" & anulada & "</Numero><IdComprobanteEmisor>0</IdComprobanteEmisor><Otorgado>false</Otorgado><Leido>true</Leido>" &
            "<Rechazo>true</Rechazo></ENListaConfirmacionComprobante></ListaConfirmacionComprobante>"), "Descripcion"))
        Dim hoy = Date.Today.ToString("yyyy-MM-dd")
        Assert.Equal("true", Valor(Llamar("RegistrarComunicacionBaja", ComunicacionBaja(hoy, hoy, DocumentoBaja(1, "01", "F181", anulada))),
            "RegistrarComunicacionBajaResult"))
        estados = Resultados(anulada)
        Assert.Equal("true", Valor(estados, "Obtener_ResultadosComprobanteResult"))
        Assert.Equal("true", Valor(estados, "Rechazo"))
        ' No response was loaded for this invoice, so RptCDR stays empty while Rechazo and
        ' Rpt_Anulacion come back true.
        Assert.Equal("", Valor(estados, "RptCDR"))
        Assert.Equal("true", Valor(estados, "Rpt_Anulacion"))
    End Sub

    ' Si el XML no se puede dejar en ProcesaOk (su nombre guardado pide una carpeta que no hay), no se devuelve una respuesta vacía.
    <Fact>
    Public Sub UnXmlQueNoSePuedeEscribirNoDaRespuesta()
        Dim numero = RegistrarFactura("F181")
        ' The stored file name is found through comprobante by serie and numero and prefixed with
        ' a folder that does not exist, so writing the file under that name fails.
        Psql("UPDATE facturacion.comprobantexml x SET nombrearchivoxml = 'sin-carpeta/' || x.nombrearchivoxml FROM facturacion.comprobante c" &
             " WHERE c.idcomprobante = x.idcomprobante AND c.serie = 'F181' AND c.numero = '" & numero & "'")
        Dim respuesta = Llamar("Obtener_XML", Peticion(numero))
        Assert.Equal("Error en el archivo XML", Valor(respuesta, "Cadena"))
        ' Not even an empty Obtener_XMLResult element may appear; only the error text in Cadena is
        ' returned.
        Assert.Equal(0, respuesta.GetElementsByTagName("Obtener_XMLResult", Ns).Count)
    End Sub

    <Fact>
    Public Sub ElXmlDeUnNumeroNoRegistradoNoSeEncuentra()
        ' The test relies on this number not being registered for F181.
        Dim respuesta = Llamar("Obtener_XML", Peticion("99999999"))
        Assert.Equal("No se encuentra registrado el comprobante solicitado.", Valor(respuesta, "Cadena"))
        Assert.Equal(0, respuesta.GetElementsByTagName("Obtener_XMLResult", Ns).Count)
    End Sub

    <Fact>
    Public Sub ElPdfDeUnNumeroNoRegistradoNoSePuedeObtener()
        Dim respuesta = Llamar("Obtener_PDF", Peticion("99999999"))
        ' Unlike the XML case, the PDF error message names the company's RUC rather than the
        ' invoice.
        Assert.Equal("No se puede obtener la representación impresa Empresa: " & RucEmpresa, Valor(respuesta, "Cadena"))
        Assert.Equal(0, respuesta.GetElementsByTagName("Obtener_PDFResult", Ns).Count)
    End Sub
End Class
