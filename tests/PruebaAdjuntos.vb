Imports System.Text
Imports System.Xml
Imports Xunit

''' <summary>
''' RegistrarAdjunto, ConsultarComprobanteAdjunto y ConsultarAdjunto sobre una factura registrada.
''' Cada prueba registra su factura por el servicio (Registrar).
''' </summary>
Public Class PruebaAdjuntos
    Private Const Ns As String = "http://tempuri.org/"
    Private Const Receptor As String = "20512345678"
    Private Shared ReadOnly Azar As New Random()
    Private Shared ReadOnly Pdf As Byte() = Encoding.ASCII.GetBytes("%PDF-1.4 adjunto de prueba")
    Private Shared ReadOnly Txt As Byte() = Encoding.UTF8.GetBytes("texto del adjunto")

    ''' <summary>Una factura F020 de numero nuevo de la empresa a Receptor, registrada por el servicio; devuelve el numero.</summary>
    Private Shared Function Sembrar() As String
        Dim numero As String
        SyncLock Azar
            numero = Azar.Next(10000000, 99999999).ToString()
        End SyncLock
        RegistrarFactura("F020", numero)
        Return numero
    End Function

    ''' <summary>Registra por el servicio una factura UBL 2.1 de una linea (100.00 + IGV 18.00) a Receptor.</summary>
    Private Shared Sub RegistrarFactura(serie As String, numero As String)
        Dim respuesta = Servicio.Llamar("Registrar", "<oGeneral><oENComprobante><Ruc>" & Receptor & "</Ruc><RazonSocial>CLIENTE DE PRUEBA S.A.C.</RazonSocial>" &
            "<Serie>" & serie & "</Serie><Numero>" & numero & "</Numero><FechaEmision>" & Date.Today.ToString("yyyy-MM-dd") & "T00:00:00</FechaEmision>" &
            "<ImporteTotal>118.00</ImporteTotal><TipoComprobante>01</TipoComprobante><TipoDocumentoIdentidad>6</TipoDocumentoIdentidad><Moneda>PEN</Moneda>" &
            "<ClienteDireccion>AV. AREQUIPA 123</ClienteDireccion><ComprobanteImpuestos><ENComprobanteImpuestos><ImporteTributo>18.00</ImporteTributo>" &
            "<ImporteExplicito>18.00</ImporteExplicito><CodigoTributo>1000</CodigoTributo><DesTributo>IGV</DesTributo><CodigoUN>VAT</CodigoUN>" &
            "<Porcentaje>18</Porcentaje><MontoBase>100.00</MontoBase></ENComprobanteImpuestos></ComprobanteImpuestos><ComprobanteDetalle>" &
            "<ENComprobanteDetalle><Codigo>P001</Codigo><Item>1</Item><Cantidad>1</Cantidad><Total>100.00</Total><Descripcion>PRODUCTO 1</Descripcion>" &
            "<ValorVentaUnitario>100.00</ValorVentaUnitario><UnidadComercial>NIU</UnidadComercial><ValorVentaUnitarioIncIgv>118.00</ValorVentaUnitarioIncIgv>" &
            "<CodigoTipoPrecio>01</CodigoTipoPrecio><Determinante>1</Determinante><ComprobanteDetalleImpuestos><ENComprobanteDetalleImpuestos>" &
            "<ImporteTributo>18.00</ImporteTributo><ImporteExplicito>18.00</ImporteExplicito><AfectacionIGV>10</AfectacionIGV><CodigoTributo>1000</CodigoTributo>" &
            "<DesTributo>IGV</DesTributo><CodigoUN>VAT</CodigoUN><MontoBase>100.00</MontoBase><TasaAplicada>18</TasaAplicada></ENComprobanteDetalleImpuestos>" &
            "</ComprobanteDetalleImpuestos></ENComprobanteDetalle></ComprobanteDetalle><TipoOperacion>0101</TipoOperacion><HoraEmision>10:00:00</HoraEmision>" &
            "<TotalImpuesto>18.00</TotalImpuesto><TotalValorVenta>100.00</TotalValorVenta><TotalPrecioVenta>118.00</TotalPrecioVenta><VersionUbl>2.1</VersionUbl>" &
            "<MontosTotales><Gravado><Total>100.00</Total><GravadoIGV><Base>100.00</Base><ValorImpuesto>18.00</ValorImpuesto><Porcentaje>18</Porcentaje>" &
            "</GravadoIGV></Gravado></MontosTotales></oENComprobante><oENEmpresa><IdEmpresa>0</IdEmpresa><Ruc>" & Servicio.RucEmpresa & "</Ruc>" &
            "<NombreComercial>EFACT DEMO</NombreComercial><RazonSocial>EMPRESA DEMOSTRACION EFACT S.A.C.</RazonSocial><Departamento>LIMA</Departamento>" &
            "<Provincia>LIMA</Provincia><Distrito>LIMA</Distrito><CodDistrito>150101</CodDistrito><Urbanizacion>CERCADO DE LIMA</Urbanizacion>" &
            "<Calle>AV. JIRON DE LA UNION 100</Calle><IdPais>0</IdPais><IdEstado>0</IdEstado><IdUsuario>0</IdUsuario><CodPais>PE</CodPais>" &
            "<IdTipoDocumento>0</IdTipoDocumento><CodigoTipoDocumento>6</CodigoTipoDocumento><CodigoEstablecimientoSUNAT>0000</CodigoEstablecimientoSUNAT>" &
            "</oENEmpresa><IdSeguimiento>0</IdSeguimiento>" & Servicio.Autenticacion() & "</oGeneral><oTipoComprobante>Factura</oTipoComprobante>" &
            "<Cadena></Cadena><TipoCodigo>1</TipoCodigo><IdComprobanteCliente>1</IdComprobanteCliente><Otorgar>1</Otorgar>")
        Assert.Equal("true", Servicio.Valor(respuesta, "RegistrarResult"))
    End Sub

    Private Shared Function Registrar(numero As String, ParamArray archivos As Tuple(Of String, Byte())()) As XmlElement
        Dim lista As New StringBuilder()
        For Each a In archivos
            lista.Append("<ENAdjunto><ArchivoAdjunto>" & Convert.ToBase64String(a.Item2) & "</ArchivoAdjunto><NombreAdjunto>" &
                         a.Item1 & "</NombreAdjunto></ENAdjunto>")
        Next
        Return Servicio.Llamar("RegistrarAdjunto", "<oENComprobanteAdjuntos>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F020</Serie><Numero>" & numero &
            "</Numero><ListaAdjunto>" & lista.ToString() & "</ListaAdjunto></oENComprobanteAdjuntos>")
    End Function

    Private Shared Function Listar(codigo As Integer) As XmlElement
        Return Servicio.Llamar("ConsultarComprobanteAdjunto", "<oENPeticionComprobanteAdjunto>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><Codigo>" & codigo & "</Codigo><TipoPeticion>1</TipoPeticion><FechaConsulta>" &
            Date.Today.ToString("yyyy-MM-dd") & "T00:00:00</FechaConsulta></oENPeticionComprobanteAdjunto>")
    End Function

    ''' <summary>Nombres de los adjuntos listados de la factura F020-numero.</summary>
    Private Shared Function AdjuntosDe(respuesta As XmlElement, numero As String) As String()
        Dim nombres As New List(Of String)
        For Each adjunto As XmlElement In respuesta.GetElementsByTagName("ENListaAdjutos", Ns)
            If Servicio.Valor(adjunto, "Serie") = "F020" AndAlso Servicio.Valor(adjunto, "Numero").TrimStart("0"c) = numero Then
                nombres.Add(Servicio.Valor(adjunto, "Item") & ":" & Servicio.Valor(adjunto, "NombreAdjunto"))
            End If
        Next
        Return nombres.ToArray()
    End Function

    Private Shared Function Consultar(numero As String, item As Integer) As XmlElement
        Return Servicio.Llamar("ConsultarAdjunto", "<oENPeticionAdjunto>" & Servicio.Autenticacion() &
            "<RucEmisor>" & Servicio.RucEmpresa & "</RucEmisor><RucReceptor>" & Receptor & "</RucReceptor>" &
            "<TipoComprobante>01</TipoComprobante><Serie>F020</Serie><Numero>" & numero & "</Numero><Item>" & item &
            "</Item><TipoPeticion>1</TipoPeticion></oENPeticionAdjunto>")
    End Function

    <Fact>
    Public Sub RegistrarAdjuntoGuardaLosArchivosDeUnaFactura()
        Dim respuesta = Registrar(Sembrar(), Tuple.Create("factura.pdf", Pdf), Tuple.Create("nota.txt", Txt))
        Assert.Equal("1", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("Se Registraron 2 archivos Correctamente ", Servicio.Valor(respuesta, "Descripcion"))
    End Sub

    <Fact>
    Public Sub ConsultarComprobanteAdjuntoListaLaFacturaYLuegoYaNoComoNueva()
        Dim numero = Sembrar()
        Assert.Equal("1", Servicio.Valor(Registrar(numero, Tuple.Create("factura.pdf", Pdf), Tuple.Create("nota.txt", Txt)), "Codigo"))

        Dim primera = Listar(1)
        Assert.Equal("0", Servicio.Valor(primera, "Respuesta"))
        Assert.Equal({"1:factura.pdf", "2:nota.txt"}, AdjuntosDe(primera, numero))
        Assert.Empty(AdjuntosDe(Listar(1), numero))
        Assert.Equal({"1:factura.pdf", "2:nota.txt"}, AdjuntosDe(Listar(0), numero))
    End Sub

    <Fact>
    Public Sub ConsultarAdjuntoDevuelveLosBytesDeCadaAdjuntoPorItem()
        Dim numero = Sembrar()
        Assert.Equal("1", Servicio.Valor(Registrar(numero, Tuple.Create("factura.pdf", Pdf), Tuple.Create("nota.txt", Txt)), "Codigo"))

        Dim primero = Consultar(numero, 1)
        Assert.Equal("0", Servicio.Valor(primero, "Respuesta"))
        Assert.Equal("factura.pdf", Servicio.Valor(primero, "NombreAdjunto"))
        Assert.Equal(Pdf, Convert.FromBase64String(Servicio.Valor(primero, "Archivo")))
        Dim segundo = Consultar(numero, 2)
        Assert.Equal("nota.txt", Servicio.Valor(segundo, "NombreAdjunto"))
        Assert.Equal(Txt, Convert.FromBase64String(Servicio.Valor(segundo, "Archivo")))
    End Sub

    <Fact>
    Public Sub RegistrarAdjuntoDeniegaUnaExtensionNoPermitida()
        Dim respuesta = Registrar(Sembrar(), Tuple.Create("a.exe", Txt))
        Assert.Equal("-2", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("Archivos Denegados", Servicio.Valor(respuesta, "Descripcion"))
        Assert.Equal("a.exe, tiene la extensión .exe la cual no esta permitida", Servicio.Valor(respuesta, "string"))
    End Sub

    <Fact>
    Public Sub ConsultarComprobanteAdjuntoRechazaUnCodigoFueraDeRango()
        Dim respuesta = Listar(5)
        Assert.Equal("2", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("Codigo no valido, solo se permiten 0 y 1", Servicio.Valor(respuesta, "Descripcion"))
    End Sub

    <Fact>
    Public Sub ConsultarAdjuntoRechazaElItemCero()
        Dim respuesta = Consultar("1", 0)
        Assert.Equal("2", Servicio.Valor(respuesta, "Respuesta"))
        Assert.Equal("El Item es como minimo 1", Servicio.Valor(respuesta, "Descripcion"))
    End Sub
End Class
