Imports System.Diagnostics
Imports System.IO
Imports System.Reflection
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml
Imports Xunit

Public Class PruebaComunicacionBaja

    Private Const Almacen As String = "/var/tmp/efact/repositorio/almacen.jks"

    ''' <summary>Los comprobantes emitidos el 2031-04-01 que se anulan (PruebaComunicacionBaja.sql).</summary>
    Public Sub New()
        Consultar(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "PruebaComunicacionBaja.sql")))
    End Sub

    Private Shared Function Documento(item As Integer, tipo As String, serie As String, numero As String) As String
        Return "<ENNumeradosNoEmitidos><MotivoBaja>ERROR EN LA EMISION</MotivoBaja><CodigoTipoDocumento>" & tipo &
            "</CodigoTipoDocumento><Item>" & item & "</Item><SerieDocumento>" & serie & "</SerieDocumento><NumeroDocumento>" & numero &
            "</NumeroDocumento></ENNumeradosNoEmitidos>"
    End Function

    Private Shared Function Comunicacion(ParamArray documentos As String()) As String
        Return "<oGeneral><oENEmpresa><Ruc>" & RucEmpresa & "</Ruc></oENEmpresa><oENNumeradosNoEmitidosCab>" &
            "<FechaEmision>2031-04-01</FechaEmision><FechaGeneracion>2031-04-02</FechaGeneracion><NumeradosNoEmitidos>" &
            String.Concat(documentos) & "</NumeradosNoEmitidos></oENNumeradosNoEmitidosCab>" & Autenticacion() & "</oGeneral>" &
            "<Cadena></Cadena><IdCliente>1</IdCliente>"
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

    ' Dos facturas: queda la comunicación de baja con su XML firmado, que las nombra a las dos.
    <Fact>
    Public Sub AnulaDosFacturasConUnXmlFirmado()
        Dim respuesta = Llamar("RegistrarComunicacionBaja", Comunicacion(Documento(1, "01", "F001", "00000901"), Documento(2, "01", "F001", "00000902")))
        Assert.Equal("true", Valor(respuesta, "RegistrarComunicacionBajaResult"))

        Dim documentoXml = XmlGuardado(Consultar(
            "SELECT encode(s.archivoxml, 'hex') FROM facturacion.seguimiento s " &
            "JOIN facturacion.numeradosnoemitidos n ON n.idnumeradosnoemitidos = s.idnumeradosnoemitidos " &
            "WHERE s.tipo = 'RA' AND n.fechaemision = '2031-04-01' AND EXISTS (SELECT 1 FROM facturacion.numeradosnoemitidosdetalle d " &
            "WHERE d.idnumeradosnoemitidos = n.idnumeradosnoemitidos AND d.serie = 'F001' AND d.numero = '00000901') " &
            "ORDER BY s.idseguimiento DESC LIMIT 1"))
        Dim espacios As New XmlNamespaceManager(documentoXml.NameTable)
        espacios.AddNamespace("v", "urn:sunat:names:specification:ubl:peru:schema:xsd:VoidedDocuments-1")
        espacios.AddNamespace("sac", "urn:sunat:names:specification:ubl:peru:schema:xsd:SunatAggregateComponents-1")
        espacios.AddNamespace("cbc", "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")
        Assert.StartsWith("RA-20310402-", documentoXml.SelectSingleNode("/v:VoidedDocuments/cbc:ID", espacios).InnerText)
        Dim lineas = documentoXml.SelectNodes("/v:VoidedDocuments/sac:VoidedDocumentsLine", espacios)
        Assert.Equal(2, lineas.Count)
        For i = 0 To 1
            Assert.Equal("01 F001 0000090" & (i + 1), lineas(i).SelectSingleNode("cbc:DocumentTypeCode", espacios).InnerText & " " &
                         lineas(i).SelectSingleNode("sac:DocumentSerialID", espacios).InnerText & " " & lineas(i).SelectSingleNode("sac:DocumentNumberID", espacios).InnerText)
        Next
        Assert.True(FirmaVerifica(documentoXml))
    End Sub

    ' Una boleta no lleva XML: queda su fila de control de anulación.
    <Fact>
    Public Sub AnulaUnaBoletaConSuFilaDeControl()
        Dim respuesta = Llamar("RegistrarComunicacionBaja", Comunicacion(Documento(1, "03", "B001", "00000901")))
        Assert.Equal("true", Valor(respuesta, "RegistrarComunicacionBajaResult"))
        Assert.Equal("03 B001 00000901 2031-04-02", Consultar(
            "SELECT codigotipodocumento || ' ' || serie || ' ' || numero || ' ' || fechaemisioncomunicado FROM facturacion.controlanulacion " &
            "WHERE serie = 'B001' AND fechaemisioncomprobante = '2031-04-01' ORDER BY idcontrolanulacion DESC LIMIT 1"))
    End Sub

    <Fact>
    Public Sub RechazaUnaSerieDeTresCaracteres()
        Dim respuesta = Llamar("RegistrarComunicacionBaja", Comunicacion(Documento(1, "01", "F01", "00000901")))
        Assert.Equal("false", Valor(respuesta, "RegistrarComunicacionBajaResult"))
        Assert.Contains("; Error en la Serie, debe tener 4 caracteres, el error se producte en el Item 1", Valor(respuesta, "DescripcionError"))
    End Sub
End Class
