Imports System.Xml
Imports Xunit

''' <summary>
''' Tests RegistrarComunicacionBaja against comprobantes dated 2031-04-01. Results are checked in
''' the facturacion tables, which are read through Psql.
''' </summary>
Public Class PruebaComunicacionBaja

    ''' <summary>Los comprobantes emitidos el 2031-04-01 que se anulan (PruebaComunicacionBaja.sql).</summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so this SQL is loaded again before every
        ' test.
        CargarSql("PruebaComunicacionBaja.sql")
    End Sub

    ''' <summary>La comunicación de baja del 2031-04-02 de documentos emitidos el 2031-04-01.</summary>
    Private Shared Function Comunicacion(ParamArray documentos As String()) As String
        ' Both dates are fixed: emission 2031-04-01 and communication 2031-04-02. That is why the
        ' RA identifier is expected to start with RA-20310402-.
        Return ComunicacionBaja("2031-04-01", "2031-04-02", documentos)
    End Function

    ' Dos facturas: queda la comunicación de baja con su XML firmado, que las nombra a las dos.
    <Fact>
    Public Sub AnulaDosFacturasConUnXmlFirmado()
        Dim respuesta = Llamar("RegistrarComunicacionBaja", Comunicacion(DocumentoBaja(1, "01", "F001", "00000901"), DocumentoBaja(2, "01", "F001", "00000902")))
        Assert.Equal("true", Valor(respuesta, "RegistrarComunicacionBajaResult"))

        ' Takes the newest RA tracking row whose header is dated 2031-04-01 and whose detail
        ' includes F001-00000901, with the XML hex encoded. Picking the highest idseguimiento
        ' skips rows that earlier runs left for the same documents.
        Dim documentoXml = XmlCifradoGuardado(Psql(
            "SELECT encode(s.archivoxml, 'hex') FROM facturacion.seguimiento s " &
            "JOIN facturacion.numeradosnoemitidos n ON n.idnumeradosnoemitidos = s.idnumeradosnoemitidos " &
            "WHERE s.tipo = 'RA' AND n.fechaemision = '2031-04-01' AND EXISTS (SELECT 1 FROM facturacion.numeradosnoemitidosdetalle d " &
            "WHERE d.idnumeradosnoemitidos = n.idnumeradosnoemitidos AND d.serie = 'F001' AND d.numero = '00000901') " &
            "ORDER BY s.idseguimiento DESC LIMIT 1"))
        ' XPath 1.0 has no default namespace, so the UBL root namespace is bound to the prefix v,
        ' alongside sac and cbc.
        Dim espacios As New XmlNamespaceManager(documentoXml.NameTable)
        espacios.AddNamespace("v", "urn:sunat:names:specification:ubl:peru:schema:xsd:VoidedDocuments-1")
        espacios.AddNamespace("sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
        espacios.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        Assert.StartsWith("RA-20310402-", documentoXml.SelectSingleNode("/v:VoidedDocuments/cbc:ID", espacios).InnerText)
        Dim lineas = documentoXml.SelectNodes("/v:VoidedDocuments/sac:VoidedDocumentsLine", espacios)
        Assert.Equal(2, lineas.Count)
        ' Lines keep the request order: i = 0 expects "01 F001 00000901" and i = 1 expects "01
        ' F001 00000902".
        For i = 0 To 1
            Assert.Equal("01 F001 0000090" & (i + 1), lineas(i).SelectSingleNode("cbc:DocumentTypeCode", espacios).InnerText & " " &
                         lineas(i).SelectSingleNode("sac:DocumentSerialID", espacios).InnerText & " " & lineas(i).SelectSingleNode("sac:DocumentNumberID", espacios).InnerText)
        Next
        Assert.True(FirmaVerifica(documentoXml))
    End Sub

    ' Una boleta no lleva XML: queda su fila de control de anulación.
    <Fact>
    Public Sub AnulaUnaBoletaConSuFilaDeControl()
        ' A boleta (type 03) is checked through its controlanulacion row instead of an XML. That
        ' row pairs the comprobante date 2031-04-01 with the communication date 2031-04-02.
        Dim respuesta = Llamar("RegistrarComunicacionBaja", Comunicacion(DocumentoBaja(1, "03", "B001", "00000901")))
        Assert.Equal("true", Valor(respuesta, "RegistrarComunicacionBajaResult"))
        Assert.Equal("03 B001 00000901 2031-04-02", Psql(
            "SELECT codigotipodocumento || ' ' || serie || ' ' || numero || ' ' || fechaemisioncomunicado FROM facturacion.controlanulacion " &
            "WHERE serie = 'B001' AND fechaemisioncomprobante = '2031-04-01' ORDER BY idcontrolanulacion DESC LIMIT 1"))
    End Sub

    <Fact>
    Public Sub RechazaUnaSerieDeTresCaracteres()
        ' F01 has three characters, so the whole request answers false. The error text names the
        ' item number given to DocumentoBaja.
        Dim respuesta = Llamar("RegistrarComunicacionBaja", Comunicacion(DocumentoBaja(1, "01", "F01", "00000901")))
        Assert.Equal("false", Valor(respuesta, "RegistrarComunicacionBajaResult"))
        Assert.Contains("; Error en la Serie, debe tener 4 caracteres, el error se producte en el Item 1", Valor(respuesta, "DescripcionError"))
    End Sub
End Class
