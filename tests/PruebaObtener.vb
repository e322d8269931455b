Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' Obtener_XML, Obtener_PDF y Obtener_ResultadosComprobante sobre facturas (serie F181) registradas,
''' otorgadas, rechazadas por el receptor y dadas de baja por el servicio. La representación impresa
''' y la respuesta de SUNAT, que ningún método web escribe, las deja PruebaObtener.sql.
''' </summary>
Public Class PruebaObtener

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

    Private Shared Function Bytes(hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    ''' <summary>Carga PruebaObtener.sql para la factura F181-numero con las variables dadas (nombre, valor, ...).</summary>
    Private Shared Sub Sembrar(numero As String, ParamArray variables As String())
        Dim ordenes = "\set serie 'F181'" & vbLf & "\set numero '" & numero & "'" & vbLf
        For i = 0 To variables.Length - 1 Step 2
            ordenes &= "\set " & variables(i) & " '" & variables(i + 1) & "'" & vbLf
        Next
        Psql(ordenes & "\i " & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "PruebaObtener.sql")))
    End Sub

    Private Shared Function Peticion(numero As String) As String
        Return "<oENPeticion>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F181</Serie><Numero>" & numero &
            "</Numero><IndicadorComprobante>1</IndicadorComprobante></oENPeticion><Cadena></Cadena>"
    End Function

    Private Shared Function Resultados(numero As String) As XmlElement
        Return Llamar("Obtener_ResultadosComprobante", "<oENComprobante>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante>" &
            "<Serie>F181</Serie><Numero>" & numero & "</Numero></oENComprobante><Rechazo>false</Rechazo><FechaOtorgamiento>2000-01-01T00:00:00</FechaOtorgamiento>" &
            "<RptCDR></RptCDR><Rpt_Anulacion>false</Rpt_Anulacion><strError></strError>")
    End Function

    ' El XML de cada factura es el guardado (sin el byte 0 final), con la marca de orden de bytes que pide su Encoding UTF-8.
    <Fact>
    Public Sub DevuelveElXmlGuardadoDeDosFacturas()
        For Each numero In {RegistrarFactura("F181"), RegistrarFactura("F181")}
            Dim nombre = RucEmpresa & "-01-F181-" & numero & ".xml"
            Dim respuesta = Llamar("Obtener_XML", Peticion(numero))
            Assert.Equal("", Valor(respuesta, "Cadena"))
            Assert.Equal(nombre, Valor(respuesta, "NombreXML"))
            Dim guardado = Bytes(Psql("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x WHERE x.nombrearchivoxml = '" & nombre & "'"))
            Assert.Equal(0, guardado.Last())
            Assert.Equal(New Byte() {&HEF, &HBB, &HBF}.Concat(guardado.Take(guardado.Length - 1)).ToArray(), Convert.FromBase64String(Valor(respuesta, "ArchivoXML")))
        Next
    End Sub

    <Fact>
    Public Sub DevuelveLaRepresentacionImpresaGuardada()
        Dim numero = RegistrarFactura("F181")
        Dim pdf = Text.Encoding.ASCII.GetBytes("%PDF-1.4" & vbLf & "% representacion impresa F181-" & numero & vbLf & "%%EOF" & vbLf)
        Sembrar(numero, "nombre", RucEmpresa & "-01-F181-" & numero & ".pdf", "pdf", BitConverter.ToString(pdf).Replace("-", ""))
        Dim respuesta = Llamar("Obtener_PDF", Peticion(numero))
        Assert.Equal("", Valor(respuesta, "Cadena"))
        Assert.Equal(RucEmpresa & "-01-F181-" & numero & ".pdf", Valor(respuesta, "NombrePDF"))
        Assert.Equal(pdf, Convert.FromBase64String(Valor(respuesta, "ArchivoPDF")))
    End Sub

    ' Una factura otorgada y aceptada por SUNAT; otra rechazada por el receptor y dada de baja.
    <Fact>
    Public Sub DevuelveLosEstadosGuardados()
        Dim otorgada = RegistrarFactura("F181")
        Assert.Equal("1", Valor(Llamar("RegistrarOtorgamiento", "<oENPeticionOtorgamiento>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa & "</RucEmpresa>" &
            "<ENComprobanteOtorgar><ENComprobanteOtorgar><TipoComprobante>01</TipoComprobante><Serie>F181</Serie><Numero>" & otorgada & "</Numero>" &
            "<FechaOtorgamiento>2031-05-06T07:08:09</FechaOtorgamiento></ENComprobanteOtorgar></ENComprobanteOtorgar></oENPeticionOtorgamiento>"), "Resultado"))
        Sembrar(otorgada, "descripcion", "La Factura numero F181-" & otorgada & ", ha sido aceptada")
        Dim estados = Resultados(otorgada)
        Assert.Equal("true", Valor(estados, "Obtener_ResultadosComprobanteResult"))
        Assert.Equal("2031-05-06T07:08:09", Valor(estados, "FechaOtorgamiento"))
        Assert.Equal("false", Valor(estados, "Rechazo"))
        Assert.Equal("La Factura numero F181-" & otorgada & ", ha sido aceptada", Valor(estados, "RptCDR"))
        Assert.Equal("false", Valor(estados, "Rpt_Anulacion"))

        Dim anulada = RegistrarFactura("F181")
        Assert.Equal("Se realizo un procesado correctamente", Valor(Llamar("ConfirmarEstadoComprobante", "<oENPeticionConfirmacion>" & Autenticacion() &
            "<RucEmpresa>" & RucEmpresa & "</RucEmpresa><ListaConfirmacionComprobante><ENListaConfirmacionComprobante><TipoComprobante>01</TipoComprobante>" &
            "<Serie>F181</Serie><Numero>" & anulada & "</Numero><IdComprobanteEmisor>0</IdComprobanteEmisor><Otorgado>false</Otorgado><Leido>true</Leido>" &
            "<Rechazo>true</Rechazo></ENListaConfirmacionComprobante></ListaConfirmacionComprobante></oENPeticionConfirmacion>"), "Descripcion"))
        Dim hoy = Date.Today.ToString("yyyy-MM-dd")
        Assert.Equal("true", Valor(Llamar("RegistrarComunicacionBaja", "<oGeneral><oENEmpresa><Ruc>" & RucEmpresa & "</Ruc></oENEmpresa><oENNumeradosNoEmitidosCab>" &
            "<FechaEmision>" & hoy & "</FechaEmision><FechaGeneracion>" & hoy & "</FechaGeneracion><NumeradosNoEmitidos><ENNumeradosNoEmitidos>" &
            "<MotivoBaja>ERROR EN LA EMISION</MotivoBaja><CodigoTipoDocumento>01</CodigoTipoDocumento><Item>1</Item><SerieDocumento>F181</SerieDocumento>" &
            "<NumeroDocumento>" & anulada & "</NumeroDocumento></ENNumeradosNoEmitidos></NumeradosNoEmitidos></oENNumeradosNoEmitidosCab>" & Autenticacion() &
            "</oGeneral><Cadena></Cadena><IdCliente>181</IdCliente>"), "RegistrarComunicacionBajaResult"))
        estados = Resultados(anulada)
        Assert.Equal("true", Valor(estados, "Obtener_ResultadosComprobanteResult"))
        Assert.Equal("true", Valor(estados, "Rechazo"))
        Assert.Equal("", Valor(estados, "RptCDR"))
        Assert.Equal("true", Valor(estados, "Rpt_Anulacion"))
    End Sub

    <Fact>
    Public Sub ElXmlDeUnNumeroNoRegistradoNoSeEncuentra()
        Dim respuesta = Llamar("Obtener_XML", Peticion("99999999"))
        Assert.Equal("No se encuentra registrado el comprobante solicitado.", Valor(respuesta, "Cadena"))
        Assert.Equal(0, respuesta.GetElementsByTagName("Obtener_XMLResult", "http://tempuri.org/").Count)
    End Sub

    <Fact>
    Public Sub ElPdfDeUnNumeroNoRegistradoNoSePuedeObtener()
        Dim respuesta = Llamar("Obtener_PDF", Peticion("99999999"))
        Assert.Equal("No se puede obtener la representación impresa Empresa: " & RucEmpresa, Valor(respuesta, "Cadena"))
        Assert.Equal(0, respuesta.GetElementsByTagName("Obtener_PDFResult", "http://tempuri.org/").Count)
    End Sub
End Class
