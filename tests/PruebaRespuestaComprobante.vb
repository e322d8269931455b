Imports System.IO
Imports System.Reflection
Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarXMLComprobante, ConsultarRespuestaComprobante, ConfirmarRespuestaComprobante,
''' ConsultarRespuestaResumen y ConfirmarRespuestaResumen. Las facturas (serie F171) y el resumen
''' (boletas B171) se registran por el servicio; las respuestas de SUNAT, que ningún método web
''' escribe, las deja PruebaRespuestaComprobante.sql.
''' </summary>
Public Class PruebaRespuestaComprobante

    ''' <summary>Registra el resumen de las boletas B171 1-5 y devuelve su nombre (RUC-RC-fecha-correlativo).</summary>
    Private Shared Function RegistrarResumen() As String
        ' The correlativo comes from NumeroNuevo, so each run registers a new summary. 171 is the
        ' client summary id that the listing later returns as IdResumenCliente.
        Dim correlativo = NumeroNuevo()
        Dim respuesta = Llamar("RegistrarResumen", ResumenDiario("2033-01-17", "2033-01-18", correlativo, 171,
            LineaResumen("B171", 1, 5, "500.00", "90.00", "590.00")))
        Assert.Equal("true", Valor(respuesta, "RegistrarResumenResult"))
        ' The name is built from the RUC, RC, the summary's second date without hyphens, and the
        ' correlativo. The listing and the confirmation both look the summary up by this exact
        ' text.
        Return RucEmpresa & "-RC-20330118-" & correlativo
    End Function

    ''' <summary>Deja la respuesta de SUNAT de un comprobante, resumen o baja (PruebaRespuestaComprobante.sql).</summary>
    Friend Shared Sub Responder(serie As String, numero As String, resumen As String, respuesta As Integer, descripcion As String, archivo As Byte(), ParamArray errores As String())
        ' Friend, so other test classes can load responses too. A comprobante passes serie and
        ' numero with an empty resumen, and a summary does the reverse. The file goes to the
        ' script as hex with the dashes removed, or empty for no file. The errors go as one
        ' '|'-joined string, which is empty when none are given.
        CargarSql("PruebaRespuestaComprobante.sql", "serie", serie, "numero", numero, "resumen", resumen, "respuesta", respuesta.ToString(),
                  "descripcion", descripcion, "archivo", BitConverter.ToString(archivo).Replace("-", ""), "errores", String.Join("|", errores))
    End Sub

    ''' <summary>
    ''' Un zip con una sola entrada (System.IO.Compression, que el proyecto de pruebas no referencia, se toma por su nombre),
    ''' escrito al vuelo, por un flujo que no se puede posicionar (Base64): el tamaño de la entrada va tras sus datos, no en su cabecera.
    ''' </summary>
    Private Shared Function Zip(nombre As String, contenido As Byte()) As Byte()
        ' The full assembly name lets Type.GetType load types from an assembly the project does
        ' not reference. The True argument makes a missing type throw instead of returning
        ' Nothing.
        Dim ensamblado = ", System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        ' Value 1 of ZipArchiveMode is Create.
        Dim modo = [Enum].ToObject(Type.GetType("System.IO.Compression.ZipArchiveMode" & ensamblado, True), 1)
        Dim flujo As New MemoryStream()
        ' CryptoStream cannot seek, which is what forces the entry size to be written after its
        ' data. The Base64 output is decoded again at the end, so only the raw zip bytes are
        ' returned.
        Using base64 As New Security.Cryptography.CryptoStream(flujo, New Security.Cryptography.ToBase64Transform(), Security.Cryptography.CryptoStreamMode.Write)
            ' The last argument, leaveOpen True, stops the archive from closing the Base64 stream.
            ' This lets the archive write its final records on Dispose before the Using block
            ' flushes and closes that stream.
            Dim archivo As Object = Activator.CreateInstance(Type.GetType("System.IO.Compression.ZipArchive" & ensamblado, True), base64, modo, True)
            ' archivo is late bound, so CreateEntry and Open are resolved at run time.
            Using entrada As Stream = archivo.CreateEntry(nombre).Open()
                entrada.Write(contenido, 0, contenido.Length)
            End Using
            ' Dispose must come before the end of the Using; otherwise the Base64 stream would be
            ' closed before the archive's final records were written.
            archivo.Dispose()
        End Using
        ' ToArray still works on a MemoryStream that the CryptoStream has already closed.
        Return Convert.FromBase64String(Text.Encoding.ASCII.GetString(flujo.ToArray()))
    End Function

    ''' <summary>
    ''' A limit of 100000 keeps the listing from stopping before it reaches the responses this test
    ''' loaded.
    ''' </summary>
    Private Shared Function ConsultarRespuestas() As List(Of XmlElement)
        Dim respuesta = Llamar("ConsultarRespuestaComprobante", "<objConsultaComprobante>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><CantidadComprobante>100000</CantidadComprobante></objConsultaComprobante>")
        ' Entries are returned as a list that callers filter by series or by name.
        Return respuesta.GetElementsByTagName("ENComprobanteRespuesta", Ns).Cast(Of XmlElement)().ToList()
    End Function

    Private Shared Function ConsultarResumenes() As List(Of XmlElement)
        Dim respuesta = Llamar("ConsultarRespuestaResumen", "<objENConsultarRespuestaResumen>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><CantidadResumen>100000</CantidadResumen></objENConsultarRespuestaResumen>")
        Return respuesta.GetElementsByTagName("ENResumenRespuesta", Ns).Cast(Of XmlElement)().ToList()
    End Function

    ' Las dos facturas respondidas se listan con sus motivos; confirmada la aceptada, la siguiente consulta lista solo la rechazada.
    <Fact>
    Public Sub ListaLasRespuestasYLaConfirmadaYaNoVuelve()
        Dim aceptada = RegistrarFactura("F171")
        Dim rechazada = RegistrarFactura("F171")
        Responder("F171", aceptada, "", 0, "La Factura numero F171-" & aceptada & ", ha sido aceptada", New Byte() {})
        Responder("F171", rechazada, "", 1, "La Factura numero F171-" & rechazada & ", ha sido rechazada", New Byte() {},
                  "2017 - El numero de documento de identidad del receptor debe ser RUC", "3105 - El XML no contiene el tag de la leyenda")

        ' ToDictionary throws if a number appears twice, so each F171 number must be listed only
        ' once.
        Dim lista = ConsultarRespuestas().Where(Function(e) Valor(e, "Serie") = "F171").ToDictionary(Function(e) Valor(e, "Numero"))
        Assert.Equal("0", Valor(lista(aceptada), "CodigoRespuesta"))
        ' With no errors loaded, the accepted invoice still lists a single "0 - Aceptado" entry.
        Assert.Equal({"0 - Aceptado"}, Textos(lista(aceptada), "string"))
        Assert.Equal("1", Valor(lista(rechazada), "CodigoRespuesta"))
        Assert.Equal("La Factura numero F171-" & rechazada & ", ha sido rechazada", Valor(lista(rechazada), "DescripcionRespuesta"))
        ' The two errors given to Responder come back as two strings, in the order they were
        ' given.
        Assert.Equal({"2017 - El numero de documento de identidad del receptor debe ser RUC", "3105 - El XML no contiene el tag de la leyenda"}, Textos(lista(rechazada), "string"))

        ' Only the accepted invoice is confirmed; the rejected one is left pending.
        Dim confirmacion = Llamar("ConfirmarRespuestaComprobante", "<objENConfirmarRespuestaComprobante>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><DetalleComprobante><ENDetalleComprobante><Serie>F171</Serie><Numero>" & aceptada & "</Numero><TipoComprobante>01</TipoComprobante>" &
            "</ENDetalleComprobante></DetalleComprobante></objENConfirmarRespuestaComprobante>")
        Assert.Equal("1", Valor(confirmacion, "CodigoResultado"))
        Assert.Equal("Procesados:(1) - Fallaron:(0)", Valor(confirmacion, "Descripcion"))

        ' Confirmation removes the accepted invoice from later listings, while the rejected,
        ' unconfirmed one keeps appearing.
        Dim despues = ConsultarRespuestas().Where(Function(e) Valor(e, "Serie") = "F171").Select(Function(e) Valor(e, "Numero")).ToList()
        Assert.DoesNotContain(aceptada, despues)
        Assert.Contains(rechazada, despues)
    End Sub

    ' El resumen respondido se lista con su motivo; confirmado con el nombre que da RecepcionarRespuestaResumen, ya no vuelve.
    ' Un nombre de menos de 24 caracteres falla y se lista, sin confirmarse.
    <Fact>
    Public Sub ListaLaRespuestaDelResumenYConfirmadoYaNoVuelve()
        Dim nombre = RegistrarResumen()
        ' Empty serie and numero together with the summary name load a response for the summary
        ' instead of for an invoice.
        Responder("", "", nombre, 1, "El resumen " & nombre & " ha sido rechazado", New Byte() {}, "2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID")

        ' Single fails unless the name appears exactly once.
        Dim resumen = ConsultarResumenes().Single(Function(e) Valor(e, "NombreResumen") = nombre)
        Assert.Equal("1", Valor(resumen, "CodigoRespuesta"))
        Assert.Equal("RC", Valor(resumen, "TipoResumen"))
        Assert.Equal("171", Valor(resumen, "IdResumenCliente"))
        ' StartsWith accepts any suffix after the seconds of the emission date.
        Assert.StartsWith("2033-01-17T00:00:00", Valor(resumen, "FechaEmisionResumen"))
        Assert.Equal({"2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID"}, Textos(resumen, "string"))

        ' Se confirma con el nombre que da RecepcionarRespuestaResumen de las respuestas de hoy.
        Dim recibido = Textos(Llamar("RecepcionarRespuestaResumen", PeticionPorFecha("oENPeticionRespuestaResumen", "0", Date.Today.ToString("yyyy-MM-dd"))),
            "NombreResumen").Single(Function(n) n = nombre)
        ' The second detail, "RC-171", is only six characters long, short of the 24 the name check
        ' needs, so it is the one that fails.
        Dim confirmacion = Llamar("ConfirmarRespuestaResumen", "<objENConfirmarRespuestaResumen>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><DetalleResumen><ENDetalleResumen><NombreResumen>" & recibido & "</NombreResumen><TipoResumen>RC</TipoResumen>" &
            "<IdResumenCliente>171</IdResumenCliente></ENDetalleResumen><ENDetalleResumen><NombreResumen>RC-171</NombreResumen><TipoResumen>RC</TipoResumen>" &
            "<IdResumenCliente>171</IdResumenCliente></ENDetalleResumen></DetalleResumen></objENConfirmarRespuestaResumen>")
        ' One failure is enough to give CodigoResultado 0 even though the valid summary was
        ' processed. Compare the "1" of the invoice confirmation, which had no failures.
        Assert.Equal("0", Valor(confirmacion, "CodigoResultado"))
        Assert.Equal("Procesados:(1) - Fallaron:(1)", Valor(confirmacion, "Descripcion"))
        Assert.Equal({"El nombre del resumen no es valido"}, Textos(confirmacion, "DescripcionError"))
        ' The failed detail does not block the valid one: its summary is no longer listed.
        Assert.DoesNotContain(nombre, ConsultarResumenes().Select(Function(e) Valor(e, "NombreResumen")))
    End Sub

    ' XCE devuelve el XML guardado de la factura; RCE su CDR, que llegó en zip. Un zip cortado no da Resultado true.
    <Fact>
    Public Sub DevuelveElXmlGuardadoYElCdrDelZip()
        Dim numero = RegistrarFactura("F171")
        Dim nombre = RucEmpresa & "-01-F171-" & numero & ".xml"
        Dim cdr = "<?xml version=""1.0"" encoding=""UTF-8""?><ar:ApplicationResponse xmlns:ar=""urn:oasis:names:specification:ubl:schema:xsd:ApplicationResponse-2"">" &
            "<cbc:ResponseCode xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">0</cbc:ResponseCode></ar:ApplicationResponse>"
        ' The CDR is stored zipped under the entry name "R-" plus the XML file name. It is written
        ' through the non-seekable stream, so its sizes follow the data.
        Responder("F171", numero, "", 0, "La Factura numero F171-" & numero & ", ha sido aceptada", Zip("R-" & nombre, Text.Encoding.UTF8.GetBytes(cdr)))

        Dim consulta = "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F171</Serie><Numero>" & numero & "</Numero>"
        Dim xml = Llamar("ConsultarXMLComprobante", "<objENconsulta>" & Autenticacion() & consulta & "<TipoConsulta>XCE</TipoConsulta></objENconsulta>")
        Assert.Equal("true", Valor(xml, "Resultado"))
        Assert.Equal(nombre, Valor(xml, "NombreXML"))
        ' Guardado: el XML firmado, sin byte 0 final; se devuelve tal cual.
        Dim guardado = BytesDeHex(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x WHERE x.nombrearchivoxml = '" & nombre & "'"))
        ' Here the stored bytes come back with no byte order mark added, unlike Obtener_XML, which
        ' prepends one.
        Assert.Equal(guardado, Convert.FromBase64String(Valor(xml, "ArchivoXML")))

        Dim respuesta = Llamar("ConsultarXMLComprobante", "<objENconsulta>" & Autenticacion() & consulta & "<TipoConsulta>RCE</TipoConsulta></objENconsulta>")
        Assert.Equal("true", Valor(respuesta, "Resultado"))
        Assert.Equal("La Factura numero F171-" & numero & ", ha sido aceptada", Valor(respuesta, "Descripcion"))
        ' The returned name is the name of the entry inside the zip.
        Assert.Equal("R-" & nombre, Valor(respuesta, "NombreXML"))
        ' The unzipped CDR comes back with the three-byte UTF-8 byte order mark in front.
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}.Concat(Text.Encoding.UTF8.GetBytes(cdr)).ToArray(), Convert.FromBase64String(Valor(respuesta, "ArchivoXML")))

        Dim otra = RegistrarFactura("F171")
        ' Only the first 20 bytes of a valid zip are stored, so the CDR cannot be extracted and
        ' the RCE query below gives Resultado false.
        Responder("F171", otra, "", 0, "La Factura numero F171-" & otra & ", ha sido aceptada", Zip("R-" & nombre, Text.Encoding.UTF8.GetBytes(cdr)).Take(20).ToArray())
        Assert.Equal("false", Valor(Llamar("ConsultarXMLComprobante", "<objENconsulta>" & Autenticacion() & consulta.Replace(numero, otra) &
            "<TipoConsulta>RCE</TipoConsulta></objENconsulta>"), "Resultado"))
    End Sub

    ' ModUtil (Friend): p_DescomprimirZip deja la entrada entera aunque la cabecera del zip no traiga su tamaño;
    ' ComprimirUnArchivo no calla que falta el archivo de entrada.
    <Fact>
    Public Sub DescomprimeLaEntradaEnteraYNoCallaUnArchivoQueFalta()
        Dim modulo = ModUtil()
        ' NumeroNuevo gives each run its own temporary folder.
        Dim carpeta = Path.Combine(Path.GetTempPath(), "zip-" & NumeroNuevo())
        Directory.CreateDirectory(carpeta)
        ' The numbers 0 to 4999 joined by commas come to 23889 bytes: 18890 digits plus 4999
        ' commas. All of them are compared byte for byte after extraction.
        Dim contenido = Text.Encoding.UTF8.GetBytes(String.Join(",", Enumerable.Range(0, 5000)))
        ' Zip writes through a non-seekable stream, so the entry's local header lacks its sizes;
        ' this is the case p_DescomprimirZip must handle.
        File.WriteAllBytes(Path.Combine(carpeta, "R.zip"), Zip("R.xml", contenido))
        ' Invoke with Nothing calls the Shared method, which takes the folder and the zip name and
        ' returns True boxed.
        Assert.Equal(True, modulo.GetMethod("p_DescomprimirZip").Invoke(Nothing, New Object() {carpeta, "R.zip"}))
        ' The entry is extracted into the same folder under its own name.
        Assert.Equal(contenido, File.ReadAllBytes(Path.Combine(carpeta, "R.xml")))

        ' Invoke wraps any exception from the called method in TargetInvocationException, so the
        ' actual error is read from InnerException.
        Dim fallo = Assert.Throws(Of TargetInvocationException)(Function() modulo.GetMethod("ComprimirUnArchivo").Invoke(Nothing, New Object() {Path.Combine(carpeta, "no-existe.xml"), Path.Combine(carpeta, "N.zip")}))
        Assert.IsType(Of FileNotFoundException)(fallo.InnerException)
    End Sub

    <Fact>
    Public Sub RechazaUnaCantidadDeCero()
        Dim respuesta = Llamar("ConsultarRespuestaComprobante", "<objConsultaComprobante>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><CantidadComprobante>0</CantidadComprobante></objConsultaComprobante>")
        Assert.Equal("-1", Valor(respuesta, "CodigoResultado"))
        Assert.Equal("El parametro CantidadComprobante debe ser mayor a 0", Valor(respuesta, "Descripcion"))
    End Sub

    <Fact>
    Public Sub RechazaUnTipoDeConsultaDesconocido()
        ' ABC is neither XCE nor RCE, the two types this class shows succeeding, so Resultado
        ' comes back false.
        Dim respuesta = Llamar("ConsultarXMLComprobante", "<objENconsulta>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante>" &
            "<Serie>F171</Serie><Numero>1</Numero><TipoConsulta>ABC</TipoConsulta></objENconsulta>")
        Assert.Equal("false", Valor(respuesta, "Resultado"))
        Assert.Equal("El valor del tipo de consulta es invalido", Valor(respuesta, "Descripcion"))
    End Sub
End Class
