Imports System.Xml
Imports Xunit

''' <summary>
''' Each test registers through the Registrar web method and, when that succeeds, reads the stored
''' row and the signed XML straight from the database. Every test uses its own series (F801 to F805,
''' B803, B805) with a new number from NumeroNuevo.
''' </summary>
Public Class PruebaRegistrar

    ''' <summary>El XML guardado (hex de la columna): el archivo firmado tal cual.</summary>
    Private Shared Function XmlGuardado(hex As String) As XmlDocument
        ' PreserveWhitespace keeps the document exactly as signed, because any change to
        ' whitespace would alter the signed content that FirmaVerifica later checks. The leading
        ' U+FEFF that GetString keeps from a byte order mark is trimmed before LoadXml.
        Dim documento As New XmlDocument With {.PreserveWhitespace = True}
        documento.LoadXml(Text.Encoding.UTF8.GetString(BytesDeHex(hex)).TrimStart(ChrW(&HFEFF)))
        Return documento
    End Function

    ' La factura queda con sus dos líneas y su XML firmado; la respuesta trae el hash (DigestValue) y el código de barras (PNG).
    ' El ImpuestoPorcentual de cada línea va como cbc:Percent de su TaxSubtotal.
    <Fact>
    Public Sub RegistraUnaFacturaDeDosLineasConSuXmlFirmado()
        Dim numero = NumeroNuevo()
        ' String.Replace changes every occurrence, so both lines get ImpuestoPorcentual 18 placed
        ' before their AfectacionIGV.
        Dim respuesta = Llamar("Registrar", Factura("F801", numero).Replace("<AfectacionIGV>", "<ImpuestoPorcentual>18</ImpuestoPorcentual><AfectacionIGV>"))
        Assert.Equal("true", Valor(respuesta, "RegistrarResult"))
        Assert.Equal("Registrado Correctamente", Valor(respuesta, "Cadena"))
        Dim hash = Valor(respuesta, "CodigoHash")
        Assert.NotEqual("", hash)
        Dim barras = Convert.FromBase64String(Valor(respuesta, "CodigoBarras"))
        ' Only the first four bytes, the PNG signature, are checked, not the whole image.
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, barras.Take(4).ToArray())

        Dim donde = " FROM facturacion.comprobante c WHERE c.tipocomprobante = '01' AND c.serie = 'F801' AND c.numero = '" & numero & "'"
        ' PostgreSQL's || joins the line count, the total and the stored hash into one string. The
        ' expected "2|295.00|hash" means two lines, a total of 295.00, and the same hash the
        ' response gave.
        Assert.Equal("2|295.00|" & hash, Psql("SELECT c.cantidaddetalle || '|' || c.importetotal || '|' || c.valorhash" & donde))
        ' The subquery reuses the same WHERE text, so it picks the XML row of exactly this
        ' invoice.
        Dim documento = XmlGuardado(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x WHERE x.idcomprobante = (SELECT c.idcomprobante" & donde & ")"))
        ' XPath needs a prefix for every namespaced step. These prefixes are local to the test;
        ' only their URIs have to match the stored document.
        Dim espacios As New XmlNamespaceManager(documento.NameTable)
        espacios.AddNamespace("i", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        espacios.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        espacios.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        espacios.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        Assert.Equal("F801-" & numero, documento.SelectSingleNode("/i:Invoice/cbc:ID", espacios).InnerText)
        Assert.Equal(2, documento.SelectNodes("/i:Invoice/cac:InvoiceLine", espacios).Count)
        ' Assert.Equal compares the two sequences in order, so each of the two lines must carry
        ' Percent 18.
        Assert.Equal({"18", "18"}, documento.SelectNodes("/i:Invoice/cac:InvoiceLine/cac:TaxTotal/cac:TaxSubtotal/cbc:Percent", espacios).Cast(Of XmlNode)().Select(Function(n) n.InnerText))
        ' SelectSingleNode with // returns the first DigestValue in document order.
        Assert.Equal(hash, documento.SelectSingleNode("//ds:DigestValue", espacios).InnerText)
        ' This verification depends on the document having been loaded with whitespace preserved.
        Assert.True(FirmaVerifica(documento))
    End Sub

    ' La misma factura otra vez no se registra.
    <Fact>
    Public Sub RechazaLaMismaFacturaOtraVez()
        Dim numero = NumeroNuevo()
        Assert.Equal("true", Valor(Llamar("Registrar", Factura("F802", numero)), "RegistrarResult"))
        Dim otraVez = Llamar("Registrar", Factura("F802", numero))
        Assert.Equal("false", Valor(otraVez, "RegistrarResult"))
        ' The refusal message names the invoice as type-series-number.
        Assert.Equal("El comprobante 01-F802-" & numero & " ya se encuentra registrado.", Valor(otraVez, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaUnaSerieVacia()
        Dim respuesta = Llamar("Registrar", Factura("", NumeroNuevo()))
        Assert.Equal("false", Valor(respuesta, "RegistrarResult"))
        Assert.Equal("No se ha enviado la serie del comprobante.", Valor(respuesta, "Cadena"))
    End Sub

    ''' <summary>Las líneas de la factura con un pasajero y una venta al Estado, con la hora de viaje dada.</summary>
    Private Shared Function ConPasajeroYSectorPublico(parametros As String, hora As String) As String
        ' Replace inserts the passenger and the public-sector sale after every </Determinante>, so
        ' each line of the invoice gets both. The hora argument goes into HoraProgramado
        ' unchanged, which lets the test send both a valid and an invalid time.
        Return parametros.Replace("</Determinante>", "</Determinante><PasajeroItem><RazonSocial>PEREZ LUNA JUAN</RazonSocial><NumeroDocumento>12345678" &
            "</NumeroDocumento><CodigoTipoDocumento>1</CodigoTipoDocumento><Asiento>12B</Asiento><FechaProgramado>2026-12-20</FechaProgramado>" &
            "<HoraProgramado>" & hora & "</HoraProgramado></PasajeroItem><VentasSectorPublico><NumeroExpediente>EXP-1</NumeroExpediente>" &
            "<CodigoUnidadEjecutora>UE-2</CodigoUnidadEjecutora><NumeroContrato>CON-3</NumeroContrato><NumeroProceso>PRO-4</NumeroProceso></VentasSectorPublico>")
    End Function

    ' Factura y boleta UBL 2.1 llevan al XML el pasajero (4040, 4046) y la venta al Estado (5002 proceso, 5003 contrato) de sus líneas.
    <Fact>
    Public Sub RegistraElPasajeroYLaVentaAlEstadoDeCadaLinea()
        For Each tipo In {"01", "03"}
            Dim serie = If(tipo = "01", "F803", "B803")
            Dim numero = NumeroNuevo()
            Dim parametros = Factura(serie, numero)
            ' A boleta needs the client switched from the RUC to an eight-digit document with
            ' identity type 1. Each pattern keeps the opening tag and the closing '<', so it only
            ' matches the whole element value.
            If tipo = "03" Then parametros = parametros.Replace("<TipoComprobante>01<", "<TipoComprobante>03<").
                Replace("<Ruc>" & RucCliente & "<", "<Ruc>12345678<").Replace("<TipoDocumentoIdentidad>6<", "<TipoDocumentoIdentidad>1<")
            Dim respuesta = Llamar("Registrar", ConPasajeroYSectorPublico(parametros, "08:30:00"))
            Assert.Equal("Registrado Correctamente", Valor(respuesta, "Cadena"))
            ' USING (idcomprobante) joins the XML row to its invoice through the shared column
            ' name.
            Dim xml = XmlGuardado(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x JOIN facturacion.comprobante c USING (idcomprobante)" &
                " WHERE c.tipocomprobante = '" & tipo & "' AND c.serie = '" & serie & "' AND c.numero = '" & numero & "'"))
            Dim espacios As New XmlNamespaceManager(xml.NameTable)
            espacios.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
            espacios.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
            ' Each entry has the form NameCode|expected value and is split on '|' below.
            For Each propiedad In {"4040|PEREZ LUNA JUAN", "4046|12B", "5002|PRO-4", "5003|CON-3"}
                Dim partes = propiedad.Split("|"c)
                ' normalize-space lets the NameCode match even if the stored value has surrounding
                ' whitespace.
                Dim valores = xml.SelectNodes("//cac:AdditionalItemProperty[normalize-space(cbc:NameCode) = '" & partes(0) & "']/cbc:Value", espacios)
                ' There are two values, one per invoice line; only the first is compared with the
                ' expected text.
                Assert.Equal(2, valores.Count)
                Assert.Equal(partes(1), valores(0).InnerText)
            Next
        Next
        ' An hour of 25:99 fails the format check, so the whole invoice is refused with the
        ' message below.
        Dim rechazo = Llamar("Registrar", ConPasajeroYSectorPublico(Factura("F803", NumeroNuevo()), "25:99"))
        Assert.Equal("false", Valor(rechazo, "RegistrarResult"))
        Assert.Equal("La HoraProgramado de la entidad ENPasajeroItem no tiene el formato correcto (HH:mm:ss o HH:mm:ssZ).", Valor(rechazo, "Cadena"))
    End Sub

    ' El puerto de embarque es la última salida del envío (LastExitPortLocation) y el de desembarque su primera llegada.
    <Fact>
    Public Sub RegistraLosPuertosDeEmbarqueYDesembarque()
        Dim numero = NumeroNuevo()
        ' The foreign trade block is added as the last child of oENComprobante.
        Dim respuesta = Llamar("Registrar", Factura("F805", numero).Replace("</oENComprobante>", "<ComercioExterior><ENComercioExterior>" &
            "<CodigoPuertoEmbarque>PECLL</CodigoPuertoEmbarque><CodigoPuertoDesembarque>USMIA</CodigoPuertoDesembarque></ENComercioExterior></ComercioExterior></oENComprobante>"))
        Assert.Equal("Registrado Correctamente", Valor(respuesta, "Cadena"))
        Dim xml = XmlGuardado(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x JOIN facturacion.comprobante c USING (idcomprobante)" &
            " WHERE c.tipocomprobante = '01' AND c.serie = 'F805' AND c.numero = '" & numero & "'"))
        ' GetElementsByTagName matches the qualified name as written, so these checks depend on
        ' the prefix evdaria used in the stored XML. Trim drops any surrounding whitespace.
        Assert.Equal("PECLL", xml.GetElementsByTagName("evdaria:LastExitPortLocation")(0).InnerText.Trim())
        Assert.Equal("USMIA", xml.GetElementsByTagName("evdaria:FirstArrivalPortLocation")(0).InnerText.Trim())
    End Sub

    ' Las líneas de una boleta UBL 2.1 que solo llevan su lote lo escriben en la extensión de precios de venta.
    <Fact>
    Public Sub RegistraElLoteDeLasLineasDeUnaBoleta()
        Dim numero = NumeroNuevo()
        ' Besides the boleta changes made in the passenger test, oTipoComprobante becomes Boleta
        ' and each line gets Lote L-77 right after its Determinante.
        Dim respuesta = Llamar("Registrar", Factura("B805", numero).Replace("<TipoComprobante>01<", "<TipoComprobante>03<").Replace("<Ruc>" & RucCliente & "<", "<Ruc>12345678<").
            Replace("<TipoDocumentoIdentidad>6<", "<TipoDocumentoIdentidad>1<").Replace("</Determinante>", "</Determinante><Lote>L-77</Lote>").Replace(">Factura</oTipoComprobante>", ">Boleta</oTipoComprobante>"))
        Assert.Equal("Registrado Correctamente", Valor(respuesta, "Cadena"))
        Dim xml = XmlGuardado(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x JOIN facturacion.comprobante c USING (idcomprobante)" &
            " WHERE c.tipocomprobante = '03' AND c.serie = 'B805' AND c.numero = '" & numero & "'"))
        ' There is one Lote element per line, and both carry the same value.
        Assert.Equal({"L-77", "L-77"}, xml.GetElementsByTagName("evdaria:Lote").Cast(Of XmlNode)().Select(Function(n) n.InnerText))
    End Sub

    ''' <summary>Una factura F804 con los campos de correo dados (elementos de oENComprobante).</summary>
    Private Shared Function ConCorreos(numero As String, correos As String) As String
        ' The given fragment becomes the last children of oENComprobante, so each call can add any
        ' mix of mail fields.
        Return Factura("F804", numero).Replace("</oENComprobante>", correos & "</oENComprobante>")
    End Function

    ' Las copias a terceros quedan, normalizadas y con EST donde no hay plantilla, en el JSON de la fila y en el XML.
    <Fact>
    Public Sub GuardaLasCopiasATercerosEnJsonYEnElXml()
        Dim numero = NumeroNuevo()
        ' The first copy lists two recipients separated by a comma and a space, and it sets a
        ' subject and a template. The second copy gives only a recipient.
        Dim respuesta = Llamar("Registrar", ConCorreos(numero, "<CorreoTerceros><ENCorreoTerceros><ToReceive>ana@cliente.pe, luis@cliente.pe</ToReceive>" &
            "<Subject>Su factura</Subject><Template>TRI</Template></ENCorreoTerceros><ENCorreoTerceros><ToReceive>conta@cliente.pe</ToReceive></ENCorreoTerceros>" &
            "</CorreoTerceros><CorreoElectronico>compras@cliente.pe</CorreoElectronico><CorreoEmisorMascara>ventas@efact.pe</CorreoEmisorMascara>"))
        Assert.Equal("Registrado Correctamente", Valor(respuesta, "Cadena"))
        ' Expected normalization: "a, b" is stored as "a,b", and a missing Subject becomes "". The
        ' key order ToReceive, Subject, Template must match exactly, because the JSON is compared
        ' as a plain string.
        Dim json = "[{""ToReceive"":""ana@cliente.pe,luis@cliente.pe"",""Subject"":""Su factura"",""Template"":""TRI""}," &
            "{""ToReceive"":""conta@cliente.pe"",""Subject"":"""",""Template"":""EST""}]"
        Dim donde = " FROM facturacion.comprobante c WHERE c.tipocomprobante = '01' AND c.serie = 'F804' AND c.numero = '" & numero & "'"
        Assert.Equal(json, Psql("SELECT c.correojson" & donde))
        Dim xml = XmlGuardado(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x WHERE x.idcomprobante = (SELECT c.idcomprobante" & donde & ")"))
        ' The XML carries the very same JSON text in its first CopyRecipient element.
        Assert.Equal(json, xml.GetElementsByTagName("evdaria:CopyRecipient")(0).InnerText)
    End Sub

    ' Un ToReceive con punto y coma, una plantilla que no está en el catálogo y un correo fuera del formato de la empresa no se registran.
    <Fact>
    Public Sub RechazaCorreosQueNoPasanSusValidaciones()
        ' Each case pairs a fragment with the end of the expected error. Only the end is compared
        ' because the message may carry text before it, as the leading "; " of the template case
        ' shows.
        For Each caso In {
            Tuple.Create("<CorreoTerceros><ENCorreoTerceros><ToReceive>a@b.pe;c@d.pe</ToReceive></ENCorreoTerceros></CorreoTerceros>",
                         "ToReceive Se ha encontrado un punto y coma, el delimitador es la coma"),
            Tuple.Create("<CorreoTerceros><ENCorreoTerceros><ToReceive>a@b.pe</ToReceive><Template>XYZ</Template></ENCorreoTerceros></CorreoTerceros>",
                         "; Error: La plantilla (Template) de CorreoTerceros no se encuentra registrada."),
            Tuple.Create("<CorreoElectronico>compras@cliente.pe,compras.cliente.pe</CorreoElectronico>", "compras.cliente.pe"),
            Tuple.Create("<CorreoEmisorMascara>ventas@efact.pe,otro@efact.pe</CorreoEmisorMascara>", "El correo de origen debe ser solo 1 ")}
            ' Every case must be refused, so RegistrarResult false and the end of the message are
            ' all that is checked.
            Dim respuesta = Llamar("Registrar", ConCorreos(NumeroNuevo(), caso.Item1))
            Assert.Equal("false", Valor(respuesta, "RegistrarResult"))
            Assert.EndsWith(caso.Item2, Valor(respuesta, "Cadena"))
        Next
    End Sub
End Class
