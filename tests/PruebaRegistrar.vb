Imports System.Diagnostics
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Xunit

Public Class PruebaRegistrar

    Private Const Almacen As String = "/var/tmp/efact/repositorio/almacen.jks"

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

    ''' <summary>Una factura UBL 2.1 de dos líneas (2 x 100.00 y 1 x 50.00, IGV 18%) a un cliente con RUC.</summary>
    Private Shared Function Factura(serie As String, numero As String) As String
        Return "<oGeneral><oENComprobante><Ruc>20100070970</Ruc><RazonSocial>CLIENTE DE PRUEBA S.A.</RazonSocial><Serie>" & serie & "</Serie>" &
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
            "<oTipoComprobante>Factura</oTipoComprobante><Cadena></Cadena><TipoCodigo>1</TipoCodigo><IdComprobanteCliente>1</IdComprobanteCliente><Otorgar>1</Otorgar>"
    End Function

    ''' <summary>Primera columna de la primera fila de la consulta (psql sobre la base del servicio).</summary>
    Private Shared Function Consultar(sql As String) As String
        Dim inicio As New ProcessStartInfo("psql", "-h 127.0.0.1 -U efacturacion -d efacturacion -X -A -t -q -v ON_ERROR_STOP=1") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        inicio.EnvironmentVariables("PGPASSWORD") = "efacturacion"
        Using proceso = Process.Start(inicio)
            proceso.StandardInput.Write(sql)
            proceso.StandardInput.Close()
            Dim salida = proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
            Return salida.Trim()
        End Using
    End Function

    ''' <summary>El XML guardado (hex de la columna): el archivo firmado tal cual más el byte 0 final.</summary>
    Private Shared Function XmlGuardado(hex As String) As XmlDocument
        Dim bytes = Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
        Dim documento As New XmlDocument With {.PreserveWhitespace = True}
        documento.LoadXml(Text.Encoding.UTF8.GetString(bytes).TrimEnd(ChrW(0)).TrimStart(ChrW(&HFEFF)))
        Return documento
    End Function

    ''' <summary>
    ''' La firma verifica con el certificado del almacén JKS (exportado con keytool, que sin la clave lo lee sin
    ''' comprobar el almacén). SignedXml (System.Security, que el proyecto de pruebas no referencia) se toma por su nombre.
    ''' </summary>
    Private Shared Function FirmaVerifica(documento As XmlDocument) As Boolean
        Dim archivo = Path.GetTempFileName()
        Dim inicio As New ProcessStartInfo("keytool", "-exportcert -alias efact -keystore " & Almacen & " -file " & archivo) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using proceso = Process.Start(inicio)
            proceso.StandardInput.Close()
            proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
        End Using
        Dim certificado As New X509Certificate2(File.ReadAllBytes(archivo))
        File.Delete(archivo)
        Dim firma = CType(documento.GetElementsByTagName("Signature", "http://www.w3.org/2000/09/xmldsig#")(0), XmlElement)
        Dim firmado As Object = Activator.CreateInstance(Type.GetType("System.Security.Cryptography.Xml.SignedXml, System.Security, Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", True), documento)
        firmado.LoadXml(firma)
        Return firmado.CheckSignature(certificado, True)
    End Function

    ' La factura queda con sus dos líneas y su XML firmado; la respuesta trae el hash (DigestValue) y el código de barras (PNG).
    <Fact>
    Public Sub RegistraUnaFacturaDeDosLineasConSuXmlFirmado()
        Dim numero = NumeroNuevo()
        Dim respuesta = Llamar("Registrar", Factura("F801", numero))
        Assert.Equal("true", Valor(respuesta, "RegistrarResult"))
        Assert.Equal("Registrado Correctamente", Valor(respuesta, "Cadena"))
        Dim hash = Valor(respuesta, "CodigoHash")
        Assert.NotEqual("", hash)
        Dim barras = Convert.FromBase64String(Valor(respuesta, "CodigoBarras"))
        Assert.Equal(New Byte() {&H89, &H50, &H4E, &H47}, barras.Take(4).ToArray())

        Dim donde = " FROM facturacion.comprobante c WHERE c.tipocomprobante = '01' AND c.serie = 'F801' AND c.numero = '" & numero & "'"
        Assert.Equal("2|295.00|" & hash, Consultar("SELECT c.cantidaddetalle || '|' || c.importetotal || '|' || c.valorhash" & donde))
        Dim documento = XmlGuardado(Consultar("SELECT encode(x.archivoxml, 'hex') FROM facturacion.comprobantexml x WHERE x.idcomprobante = (SELECT c.idcomprobante" & donde & ")"))
        Dim espacios As New XmlNamespaceManager(documento.NameTable)
        espacios.AddNamespace("i", "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2")
        espacios.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        espacios.AddNamespace("cac", "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")
        espacios.AddNamespace("ds", "http://www.w3.org/2000/09/xmldsig#")
        Assert.Equal("F801-" & numero, documento.SelectSingleNode("/i:Invoice/cbc:ID", espacios).InnerText)
        Assert.Equal(2, documento.SelectNodes("/i:Invoice/cac:InvoiceLine", espacios).Count)
        Assert.Equal(hash, documento.SelectSingleNode("//ds:DigestValue", espacios).InnerText)
        Assert.True(FirmaVerifica(documento))
    End Sub

    ' La misma factura otra vez no se registra.
    <Fact>
    Public Sub RechazaLaMismaFacturaOtraVez()
        Dim numero = NumeroNuevo()
        Assert.Equal("true", Valor(Llamar("Registrar", Factura("F802", numero)), "RegistrarResult"))
        Dim otraVez = Llamar("Registrar", Factura("F802", numero))
        Assert.Equal("false", Valor(otraVez, "RegistrarResult"))
        Assert.Equal("El comprobante 01-F802-" & numero & " ya se encuentra registrado.", Valor(otraVez, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaUnaSerieVacia()
        Dim respuesta = Llamar("Registrar", Factura("", NumeroNuevo()))
        Assert.Equal("false", Valor(respuesta, "RegistrarResult"))
        Assert.Equal("No se ha enviado la serie del comprobante.", Valor(respuesta, "Cadena"))
    End Sub
End Class
