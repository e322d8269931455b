Imports System.Diagnostics
Imports System.IO
Imports System.Xml
Imports Xunit

''' <summary>
''' ConsultaEstadoCorreo, ConfirmaEstadoCorreo, ConsultaEstadoCorreoComprobante y ReenviarCorreo.
''' Los correos de los comprobantes los registra el programa que envia los correos, no un metodo del
''' servicio: cada prueba registra sus facturas por el servicio y siembra sus correos con PruebaCorreo.sql.
''' </summary>
Public Class PruebaCorreo
    Private Const Ns As String = "http://tempuri.org/"
    Private Const Receptor As String = "20512345678"
    Private Shared ReadOnly Azar As New Random()

    ''' <summary>Una factura F024 de numero nuevo registrada hoy por el servicio y el correo que le envio el programa de
    ''' correos (PruebaCorreo.sql); devuelve (numero, IdCorreo).</summary>
    Private Shared Function Sembrar() As Tuple(Of String, String)
        Dim numero As String
        SyncLock Azar
            numero = Azar.Next(10000000, 99999999).ToString()
        End SyncLock
        RegistrarFactura("F024", numero)
        Dim archivo = Path.Combine(Path.GetDirectoryName(New Uri(GetType(PruebaCorreo).Assembly.CodeBase).LocalPath), "..", "..", "PruebaCorreo.sql")
        Dim inicio As New ProcessStartInfo("psql", "-h 127.0.0.1 -U efacturacion -X -q -At -v ON_ERROR_STOP=1 -v serie=F024" &
            " -v numero=" & numero & " -f """ & archivo & """ efacturacion")
        inicio.UseShellExecute = False
        inicio.RedirectStandardOutput = True
        inicio.EnvironmentVariables("PGPASSWORD") = "efacturacion"
        Using psql = Process.Start(inicio)
            Dim salida = psql.StandardOutput.ReadToEnd().Trim()
            psql.WaitForExit()
            Assert.Equal(0, psql.ExitCode)
            Assert.NotEqual("", salida)
            Return Tuple.Create(numero, salida)
        End Using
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

    Private Shared Function Consultar(Optional fecha As String = Nothing) As XmlElement
        If fecha Is Nothing Then fecha = Date.Today.ToString("yyyy/MM/dd")
        Return Servicio.Llamar("ConsultaEstadoCorreo", "<enConsultaEstadoCorreo>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><Cantidad>100000</Cantidad><FechaEmision>" & fecha & "</FechaEmision></enConsultaEstadoCorreo>")
    End Function

    ''' <summary>Los correos listados de la factura F024-numero.</summary>
    Private Shared Function CorreosDe(respuesta As XmlElement, numero As String) As List(Of XmlElement)
        Dim lista As New List(Of XmlElement)
        For Each correo As XmlElement In respuesta.GetElementsByTagName("ENCorreoComprobanteConsulta", Ns)
            If Servicio.Valor(correo, "Serie") = "F024" AndAlso Servicio.Valor(correo, "Numero") = numero Then lista.Add(correo)
        Next
        Return lista
    End Function

    <Fact>
    Public Sub ConsultaEstadoCorreoListaLosCorreosDeLosComprobantesDeLaFecha()
        Dim primero = Sembrar()
        Dim segundo = Sembrar()
        Dim respuesta = Consultar()
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Dim correo = Assert.Single(CorreosDe(respuesta, primero.Item1))
        Assert.Equal(primero.Item2, Servicio.Valor(correo, "IdCorreo"))
        Assert.Equal("cliente@cliente.pe", Servicio.Valor(correo, "Para"))
        Assert.Equal("2", Servicio.Valor(correo, "Estado"))
        Assert.Equal("01", Servicio.Valor(correo, "TipoComprobante"))
        Assert.Equal(segundo.Item2, Servicio.Valor(Assert.Single(CorreosDe(respuesta, segundo.Item1)), "IdCorreo"))
    End Sub

    <Fact>
    Public Sub ConfirmaEstadoCorreoCambiaElEstadoQueMuestraLaConsulta()
        Dim factura = Sembrar()
        Dim respuesta = Servicio.Llamar("ConfirmaEstadoCorreo", "<enConfirmaEstadoCorreo>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><IdCorreo>" & factura.Item2 & "</IdCorreo></enConfirmaEstadoCorreo>")
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("4", Servicio.Valor(Assert.Single(CorreosDe(Consultar(), factura.Item1)), "Estado"))
    End Sub

    <Fact>
    Public Sub ConsultaEstadoCorreoComprobanteDevuelveLosCorreosDelComprobante()
        Dim factura = Sembrar()
        Dim respuesta = Servicio.Llamar("ConsultaEstadoCorreoComprobante", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F024</Serie><Numero>" &
            factura.Item1 & "</Numero></enEntradaCorreoReenvio>")
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal(factura.Item1, Servicio.Valor(respuesta, "Numero"))
        Dim correo = Assert.Single(respuesta.GetElementsByTagName("ENCorreoConsulta", Ns).Cast(Of XmlElement)())
        Assert.Equal("cliente@cliente.pe", Servicio.Valor(correo, "Para"))
        Assert.Equal("2", Servicio.Valor(correo, "Estado"))
        Assert.Equal("EMISION", Servicio.Valor(correo, "TipoCorreo"))
    End Sub

    <Fact>
    Public Sub ReenviarCorreoRegistraUnReenvioQueMuestraLaConsulta()
        Dim factura = Sembrar()
        Dim respuesta = Servicio.Llamar("ReenviarCorreo", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<RucEmisor>" & Servicio.RucEmpresa & "</RucEmisor><TipoComprobante>01</TipoComprobante><Serie>F024</Serie><Numero>" &
            factura.Item1 & "</Numero><Correo>otro@cliente.pe</Correo></enEntradaCorreoReenvio>")
        Assert.Equal("0", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("Proceso realizado satisfactoriamente.", Servicio.Valor(respuesta, "Descripcion"))
        Dim correos = CorreosDe(Consultar(), factura.Item1)
        Assert.Equal(2, correos.Count)
        Assert.Equal("otro@cliente.pe", Servicio.Valor(correos(1), "Para"))
        Assert.Equal("REENVIO", Servicio.Valor(correos(1), "TipoCorreo"))
        Assert.Equal("1", Servicio.Valor(correos(1), "Estado"))
    End Sub

    <Fact>
    Public Sub ConfirmaEstadoCorreoRechazaElIdCorreoCero()
        Dim respuesta = Servicio.Llamar("ConfirmaEstadoCorreo", "<enConfirmaEstadoCorreo>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><IdCorreo>0</IdCorreo></enConfirmaEstadoCorreo>")
        Assert.Equal("6", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("La cantidad debe ser un número entero positivo.", Servicio.Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub ConsultaEstadoCorreoRechazaUnaFechaFutura()
        Dim respuesta = Consultar(Date.Today.AddDays(2).ToString("yyyy/MM/dd"))
        Assert.Equal("8", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("La fecha de emisión debe ser menor o igual a la fecha actual.", Servicio.Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub ConsultaEstadoCorreoComprobanteRechazaUnaSerieDeTresCaracteres()
        Dim respuesta = Servicio.Llamar("ConsultaEstadoCorreoComprobante", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<Ruc>" & Servicio.RucEmpresa & "</Ruc><TipoComprobante>01</TipoComprobante><Serie>F01</Serie><Numero>1</Numero></enEntradaCorreoReenvio>")
        Assert.Equal("7", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("La serie del comprobante debe constar de 4 caracteres alfanuméricos.", Servicio.Valor(respuesta, "Mensaje"))
    End Sub

    <Fact>
    Public Sub ReenviarCorreoRechazaUnCorreoMalFormado()
        Dim respuesta = Servicio.Llamar("ReenviarCorreo", "<enEntradaCorreoReenvio>" & Servicio.Autenticacion() &
            "<RucEmisor>" & Servicio.RucEmpresa & "</RucEmisor><TipoComprobante>01</TipoComprobante><Serie>F024</Serie>" &
            "<Numero>1</Numero><Correo>abc</Correo></enEntradaCorreoReenvio>")
        Assert.Equal("12", Servicio.Valor(respuesta, "Codigo"))
        Assert.Equal("El formato del correo no es válido.", Servicio.Valor(respuesta, "Descripcion"))
    End Sub
End Class
