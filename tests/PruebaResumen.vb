Imports System.Xml
Imports Xunit

Public Class PruebaResumen

    Private Const RucConCorte As String = "20100066611"
    Private Const RucSinCertificado As String = "20100066612"

    ''' <summary>La empresa con el corte vigente y la que no tiene su certificado en el almacén (PruebaResumen.sql).</summary>
    Public Sub New()
        CargarSql("PruebaResumen.sql")
    End Sub

    ''' <summary>Resumen de las boletas B001 1-5 y B002 1-3 en soles, con su IGV.</summary>
    Private Shared Function Resumen(fecha As String, correlativo As Integer, Optional ruc As String = RucEmpresa) As String
        Return ResumenDiario(fecha, fecha, correlativo, 7, LineaResumen("B001", 1, 5, "500.00", "90.00", "590.00") &
                             LineaResumen("B002", 1, 3, "300.00", "54.00", "354.00"), ruc)
    End Function

    ' El resumen queda guardado con su XML firmado: las dos líneas y una firma que verifica.
    <Fact>
    Public Sub RegistraElResumenConSuXmlFirmado()
        Dim respuesta = Llamar("RegistrarResumen", Resumen("2031-03-05", 1))
        Assert.Equal("true", Valor(respuesta, "RegistrarResumenResult"))
        Assert.Equal("Se genero correctamente el resumen de comprobantes.", Valor(respuesta, "Cadena"))

        Dim documento = XmlCifradoGuardado(Psql(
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

    ' Un resumen cuyo XML no se firma (el certificado de la empresa no está en el almacén) no se da por generado.
    <Fact>
    Public Sub NoDaPorGeneradoUnResumenQueNoSeFirma()
        Dim respuesta = Llamar("RegistrarResumen", Resumen("2031-03-08", 1, RucSinCertificado))
        Assert.Equal("false", Valor(respuesta, "RegistrarResumenResult"))
        Assert.StartsWith("Error al generar y firmar el archivo XML del resumen " & RucSinCertificado & "-RC-20310308-1.xml: ", Valor(respuesta, "Cadena"))
    End Sub

    <Fact>
    Public Sub RechazaElCorrelativoCero()
        Dim respuesta = Llamar("RegistrarResumen", Resumen("2031-03-07", 0))
        Assert.Equal("false", Valor(respuesta, "RegistrarResumenResult"))
        Assert.Equal("Error: El correlativo no puede ser menor o igual a 0 para la empresa " & RucEmpresa, Valor(respuesta, "Cadena"))
    End Sub
End Class
