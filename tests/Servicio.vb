Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography.Xml
Imports System.Xml
Imports DLL_AccesoDatos
Imports Xunit

''' <summary>
''' Calls the running web service (start.sh serves it) the way a client does: a SOAP 1.1 envelope by HTTP POST.
''' Also the helpers the tests share: the requests they build, the seed files and queries they run through psql,
''' and the stored XML and its signature.
''' </summary>
Public Module Servicio
    Public Const Url As String = "http://127.0.0.1:8080/WSComprobante.asmx"
    Public Const Ns As String = "http://tempuri.org/"
    Public Const RucEmpresa As String = "20100066603"
    Public Const Clave As String = "clave123"
    ''' <summary>El cliente (con RUC) de las facturas que registra RegistrarFactura.</summary>
    Public Const RucCliente As String = "20100070970"
    ''' <summary>El almacén JKS del certificado que firma los documentos (RutaRepositorio de ConfiguracionBD.xml).</summary>
    Private Const Almacen As String = "/var/tmp/efact/repositorio/almacen.jks"

    ''' <summary>The credentials every request carries.</summary>
    Public Function Autenticacion(Optional ruc As String = RucEmpresa, Optional clave As String = Servicio.Clave) As String
        Return "<Autenticacion><Ruc>" & ruc & "</Ruc><Clave>" & clave & "</Clave></Autenticacion>"
    End Function

    ''' <summary>Posts the web method with its parameters (the XML inside the method element) and returns its Response element.</summary>
    Public Function Llamar(metodo As String, parametros As String) As XmlElement
        Dim sobre As String = "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""" &
            " xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance""><soap:Body><" & metodo & " xmlns=""" & Ns & """>" &
            parametros & "</" & metodo & "></soap:Body></soap:Envelope>"
        Using cliente As New WebClient()
            cliente.Encoding = Text.Encoding.UTF8
            cliente.Headers("Content-Type") = "text/xml; charset=utf-8"
            cliente.Headers("SOAPAction") = """" & Ns & metodo & """"
            Dim documento As New XmlDocument()
            documento.LoadXml(cliente.UploadString(Url, sobre))
            Return CType(documento.GetElementsByTagName(metodo & "Response", Ns)(0), XmlElement)
        End Using
    End Function

    ''' <summary>Text of the first element of that name under the node ("" when there is none).</summary>
    Public Function Valor(nodo As XmlElement, nombre As String) As String
        Dim hallado As XmlNodeList = nodo.GetElementsByTagName(nombre, Ns)
        Return If(hallado.Count = 0, "", hallado(0).InnerText)
    End Function

    ''' <summary>El primer elemento de ese nombre bajo el nodo.</summary>
    Public Function Parte(nodo As XmlElement, nombre As String) As XmlElement
        Return CType(nodo.GetElementsByTagName(nombre, Ns)(0), XmlElement)
    End Function

    ''' <summary>Los textos de los elementos de ese nombre bajo el nodo.</summary>
    Public Function Textos(nodo As XmlElement, nombre As String) As String()
        Return nodo.GetElementsByTagName(nombre, Ns).Cast(Of XmlElement)().Select(Function(e) e.InnerText).ToArray()
    End Function

    ''' <summary>Un número que no se repite entre corridas (centésimas de segundo, 8 dígitos).</summary>
    Public Function NumeroNuevo() As String
        Return ((Date.Now.Ticks \ 100000) Mod 100000000).ToString()
    End Function

    Private Function LineaFactura(item As Integer, cantidad As String, precio As String, precioIgv As String, total As String, igv As String) As String
        Return "<ENComprobanteDetalle><Codigo>P00" & item & "</Codigo><Item>" & item & "</Item><Cantidad>" & cantidad & "</Cantidad><Total>" & total &
            "</Total><Descripcion>PRODUCTO " & item & "</Descripcion><ValorVentaUnitario>" & precio & "</ValorVentaUnitario>" &
            "<UnidadComercial>NIU</UnidadComercial><ValorVentaUnitarioIncIgv>" & precioIgv & "</ValorVentaUnitarioIncIgv><CodigoTipoPrecio>01</CodigoTipoPrecio>" &
            "<Determinante>1</Determinante><ComprobanteDetalleImpuestos><ENComprobanteDetalleImpuestos><ImporteTributo>" & igv & "</ImporteTributo>" &
            "<ImporteExplicito>" & igv & "</ImporteExplicito><AfectacionIGV>10</AfectacionIGV><CodigoTributo>1000</CodigoTributo><DesTributo>IGV</DesTributo>" &
            "<CodigoUN>VAT</CodigoUN><MontoBase>" & total & "</MontoBase><TasaAplicada>18</TasaAplicada></ENComprobanteDetalleImpuestos>" &
            "</ComprobanteDetalleImpuestos></ENComprobanteDetalle>"
    End Function

    ''' <summary>Los parámetros de Registrar: una factura UBL 2.1 de dos líneas (2 x 100.00 y 1 x 50.00, IGV 18%, 295.00) a RucCliente.</summary>
    Public Function Factura(serie As String, numero As String) As String
        Return "<oGeneral><oENComprobante><Ruc>" & RucCliente & "</Ruc><RazonSocial>CLIENTE DE PRUEBA S.A.</RazonSocial><Serie>" & serie & "</Serie>" &
            "<Numero>" & numero & "</Numero><FechaEmision>" & Date.Today.ToString("yyyy-MM-dd") & "T00:00:00</FechaEmision><ImporteTotal>295.00</ImporteTotal>" &
            "<TipoComprobante>01</TipoComprobante><TipoDocumentoIdentidad>6</TipoDocumentoIdentidad><Moneda>PEN</Moneda>" &
            "<ClienteDireccion>AV. AREQUIPA 123</ClienteDireccion><ComprobanteImpuestos><ENComprobanteImpuestos><ImporteTributo>45.00</ImporteTributo>" &
            "<ImporteExplicito>45.00</ImporteExplicito><CodigoTributo>1000</CodigoTributo><DesTributo>IGV</DesTributo><CodigoUN>VAT</CodigoUN>" &
            "<Porcentaje>18</Porcentaje><MontoBase>250.00</MontoBase></ENComprobanteImpuestos></ComprobanteImpuestos><ComprobanteDetalle>" &
            LineaFactura(1, "2", "100.00", "118.00", "200.00", "36.00") & LineaFactura(2, "1", "50.00", "59.00", "50.00", "9.00") & "</ComprobanteDetalle>" &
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
            "</IdComprobanteCliente><Otorgar>0</Otorgar>"
    End Function

    ''' <summary>Registra por el servicio la Factura de un número nuevo de la serie; devuelve su número (y en registro la respuesta).</summary>
    Public Function RegistrarFactura(serie As String, Optional ByRef registro As XmlElement = Nothing) As String
        Dim numero = NumeroNuevo()
        registro = Llamar("Registrar", Factura(serie, numero))
        Assert.Equal("true", Valor(registro, "RegistrarResult"))
        Return numero
    End Function

    ''' <summary>RegistrarOtorgamiento de las facturas de la serie y números dados, otorgadas en la fecha (yyyy-MM-ddTHH:mm:ss).</summary>
    Public Function Otorgar(serie As String, fecha As String, ParamArray numeros As String()) As XmlElement
        Dim lista = String.Concat(numeros.Select(Function(n) "<ENComprobanteOtorgar><TipoComprobante>01</TipoComprobante><Serie>" & serie & "</Serie><Numero>" & n &
            "</Numero><FechaOtorgamiento>" & fecha & "</FechaOtorgamiento></ENComprobanteOtorgar>"))
        Return Llamar("RegistrarOtorgamiento", "<oENPeticionOtorgamiento>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa &
            "</RucEmpresa><ENComprobanteOtorgar>" & lista & "</ENComprobanteOtorgar></oENPeticionOtorgamiento>")
    End Function

    ''' <summary>ConfirmarEstadoComprobante de la lista dada (el elemento ListaConfirmacionComprobante, o nada).</summary>
    Public Function ConfirmarEstado(lista As String) As XmlElement
        Return Llamar("ConfirmarEstadoComprobante", "<oENPeticionConfirmacion>" & Autenticacion() & "<RucEmpresa>" & RucEmpresa &
            "</RucEmpresa>" & lista & "</oENPeticionConfirmacion>")
    End Function

    ''' <summary>Un documento de una comunicación de baja (ComunicacionBaja).</summary>
    Public Function DocumentoBaja(item As Integer, tipo As String, serie As String, numero As String, Optional motivo As String = "ERROR EN LA EMISION") As String
        Return "<ENNumeradosNoEmitidos><MotivoBaja>" & motivo & "</MotivoBaja><CodigoTipoDocumento>" & tipo &
            "</CodigoTipoDocumento><Item>" & item & "</Item><SerieDocumento>" & serie & "</SerieDocumento><NumeroDocumento>" & numero &
            "</NumeroDocumento></ENNumeradosNoEmitidos>"
    End Function

    ''' <summary>Los parámetros de RegistrarComunicacionBaja: la comunicación de la empresa (fechas yyyy-MM-dd) con sus documentos.</summary>
    Public Function ComunicacionBaja(fechaEmision As String, fechaGeneracion As String, ParamArray documentos As String()) As String
        Return "<oGeneral><oENEmpresa><Ruc>" & RucEmpresa & "</Ruc></oENEmpresa><oENNumeradosNoEmitidosCab>" &
            "<FechaEmision>" & fechaEmision & "</FechaEmision><FechaGeneracion>" & fechaGeneracion & "</FechaGeneracion><NumeradosNoEmitidos>" &
            String.Concat(documentos) & "</NumeradosNoEmitidos></oENNumeradosNoEmitidosCab>" & Autenticacion() & "</oGeneral>" &
            "<Cadena></Cadena><IdCliente>1</IdCliente>"
    End Function

    ''' <summary>Una línea de un resumen diario: las boletas de la serie de inicial a final en soles, con su IGV.</summary>
    Public Function LineaResumen(serie As String, inicial As Integer, final As Integer, gravadas As String, igv As String, total As String) As String
        Return "<ENResumenDetalle><TipoDocumento>03</TipoDocumento><Serie>" & serie & "</Serie><NumeroInicial>" & inicial &
            "</NumeroInicial><NumeroFinal>" & final & "</NumeroFinal><Moneda>PEN</Moneda><Total>" & total &
            "</Total><TotalCargos>0</TotalCargos><TotalGravadas>" & gravadas & "</TotalGravadas><TotalExonerada>0</TotalExonerada>" &
            "<TotalInafectas>0</TotalInafectas><TotalExportacion>0</TotalExportacion><TotalGratuito>0</TotalGratuito>" &
            "<ResumenDetalleImpuesto><ENResumenDetalleImpuesto><CodigoTipoImpuesto>1000</CodigoTipoImpuesto><ImporteTotal>" & igv &
            "</ImporteTotal><ImporteExplicito>" & igv & "</ImporteExplicito></ENResumenDetalleImpuesto></ResumenDetalleImpuesto></ENResumenDetalle>"
    End Function

    ''' <summary>Los parámetros de RegistrarResumen: el resumen diario (RC) de la empresa con sus líneas (LineaResumen); fechas yyyy-MM-dd.</summary>
    Public Function ResumenDiario(fechaEmision As String, fechaGeneracion As String, correlativo As String, idResumenCliente As Integer, lineas As String,
                                  Optional ruc As String = RucEmpresa) As String
        Return "<oResumen>" & Autenticacion(ruc) & "<RucEmpresa>" & ruc & "</RucEmpresa><TipoDocumento>RC</TipoDocumento>" &
            "<FechaEmision>" & fechaEmision & "T00:00:00</FechaEmision><FechaGeneracion>" & fechaGeneracion & "T00:00:00</FechaGeneracion>" &
            "<Correlativo>" & correlativo & "</Correlativo><ResumenDetalle>" & lineas & "</ResumenDetalle></oResumen>" &
            "<IdResumenCliente>" & idResumenCliente & "</IdResumenCliente>"
    End Function

    ''' <summary>Una petición de la empresa (o de otro ruc) por código y fecha (yyyy-MM-dd), en el elemento dado.</summary>
    Public Function PeticionPorFecha(elemento As String, codigo As String, fecha As String, Optional ruc As String = RucEmpresa) As String
        Return "<" & elemento & ">" & Autenticacion(ruc) & "<RucEmpresa>" & ruc & "</RucEmpresa><Codigo>" & codigo & "</Codigo><FechaPeticion>" &
            fecha & "T00:00:00</FechaPeticion></" & elemento & ">"
    End Function

    ''' <summary>Los parámetros de RegistrarTipoCambio de la empresa (fecha yyyy-MM-dd).</summary>
    Public Function SolicitudTipoCambio(moneda As String, tipoCambio As String, fecha As String) As String
        Return "<oENEnvioTipoCambio>" & Autenticacion() & "<Ruc>" & RucEmpresa & "</Ruc><CodigoMoneda>" & moneda &
            "</CodigoMoneda><TipoCambio>" & tipoCambio & "</TipoCambio><FechaTipoCambio>" & fecha &
            "T00:00:00</FechaTipoCambio></oENEnvioTipoCambio>"
    End Function

    ''' <summary>
    ''' La carpeta del ensamblado de las pruebas (tests/bin/Debug/), por su CodeBase: la de origen aun cuando xunit
    ''' copia el ensamblado a otra carpeta.
    ''' </summary>
    Private Function CarpetaEnsamblado() As String
        Return Path.GetDirectoryName(New Uri(GetType(Servicio).Assembly.CodeBase).LocalPath)
    End Function

    ''' <summary>La raíz del repositorio (la carpeta que tiene tests/).</summary>
    Public Function Raiz() As String
        Return Path.GetFullPath(Path.Combine(CarpetaEnsamblado(), "..", "..", ".."))
    End Function

    ''' <summary>CargarClase con el ConfiguracionBD.xml del sitio (copiado junto a las pruebas), como lo llama LPMetodos.</summary>
    Public Function CargarConfiguracion() As ENxmlFACT
        Dim configuracion As New ENxmlFACT With {.RutaXml = Path.Combine(CarpetaEnsamblado(), "ConfiguracionBD.xml")}
        Dim cadena As String = ""
        Assert.True(ADComprobante.CargarClase(configuracion, cadena), cadena)
        Return configuracion
    End Function

    ''' <summary>Salida de psql (sin alinear) para las órdenes dadas, sobre la base del servicio; falla si psql falla.</summary>
    Public Function Psql(ordenes As String) As String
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

    ''' <summary>Carga con Psql el archivo .sql de tests/ con las variables dadas (nombre, valor, ...); devuelve su salida.</summary>
    Public Function CargarSql(archivo As String, ParamArray variables As String()) As String
        Dim ordenes = ""
        For i = 0 To variables.Length - 1 Step 2
            ordenes &= "\set " & variables(i) & " '" & variables(i + 1) & "'" & vbLf
        Next
        Return Psql(ordenes & "\i " & Path.Combine(Raiz(), "tests", archivo))
    End Function

    ''' <summary>Los bytes que da el texto hexadecimal (encode(..., 'hex') de psql).</summary>
    Public Function BytesDeHex(hex As String) As Byte()
        Return Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
    End Function

    ''' <summary>El módulo ModUtil (Friend) de LibreriaXMLFacturacion, del ensamblado que usa el sitio.</summary>
    Public Function ModUtil() As Type
        Return Assembly.LoadFrom(Path.Combine(Raiz(), "006_eReceptorWS", "src", "bin", "LibreriaXMLFacturacion.dll")).GetType("Libreria.XML.Facturacion.ModUtil")
    End Function

    ''' <summary>
    ''' El XML cifrado tal como quedó guardado (hex de la columna): el archivo cifrado tal cual, que
    ''' se descifra con la función del propio código (ModUtil de LibreriaXMLFacturacion).
    ''' </summary>
    Public Function XmlCifradoGuardado(hex As String) As XmlDocument
        Dim cifrado = Text.Encoding.UTF8.GetString(BytesDeHex(hex)).Trim()
        Dim descifrar = ModUtil().GetMethod("fstr_Desencriptar", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim documento As New XmlDocument With {.PreserveWhitespace = True}
        documento.LoadXml(CStr(descifrar.Invoke(Nothing, New Object() {cifrado})))
        Return documento
    End Function

    ''' <summary>La firma del documento verifica con el certificado del almacén JKS (exportado con keytool).</summary>
    Public Function FirmaVerifica(documento As XmlDocument) As Boolean
        Dim archivo = Path.GetTempFileName()
        Dim inicio As New ProcessStartInfo("keytool", "-exportcert -alias efact -keystore " & Almacen & " -storepass efactkey -file " & archivo) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using proceso = Process.Start(inicio)
            proceso.StandardOutput.ReadToEnd()
            proceso.WaitForExit()
        End Using
        Dim certificado As New X509Certificate2(File.ReadAllBytes(archivo))
        File.Delete(archivo)
        Dim firmado As New SignedXml(documento)
        firmado.LoadXml(CType(documento.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
        Return firmado.CheckSignature(certificado, True)
    End Function
End Module
