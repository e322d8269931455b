Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarXMLComprobante, ConsultarRespuestaComprobante, ConfirmarRespuestaComprobante,
''' ConsultarRespuestaResumen y ConfirmarRespuestaResumen. Las facturas (serie F171) y el resumen
''' (boletas B171) se registran por el servicio; las respuestas de SUNAT, que ningún método web
''' escribe, las deja PruebaRespuestaComprobante.sql.
''' </summary>
Public Class PruebaRespuestaComprobante

    Private Const Ns As String = "http://tempuri.org/"

    ''' <summary>Un número que no se repite entre corridas (centésimas de segundo, 8 dígitos).</summary>
    Private Shared Function NumeroNuevo() As String
        Return ((Date.Now.Ticks \ 100000) Mod 100000000).ToString()
    End Function

    Private Shared Function Linea(item As Integer, cantidad As String, precio As String, precioIgv As String, total As String, igv As String) As String
        Return "<ENComprobanteDetalle><Codigo>P00" & item & "</Codigo><Item>" & item & "</Item><Cantidad>" & cantidad & "</Cantidad><Total>" & total &
            "</Total><Descripcion>PRODUCTO " & item & "</Descripcion><ValorVentaUnitario>" & precio & "</ValorVentaUnitario>" &
            "<UnidadComercial>NIU</UnidadComercial><ValorVentaUnitarioIncIgv>" & precioIgv & "</ValorVentaUnitarioIncIgv><CodigoTipoPrecio>01</CodigoTipoPrecio>" &
            "<Determinante>1</Determinante><ComprobanteDetalleImpuestos><ENComprobanteDetalleImpuestos><ImporteTributo>" & igv & "</ImporteTributo>" &
            "<ImporteExplicito>" & igv & "</ImporteExplicito><AfectacionIGV>10</AfectacionIGV><CodigoTributo>1000</CodigoTributo><DesTributo>IGV</DesTributo>" &
            "<CodigoUN>VAT</CodigoUN><MontoBase>" & total & "</MontoBase><TasaAplicada>18</TasaAplicada></ENComprobanteDetalleImpuestos>" &
            "</ComprobanteDetalleImpuestos></ENComprobanteDetalle>"
    End Function

    ''' <summary>Registra una factura UBL 2.1 de dos líneas (295.00 con IGV) y devuelve su número.</summary>
    Private Shared Function RegistrarFactura(serie As String) As String
        Dim numero = NumeroNuevo()
        Dim respuesta = Llamar("Registrar", "<oGeneral><oENComprobante><Ruc>20100070970</Ruc><RazonSocial>CLIENTE DE PRUEBA S.A.</RazonSocial><Serie>" & serie & "</Serie>" &
            "<Numero>" & numero & "</Numero><FechaEmision>" & Date.Today.ToString("yyyy-MM-dd") & "T00:00:00</FechaEmision><ImporteTotal>295.00</ImporteTotal>" &
            "<TipoComprobante>01</TipoComprobante><TipoDocumentoIdentidad>6</TipoDocumentoIdentidad><Moneda>PEN</Moneda>" &
            "<ClienteDireccion>AV. AREQUIPA 123</ClienteDireccion><ComprobanteImpuestos><ENComprobanteImpuestos><ImporteTributo>45.00</ImporteTributo>" &
            "<ImporteExplicito>45.00</ImporteExplicito><CodigoTributo>1000</CodigoTributo><DesTributo>IGV</DesTributo><CodigoUN>VAT</CodigoUN>" &
            "<Porcentaje>18</Porcentaje><MontoBase>250.00</MontoBase></ENComprobanteImpuestos></ComprobanteImpuestos><ComprobanteDetalle>" &
            Linea(1, "2", "100.00", "118.00", "200.00", "36.00") & Linea(2, "1", "50.00", "59.00", "50.00", "9.00") & "</ComprobanteDetalle>" &
            "<TipoOperacion>0101</TipoOperacion><HoraEmision>10:00:00</HoraEmision><TotalImpuesto>45.00</TotalImpuesto>" &
            "<TotalValorVenta>250.00</TotalValorVenta><TotalPrecioVenta>295.00</TotalPrecioVenta><VersionUbl>2.1</VersionUbl>" &
            "<MontosTotales><Gravado><Total>250.00</Total><GravadoIGV><Base>250.00</Base><ValorImpuesto>45.00</ValorImpuesto><Porcentaje>18</Porcentaje>" &
            "</GravadoIGV></Gravado></MontosTotales></oENComprobante>" &
            "<oENEmpresa><IdEmpresa>0</IdEmpresa><Ruc>" & RucEmpresa & "</Ruc><NombreComercial>EFACT DEMO</NombreComercial>" &
            "<RazonSocial>EMPRESA DEMOSTRACION EFACT S.A.C.</RazonSocial><Departamento>LIMA</Departamento><Provincia>LIMA</Provincia>" &
            "<Distrito>LIMA</Distrito><CodDistrito>150101</CodDistrito><Urbanizacion>CERCADO DE LIMA</Urbanizacion><Calle>AV. JIRON DE LA UNION 100</Calle>" &
            "<IdPais>0</IdPais><IdEstado>0</IdEstado><IdUsuario>0</IdUsuario><CodPais>PE</CodPais><IdTipoDocumento>0</IdTipoDocumento>" &
            "<CodigoTipoDocumento>6</CodigoTipoDocumento><CodigoEstablecimientoSUNAT>0000</CodigoEstablecimientoSUNAT></oENEmpresa>" &
            "<IdSeguimiento>0</IdSeguimiento>" & Autenticacion() & "</oGeneral>" &
            "<oTipoComprobante>Factura</oTipoComprobante><Cadena></Cadena><TipoCodigo>1</TipoCodigo><IdComprobanteCliente>" & numero.Substring(numero.Length - 6) &
            "</IdComprobanteCliente><Otorgar>0</Otorgar>")
        Assert.Equal("true", Valor(respuesta, "RegistrarResult"))
        Return numero
    End Function

    ''' <summary>Registra el resumen de las boletas B171 1-5 y devuelve su nombre (RUC-RC-fecha-correlativo).</summary>
    Private Shared Function RegistrarResumen() As String
        Dim correlativo = NumeroNuevo()
        Dim respuesta = Llamar("RegistrarResumen", "<oResumen>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa & "</RucEmpresa><TipoDocumento>RC</TipoDocumento>" &
            "<FechaEmision>2033-01-17T00:00:00</FechaEmision><FechaGeneracion>2033-01-18T00:00:00</FechaGeneracion><Correlativo>" & correlativo & "</Correlativo>" &
            "<ResumenDetalle><ENResumenDetalle><TipoDocumento>03</TipoDocumento><Serie>B171</Serie><NumeroInicial>1</NumeroInicial><NumeroFinal>5</NumeroFinal>" &
            "<Moneda>PEN</Moneda><Total>590.00</Total><TotalCargos>0</TotalCargos><TotalGravadas>500.00</TotalGravadas><TotalExonerada>0</TotalExonerada>" &
            "<TotalInafectas>0</TotalInafectas><TotalExportacion>0</TotalExportacion><TotalGratuito>0</TotalGratuito><ResumenDetalleImpuesto>" &
            "<ENResumenDetalleImpuesto><CodigoTipoImpuesto>1000</CodigoTipoImpuesto><ImporteTotal>90.00</ImporteTotal><ImporteExplicito>90.00</ImporteExplicito>" &
            "</ENResumenDetalleImpuesto></ResumenDetalleImpuesto></ENResumenDetalle></ResumenDetalle></oResumen><IdResumenCliente>171</IdResumenCliente>")
        Assert.Equal("true", Valor(respuesta, "RegistrarResumenResult"))
        Return RucEmpresa & "-RC-20330118-" & correlativo
    End Function

    ''' <summary>Salida de psql (sin alinear) para las órdenes dadas, sobre la base del servicio; falla si psql falla.</summary>
    Private Shared Function Psql(ordenes As String) As String
        Dim inicio As New ProcessStartInfo("psql", "-h 127.0.0.1 -U efacturacion -d efacturacion -X -A -t -q -v ON_ERROR_STOP=1") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        inicio.EnvironmentVariables("PGPASSWORD") = "efacturacion"
        Using proceso = Process.Start(inicio)
            proceso.StandardInput.Write(ordenes)
            proceso.StandardInput.Close()
            Dim salida = proceso.StandardOutput.ReadToEnd()
            Dim errores = proceso.StandardError.ReadToEnd()
            proceso.WaitForExit()
            If proceso.ExitCode <> 0 Then Throw New Exception("psql: " & errores)
            Return salida.Trim()
        End Using
    End Function

    ''' <summary>Deja la respuesta de SUNAT de un comprobante o resumen (PruebaRespuestaComprobante.sql).</summary>
    Private Shared Sub Responder(serie As String, numero As String, resumen As String, respuesta As Integer, descripcion As String, archivo As Byte(), ParamArray errores As String())
        Dim variables = String.Format("\set serie '{0}'" & vbLf & "\set numero '{1}'" & vbLf & "\set resumen '{2}'" & vbLf & "\set respuesta {3}" & vbLf &
            "\set descripcion '{4}'" & vbLf & "\set archivo '{5}'" & vbLf & "\set errores '{6}'" & vbLf,
            serie, numero, resumen, respuesta, descripcion, BitConverter.ToString(archivo).Replace("-", ""), String.Join("|", errores))
        Psql(variables & "\i " & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "PruebaRespuestaComprobante.sql")))
    End Sub

    ''' <summary>Un zip con una sola entrada (System.IO.Compression, que el proyecto de pruebas no referencia, se toma por su nombre).</summary>
    Private Shared Function Zip(nombre As String, contenido As Byte()) As Byte()
        Dim ensamblado = ", System.IO.Compression, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b77a5c561934e089"
        Dim modo = [Enum].ToObject(Type.GetType("System.IO.Compression.ZipArchiveMode" & ensamblado, True), 1)
        Using flujo As New MemoryStream()
            Dim archivo As Object = Activator.CreateInstance(Type.GetType("System.IO.Compression.ZipArchive" & ensamblado, True), flujo, modo, True)
            Using entrada As Stream = archivo.CreateEntry(nombre).Open()
                entrada.Write(contenido, 0, contenido.Length)
            End Using
            archivo.Dispose()
            Return flujo.ToArray()
        End Using
    End Function

    Private Shared Function Bytes(hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    Private Shared Function ConsultarRespuestas() As List(Of XmlElement)
        Dim respuesta = Llamar("ConsultarRespuestaComprobante", "<objConsultaComprobante>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><CantidadComprobante>100000</CantidadComprobante></objConsultaComprobante>")
        Return respuesta.GetElementsByTagName("ENComprobanteRespuesta", Ns).Cast(Of XmlElement)().ToList()
    End Function

    Private Shared Function ConsultarResumenes() As List(Of XmlElement)
        Dim respuesta = Llamar("ConsultarRespuestaResumen", "<objENConsultarRespuestaResumen>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><CantidadResumen>100000</CantidadResumen></objENConsultarRespuestaResumen>")
        Return respuesta.GetElementsByTagName("ENResumenRespuesta", Ns).Cast(Of XmlElement)().ToList()
    End Function

    Private Shared Function Detalle(respuesta As XmlElement) As String()
        Return respuesta.GetElementsByTagName("string", Ns).Cast(Of XmlElement)().Select(Function(e) e.InnerText).ToArray()
    End Function

    ' Las dos facturas respondidas se listan con sus motivos; confirmada la aceptada, la siguiente consulta lista solo la rechazada.
    <Fact>
    Public Sub ListaLasRespuestasYLaConfirmadaYaNoVuelve()
        Dim aceptada = RegistrarFactura("F171")
        Dim rechazada = RegistrarFactura("F171")
        Responder("F171", aceptada, "", 0, "La Factura numero F171-" & aceptada & ", ha sido aceptada", New Byte() {})
        Responder("F171", rechazada, "", 1, "La Factura numero F171-" & rechazada & ", ha sido rechazada", New Byte() {},
                  "2017 - El numero de documento de identidad del receptor debe ser RUC", "3105 - El XML no contiene el tag de la leyenda")

        Dim lista = ConsultarRespuestas().Where(Function(e) Valor(e, "Serie") = "F171").ToDictionary(Function(e) Valor(e, "Numero"))
        Assert.Equal("0", Valor(lista(aceptada), "CodigoRespuesta"))
        Assert.Equal({"0 - Aceptado"}, Detalle(lista(aceptada)))
        Assert.Equal("1", Valor(lista(rechazada), "CodigoRespuesta"))
        Assert.Equal("La Factura numero F171-" & rechazada & ", ha sido rechazada", Valor(lista(rechazada), "DescripcionRespuesta"))
        Assert.Equal({"2017 - El numero de documento de identidad del receptor debe ser RUC", "3105 - El XML no contiene el tag de la leyenda"}, Detalle(lista(rechazada)))

        Dim confirmacion = Llamar("ConfirmarRespuestaComprobante", "<objENConfirmarRespuestaComprobante>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><DetalleComprobante><ENDetalleComprobante><Serie>F171</Serie><Numero>" & aceptada & "</Numero><TipoComprobante>01</TipoComprobante>" &
            "</ENDetalleComprobante></DetalleComprobante></objENConfirmarRespuestaComprobante>")
        Assert.Equal("1", Valor(confirmacion, "CodigoResultado"))
        Assert.Equal("Procesados:(1) - Fallaron:(0)", Valor(confirmacion, "Descripcion"))

        Dim despues = ConsultarRespuestas().Where(Function(e) Valor(e, "Serie") = "F171").Select(Function(e) Valor(e, "Numero")).ToList()
        Assert.DoesNotContain(aceptada, despues)
        Assert.Contains(rechazada, despues)
    End Sub

    ' El resumen respondido se lista con su motivo; confirmado, ya no vuelve.
    <Fact>
    Public Sub ListaLaRespuestaDelResumenYConfirmadoYaNoVuelve()
        Dim nombre = RegistrarResumen()
        Responder("", "", nombre, 1, "El resumen " & nombre & " ha sido rechazado", New Byte() {}, "2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID")

        Dim resumen = ConsultarResumenes().Single(Function(e) Valor(e, "NombreResumen") = nombre)
        Assert.Equal("1", Valor(resumen, "CodigoRespuesta"))
        Assert.Equal("RC", Valor(resumen, "TipoResumen"))
        Assert.Equal("171", Valor(resumen, "IdResumenCliente"))
        Assert.StartsWith("2033-01-17T00:00:00", Valor(resumen, "FechaEmisionResumen"))
        Assert.Equal({"2282 - Existe mas de un tag sac:AdditionalMonetaryTotal con el mismo ID"}, Detalle(resumen))

        Dim confirmacion = Llamar("ConfirmarRespuestaResumen", "<objENConfirmarRespuestaResumen>" & Autenticacion() & "<RucEmisor>" & RucEmpresa &
            "</RucEmisor><DetalleResumen><ENDetalleResumen><NombreResumen>" & nombre & "</NombreResumen><TipoResumen>RC</TipoResumen>" &
            "<IdResumenCliente>171</IdResumenCliente></ENDetalleResumen></DetalleResumen></objENConfirmarRespuestaResumen>")
        Assert.Equal("1", Valor(confirmacion, "CodigoResultado"))
        Assert.Equal("Procesados:(1) - Fallaron:(0)", Valor(confirmacion, "Descripcion"))
        Assert.DoesNotContain(nombre, ConsultarResumenes().Select(Function(e) Valor(e, "NombreResumen")))
    End Sub

    ' XCE devuelve el XML guardado de la factura; RCE su CDR, que llegó en zip.
    <Fact>
    Public Sub DevuelveElXmlGuardadoYElCdrDelZip()
        Dim numero = RegistrarFactura("F171")
        Dim nombre = RucEmpresa & "-01-F171-" & numero & ".xml"
        Dim cdr = "<?xml version=""1.0"" encoding=""UTF-8""?><ar:ApplicationResponse xmlns:ar=""urn:oasis:names:specification:ubl:schema:xsd:ApplicationResponse-2"">" &
            "<cbc:ResponseCode xmlns:cbc=""urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"">0</cbc:ResponseCode></ar:ApplicationResponse>"
        Responder("F171", numero, "", 0, "La Factura numero F171-" & numero & ", ha sido aceptada", Zip("R-" & nombre, Text.Encoding.UTF8.GetBytes(cdr)))

        Dim consulta = "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F171</Serie><Numero>" & numero & "</Numero>"
        Dim xml = Llamar("ConsultarXMLComprobante", "<objENconsulta>" & Autenticacion() & consulta & "<TipoConsulta>XCE</TipoConsulta></objENconsulta>")
        Assert.Equal("true", Valor(xml, "Resultado"))
        Assert.Equal(nombre, Valor(xml, "NombreXML"))
        ' Guardado: el XML firmado y un byte 0 final; se devuelve el XML solo.
        Dim guardado = Bytes(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x WHERE x.nombrearchivoxml = '" & nombre & "'"))
        Assert.Equal(guardado.Take(guardado.Length - 1).ToArray(), Convert.FromBase64String(Valor(xml, "ArchivoXML")))

        Dim respuesta = Llamar("ConsultarXMLComprobante", "<objENconsulta>" & Autenticacion() & consulta & "<TipoConsulta>RCE</TipoConsulta></objENconsulta>")
        Assert.Equal("true", Valor(respuesta, "Resultado"))
        Assert.Equal("La Factura numero F171-" & numero & ", ha sido aceptada", Valor(respuesta, "Descripcion"))
        Assert.Equal("R-" & nombre, Valor(respuesta, "NombreXML"))
        Assert.Equal(New Byte() {&HEF, &HBB, &HBF}.Concat(Text.Encoding.UTF8.GetBytes(cdr)).ToArray(), Convert.FromBase64String(Valor(respuesta, "ArchivoXML")))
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
        Dim respuesta = Llamar("ConsultarXMLComprobante", "<objENconsulta>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante>" &
            "<Serie>F171</Serie><Numero>1</Numero><TipoConsulta>ABC</TipoConsulta></objENconsulta>")
        Assert.Equal("false", Valor(respuesta, "Resultado"))
        Assert.Equal("El valor del tipo de consulta es invalido", Valor(respuesta, "Descripcion"))
    End Sub
End Class
