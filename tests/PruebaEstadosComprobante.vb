Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarComprobanteResumen (boletas B231 en un resumen registrado por RegistrarResumen) y
''' ConsultaDetalleEstadosComprobante (facturas F231 registradas, otorgadas y dadas de baja por el
''' servicio). La respuesta de SUNAT, que ningún método web escribe, la deja PruebaEstadosComprobante.sql.
''' </summary>
Public Class PruebaEstadosComprobante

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

    Private Shared Function Resumen(serie As String, numero As String) As XmlElement
        Return Llamar("ConsultarComprobanteResumen", "<enConsultarResumen>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>03</TipoComprobante>" &
            "<Serie>" & serie & "</Serie><Numero>" & numero & "</Numero></enConsultarResumen>")
    End Function

    Private Shared Function Estados(numero As String) As XmlElement
        Return Llamar("ConsultaDetalleEstadosComprobante", "<enConsultaIndividual>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante>" &
            "<Serie>F231</Serie><Numero>" & numero & "</Numero></enConsultaIndividual>")
    End Function

    ''' <summary>El primer elemento de ese nombre bajo el nodo.</summary>
    Private Shared Function Parte(nodo As XmlElement, nombre As String) As XmlElement
        Return CType(nodo.GetElementsByTagName(nombre, Ns)(0), XmlElement)
    End Function

    ' La boleta B231-3 está en el resumen de B231 1-5 que se acaba de registrar: se devuelven su código y sus fechas.
    <Fact>
    Public Sub DevuelveElResumenQueIncluyeLaBoleta()
        Dim correlativo = NumeroNuevo()
        Assert.Equal("true", Valor(Llamar("RegistrarResumen", "<oResumen>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa & "</RucEmpresa><TipoDocumento>RC</TipoDocumento>" &
            "<FechaEmision>2033-02-03T00:00:00</FechaEmision><FechaGeneracion>2033-02-04T00:00:00</FechaGeneracion><Correlativo>" & correlativo & "</Correlativo>" &
            "<ResumenDetalle><ENResumenDetalle><TipoDocumento>03</TipoDocumento><Serie>B231</Serie><NumeroInicial>1</NumeroInicial><NumeroFinal>5</NumeroFinal>" &
            "<Moneda>PEN</Moneda><Total>590.00</Total><TotalCargos>0</TotalCargos><TotalGravadas>500.00</TotalGravadas><TotalExonerada>0</TotalExonerada>" &
            "<TotalInafectas>0</TotalInafectas><TotalExportacion>0</TotalExportacion><TotalGratuito>0</TotalGratuito><ResumenDetalleImpuesto>" &
            "<ENResumenDetalleImpuesto><CodigoTipoImpuesto>1000</CodigoTipoImpuesto><ImporteTotal>90.00</ImporteTotal><ImporteExplicito>90.00</ImporteExplicito>" &
            "</ENResumenDetalleImpuesto></ResumenDetalleImpuesto></ENResumenDetalle></ResumenDetalle></oResumen><IdResumenCliente>231</IdResumenCliente>"),
            "RegistrarResumenResult"))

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
        Dim respuesta = Resumen("B231", "99999999")
        Assert.Equal("11", Valor(respuesta, "Codigo"))
        Assert.Equal("El comprobante B231-99999999 no se encuentra incluido en ningun resumen diario.", Valor(respuesta, "Mensaje"))
        Assert.Equal(0, respuesta.GetElementsByTagName("Resumen", Ns).Count)
    End Sub

    ' Una factura registrada, otorgada y aceptada por SUNAT: sus tres estados.
    <Fact>
    Public Sub DevuelveLosEstadosDeUnaFacturaOtorgadaYAceptada()
        Dim numero = RegistrarFactura("F231")
        Assert.Equal("1", Valor(Llamar("RegistrarOtorgamiento", "<oENPeticionOtorgamiento>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa & "</RucEmpresa>" &
            "<ENComprobanteOtorgar><ENComprobanteOtorgar><TipoComprobante>01</TipoComprobante><Serie>F231</Serie><Numero>" & numero & "</Numero>" &
            "<FechaOtorgamiento>2031-07-08T09:10:11</FechaOtorgamiento></ENComprobanteOtorgar></ENComprobanteOtorgar></oENPeticionOtorgamiento>"), "Resultado"))
        Psql("\set serie 'F231'" & vbLf & "\set numero '" & numero & "'" & vbLf & "\set descripcion 'La Factura numero F231-" & numero & ", ha sido aceptada'" & vbLf &
             "\i " & Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "PruebaEstadosComprobante.sql")))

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
        Dim transmision = Parte(respuesta, "EstadoTransmision")
        Assert.Equal("E", Valor(transmision, "EstadoTransmision"))
        Assert.Equal("", Valor(transmision, "CodigoComunicado"))
    End Sub

    ' Una factura dada de baja: su comunicación de baja y el motivo.
    <Fact>
    Public Sub DevuelveLaBajaDeUnaFacturaAnulada()
        Dim numero = RegistrarFactura("F231")
        Dim hoy = Date.Today
        Assert.Equal("true", Valor(Llamar("RegistrarComunicacionBaja", "<oGeneral><oENEmpresa><Ruc>" & RucEmpresa & "</Ruc></oENEmpresa><oENNumeradosNoEmitidosCab>" &
            "<FechaEmision>" & hoy.ToString("yyyy-MM-dd") & "</FechaEmision><FechaGeneracion>" & hoy.ToString("yyyy-MM-dd") & "</FechaGeneracion><NumeradosNoEmitidos>" &
            "<ENNumeradosNoEmitidos><MotivoBaja>ERROR EN EL RUC DEL CLIENTE</MotivoBaja><CodigoTipoDocumento>01</CodigoTipoDocumento><Item>1</Item>" &
            "<SerieDocumento>F231</SerieDocumento><NumeroDocumento>" & numero & "</NumeroDocumento></ENNumeradosNoEmitidos></NumeradosNoEmitidos>" &
            "</oENNumeradosNoEmitidosCab>" & Autenticacion() & "</oGeneral><Cadena></Cadena><IdCliente>231</IdCliente>"), "RegistrarComunicacionBajaResult"))

        Dim respuesta = Estados(numero)
        Assert.Equal("0", Valor(respuesta, "Codigo"))
        Assert.Equal("PENDIENTE", Valor(Parte(respuesta, "EstadoSUNAT"), "EstadoSUNAT"))
        Dim transmision = Parte(respuesta, "EstadoTransmision")
        Assert.Equal("B", Valor(transmision, "EstadoTransmision"))
        Assert.StartsWith("RA-" & hoy.ToString("yyyyMMdd") & "-", Valor(transmision, "CodigoComunicado"))
        Assert.Equal("ERROR EN EL RUC DEL CLIENTE", Valor(transmision, "MotivoBaja"))
        Assert.StartsWith(hoy.ToString("yyyy-MM-dd"), Valor(transmision, "FechaEstado"))
    End Sub

    <Fact>
    Public Sub UnaSerieQueNoEmpiezaConBRespondeDiez()
        Dim respuesta = Resumen("F001", "1")
        Assert.Equal("10", Valor(respuesta, "Codigo"))
        Assert.Equal("La serie del comprobante debe iniciar con la letra B.", Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub UnNumeroDeNueveDigitosRespondeNueve()
        Dim respuesta = Estados("123456789")
        Assert.Equal("9", Valor(respuesta, "Codigo"))
        Assert.Equal("El número del comprobante debe constar como máximo de 8 dígitos.", Valor(respuesta, "Mensaje"))
    End Sub
End Class
