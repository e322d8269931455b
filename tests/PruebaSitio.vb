Imports System.IO
Imports System.Net
Imports System.Xml
Imports Xunit

''' <summary>
''' El sitio que levanta start.sh: su WSDL, una llamada que llega a la base y el log del servicio.
''' </summary>
Public Class PruebaSitio

    ' El WSDL publica los 29 métodos web del servicio.
    <Fact>
    Public Sub ElWsdlListaCadaMetodoWeb()
        Dim metodos = {"Registrar", "RegistrarResumen", "RegistrarComunicacionBaja", "RegistrarTipoCambio", "RecepcionarRespuestaResumen",
            "ConsultarXMLComprobante", "ConsultarRespuestaComprobante", "ConfirmarRespuestaComprobante", "ConsultarRespuestaResumen",
            "ConfirmarRespuestaResumen", "Obtener_XML", "Obtener_PDF", "ConsultarComprobantesExternos", "RecepcionarRespuestas",
            "Obtener_ResultadosComprobante", "RegistrarAdjunto", "ConsultarComprobanteAdjunto", "ConsultarAdjunto", "ConsultarEstadoComprobante",
            "RegistrarOtorgamiento", "ConfirmarEstadoComprobante", "ConsultarInformacionComprobante", "ConsultarComprobanteIndividual",
            "ConsultarComprobanteResumen", "ConsultaDetalleEstadosComprobante", "ConfirmaEstadoCorreo", "ConsultaEstadoCorreo", "ReenviarCorreo",
            "ConsultaEstadoCorreoComprobante"}
        Dim wsdl As New XmlDocument()
        Using cliente As New WebClient()
            wsdl.LoadXml(cliente.DownloadString(Url & "?wsdl"))
        End Using
        Dim espacios As New XmlNamespaceManager(wsdl.NameTable)
        espacios.AddNamespace("w", "http://schemas.xmlsoap.org/wsdl/")
        Dim publicados = wsdl.SelectNodes("/w:definitions/w:portType[@name='WSComprobanteSoap']/w:operation/@name", espacios).
            Cast(Of XmlNode)().Select(Function(n) n.Value).OrderBy(Function(n) n, StringComparer.Ordinal)
        Assert.Equal(metodos.OrderBy(Function(n) n, StringComparer.Ordinal), publicados)
    End Sub

    ' RegistrarTipoCambio llega a la base y responde; la línea de sus parámetros queda en el log del servicio
    ' (carpeta por omisión del configurador, que MONO_IOMAP deja dentro del sitio).
    <Fact>
    Public Sub UnaLlamadaRespondeYQuedaEnElLog()
        Dim segundos = Date.Now.Ticks \ TimeSpan.TicksPerSecond
        Dim tipoCambio = "3." & (segundos Mod 10000).ToString("0000")
        Dim fecha = New Date(2040, 1, 1).AddDays(segundos Mod 3650).ToString("yyyy-MM-dd")
        Dim respuesta = Llamar("RegistrarTipoCambio", SolicitudTipoCambio("USD", tipoCambio, fecha))
        Assert.Equal("Se registro el tipo de cambio correctamente", Valor(respuesta, "Cadena"))
        Assert.Equal("true", Valor(respuesta, "RegistrarTipoCambioResult"))

        Dim archivo = Path.Combine(Raiz(), "006_eReceptorWS", "src", "C:", "EVDARIA", "Facturacion Electronica", "LOGS",
            Date.Now.ToString("yy"), Date.Now.ToString("MM"), "EVDARIA_LOG_WS_" & Date.Now.ToString("yyyyMMdd") & ".log")
        Using lector As New StreamReader(New FileStream(archivo, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
            Assert.Contains("Ruc: " & RucEmpresa & "| CodigoMoneda: USD| TipoCambio: " & tipoCambio & "|", lector.ReadToEnd())
        End Using
    End Sub
End Class
