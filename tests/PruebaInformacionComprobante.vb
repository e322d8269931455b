Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultarInformacionComprobante y ConsultarComprobanteIndividual sobre facturas (serie F221)
''' registradas y dadas de baja por el servicio.
''' </summary>
Public Class PruebaInformacionComprobante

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

    ''' <summary>Registra una factura UBL 2.1 de dos líneas (295.00 con IGV); devuelve su número y en registro la respuesta.</summary>
    Private Shared Function RegistrarFactura(serie As String, ByRef registro As XmlElement) As String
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
        registro = respuesta
        Return numero
    End Function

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
        Assert.Equal("true", Valor(Llamar("RegistrarComunicacionBaja", "<oGeneral><oENEmpresa><Ruc>" & RucEmpresa & "</Ruc></oENEmpresa><oENNumeradosNoEmitidosCab>" &
            "<FechaEmision>" & hoy.ToString("yyyy-MM-dd") & "</FechaEmision><FechaGeneracion>" & hoy.ToString("yyyy-MM-dd") & "</FechaGeneracion><NumeradosNoEmitidos>" &
            "<ENNumeradosNoEmitidos><MotivoBaja>ERROR EN LA EMISION</MotivoBaja><CodigoTipoDocumento>01</CodigoTipoDocumento><Item>1</Item>" &
            "<SerieDocumento>F221</SerieDocumento><NumeroDocumento>" & anulada & "</NumeroDocumento></ENNumeradosNoEmitidos></NumeradosNoEmitidos>" &
            "</oENNumeradosNoEmitidosCab>" & Autenticacion() & "</oGeneral><Cadena></Cadena><IdCliente>221</IdCliente>"), "RegistrarComunicacionBajaResult"))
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
