Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Xunit

Public Class PruebaResumen

    Private Const Almacen As String = "/var/tmp/efact/repositorio/almacen.jks"
    Private Const RucConCorte As String = "20100066611"

    ''' <summary>La empresa con el corte vigente (PruebaResumen.sql).</summary>
    Public Sub New()
        Consultar(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "PruebaResumen.sql")))
    End Sub

    Private Shared Function Linea(serie As String, inicial As Integer, final As Integer, gravadas As String, igv As String, total As String) As String
        Return "<ENResumenDetalle><TipoDocumento>03</TipoDocumento><Serie>" & serie & "</Serie><NumeroInicial>" & inicial &
            "</NumeroInicial><NumeroFinal>" & final & "</NumeroFinal><Moneda>PEN</Moneda><Total>" & total &
            "</Total><TotalCargos>0</TotalCargos><TotalGravadas>" & gravadas & "</TotalGravadas><TotalExonerada>0</TotalExonerada>" &
            "<TotalInafectas>0</TotalInafectas><TotalExportacion>0</TotalExportacion><TotalGratuito>0</TotalGratuito>" &
            "<ResumenDetalleImpuesto><ENResumenDetalleImpuesto><CodigoTipoImpuesto>1000</CodigoTipoImpuesto><ImporteTotal>" & igv &
            "</ImporteTotal><ImporteExplicito>" & igv & "</ImporteExplicito></ENResumenDetalleImpuesto></ResumenDetalleImpuesto></ENResumenDetalle>"
    End Function

    ''' <summary>Resumen de las boletas B001 1-5 y B002 1-3 en soles, con su IGV.</summary>
    Private Shared Function Resumen(fecha As String, correlativo As Integer, Optional ruc As String = RucEmpresa) As String
        Return "<oResumen>" & Autenticacion(ruc) & "<RucEmpresa>" & ruc & "</RucEmpresa><TipoDocumento>RC</TipoDocumento>" &
            "<FechaEmision>" & fecha & "T00:00:00</FechaEmision><FechaGeneracion>" & fecha & "T00:00:00</FechaGeneracion>" &
            "<Correlativo>" & correlativo & "</Correlativo><ResumenDetalle>" &
            Linea("B001", 1, 5, "500.00", "90.00", "590.00") & Linea("B002", 1, 3, "300.00", "54.00", "354.00") &
            "</ResumenDetalle></oResumen><IdResumenCliente>7</IdResumenCliente>"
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

    ''' <summary>
    ''' El XML tal como quedó guardado (hex de la columna): el archivo cifrado más un byte 0 final, que
    ''' se descifra con la función del propio código (ModUtil de LibreriaXMLFacturacion).
    ''' </summary>
    Private Shared Function XmlGuardado(hex As String) As XmlDocument
        Dim bytes = Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
        Dim cifrado = Text.Encoding.UTF8.GetString(bytes, 0, bytes.Length - 1).Trim()
        Dim libreria = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "006_eReceptorWS", "src", "bin", "LibreriaXMLFacturacion.dll"))
        Dim descifrar = libreria.GetType("Libreria.XML.Facturacion.ModUtil").GetMethod("fstr_Desencriptar", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic)
        Dim documento As New XmlDocument With {.PreserveWhitespace = True}
        documento.LoadXml(CStr(descifrar.Invoke(Nothing, New Object() {cifrado})))
        Return documento
    End Function

    ''' <summary>
    ''' La firma del documento verifica con el certificado del almacén JKS (exportado con keytool). SignedXml
    ''' (System.Security, que el proyecto de pruebas no referencia) se toma por su nombre.
    ''' </summary>
    Private Shared Function FirmaVerifica(documento As XmlDocument) As Boolean
        Dim archivo = Path.GetTempFileName()
        Dim inicio As New ProcessStartInfo("keytool", "-exportcert -alias efact -keystore " & Almacen & " -storepass efactkey -file " & archivo) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using proceso = Process.Start(inicio)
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

    ' El resumen queda guardado con su XML firmado: las dos líneas y una firma que verifica.
    <Fact>
    Public Sub RegistraElResumenConSuXmlFirmado()
        Dim respuesta = Llamar("RegistrarResumen", Resumen("2031-03-05", 1))
        Assert.Equal("true", Valor(respuesta, "RegistrarResumenResult"))
        Assert.Equal("Se genero correctamente el resumen de comprobantes.", Valor(respuesta, "Cadena"))

        Dim documento = XmlGuardado(Consultar(
            "SELECT encode(s.archivoxml, 'hex') FROM facturacion.seguimiento s JOIN facturacion.consolidado c ON c.idconsolidado = s.idconsolidado " &
            "WHERE s.tipo = 'RC' AND c.codigogenerado = 'RC-20310305-1' ORDER BY s.idseguimiento DESC LIMIT 1"))
        Dim espacios As New XmlNamespaceManager(documento.NameTable)
        espacios.AddNamespace("r", "urn:sunat:names:specification:ubl:peru:schema:xsd:SummaryDocuments-1")
        espacios.AddNamespace("sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
        espacios.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        Assert.Equal("RC-20310305-1", documento.SelectSingleNode("/r:SummaryDocuments/cbc:ID", espacios).InnerText)
        Dim lineas = documento.SelectNodes("/r:SummaryDocuments/sac:SummaryDocumentsLine", espacios)
        Assert.Equal(2, lineas.Count)
        Assert.Equal("B001 1-5", lineas(0).SelectSingleNode("sac:DocumentSerialID", espacios).InnerText & " " &
                     lineas(0).SelectSingleNode("sac:StartDocumentNumberID", espacios).InnerText & "-" & lineas(0).SelectSingleNode("sac:EndDocumentNumberID", espacios).InnerText)
        Assert.Equal("B002 1-3", lineas(1).SelectSingleNode("sac:DocumentSerialID", espacios).InnerText & " " &
                     lineas(1).SelectSingleNode("sac:StartDocumentNumberID", espacios).InnerText & "-" & lineas(1).SelectSingleNode("sac:EndDocumentNumberID", espacios).InnerText)
        Assert.True(FirmaVerifica(documento))
    End Sub

    ' Con el corte de la empresa vigente el método se declara desactivado.
    <Fact>
    Public Sub ConElCorteVigenteElMetodoEstaDesactivado()
        Dim respuesta = Llamar("RegistrarResumen", Resumen("2031-03-06", 1, RucConCorte))
        Assert.Equal("false", Valor(respuesta, "RegistrarResumenResult"))
        Assert.Equal("El método 'RegistrarResumen' está desactivado", Valor(respuesta, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaElCorrelativoCero()
        Dim respuesta = Llamar("RegistrarResumen", Resumen("2031-03-07", 0))
        Assert.Equal("false", Valor(respuesta, "RegistrarResumenResult"))
        Assert.Equal("Error: El correlativo no puede ser menor o igual a 0 para la empresa " & RucEmpresa, Valor(respuesta, "Cadena"))
    End Sub
End Class
