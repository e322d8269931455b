' Exposes an ASMX web service for electronic documents: registering invoices, daily summaries and
' voidance communications, and querying their responses, XML, PDF, attachments, exchange rates and
' mail status. Each web method builds a new LPMetodos and returns its result, mostly unchanged.
' The three registration methods first load database settings from ConfiguracionBD.xml in the
' application base directory through ADComprobante.CargarClase. Then, if
' LNComprobante.ValidarRegistroMapeo allows, they reread the raw SOAP request into a string and
' pass it on. Registrar also checks required fields and wraps registration between creating and
' deleting a temporary record. The only instance state is the logger set in the constructor.
Imports System.Web
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports Libreria.XML.Facturacion
Imports DLL_EntidadNegocio
Imports DLL_LogicaProceso
Imports DLL_AccesoDatos
Imports DLL_LogicaNegocio
Imports System.Xml

''' <summary>
''' Basic Profile 1.1 conformance makes ASP.NET reject overloaded web method names, so every
''' operation below needs a distinct name.
''' </summary>
<System.Web.Services.WebService(Namespace:="http://tempuri.org/")> _
<System.Web.Services.WebServiceBinding(ConformsTo:=WsiProfiles.BasicProfile1_1)> _
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class WSComprobante
    Inherits System.Web.Services.WebService
    ''' <summary>
    ''' Only Registrar writes to this logger. It records the temporary-record outcomes and any
    ''' exceptions caught during registration.
    ''' </summary>
    Private log As log4net.ILog = Nothing

#Region "Consulta de comprobantes"

    Sub New()
        ' The logger is named after this class's type, so log4net configuration for that name
        ' controls what Registrar writes.
        log = log4net.LogManager.GetLogger(GetType(WSComprobante))
    End Sub

    ''' <summary>
    ''' Consultar XML de un cpomprobante.
    ''' </summary>
    ''' <param name="objENconsulta"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function ConsultarXMLComprobante(ByVal objENconsulta As ConsultarXML.ENSConsultarXMLComprobante) As ENRConsultarXMLComprobante
        ' The request goes to LPMetodos unchecked. Any validation failure comes back inside the
        ' returned ENR object, since this method has no separate error string.
        Dim OLPMetodos As New LPMetodos
        Return OLPMetodos.ConsultarXMLComprobante(objENconsulta)
    End Function

    ''' <summary>
    ''' Nuevo método para consultar la respuesta de un comprobante (boletas)
    ''' </summary>
    ''' <param name="objConsultaComprobante"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function ConsultarRespuestaComprobante(ByVal objConsultaComprobante As DLL_EntidadNegocio.ConsultarRespuestaComprobante.ENSConsultarRespuestaComprobante) As DLL_EntidadNegocio.ConsultarRespuestaComprobante.ENRConsultarRespuestaComprobante
        ' Same pass-through pattern as ConsultarXMLComprobante, with the response entity returned
        ' as LPMetodos builds it.
        Dim OLPMetodos As New LPMetodos
        Return OLPMetodos.ConsultarRespuestaComprobante(objConsultaComprobante)
    End Function

    ''' <summary>
    ''' Método para confirmar la respuesta de un comprobante
    ''' </summary>
    ''' <param name="objENConfirmarRespuestaComprobante"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function ConfirmarRespuestaComprobante(ByVal objENConfirmarRespuestaComprobante As DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENSConfirmarRespuestaComprobante) As DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENRConfirmarRespuestaComprobante
        Dim OLPMetodos As New LPMetodos
        Return OLPMetodos.ConfirmarRespuestaComprobante(objENConfirmarRespuestaComprobante)
    End Function

    ''' <summary>
    ''' Nuevo método para consultar la respuesta de un resumen  (boletas)
    ''' </summary>
    ''' <param name="objENConsultarRespuestaResumen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function ConsultarRespuestaResumen(ByVal objENConsultarRespuestaResumen As DLL_EntidadNegocio.ConsultarRespuestaResumen.ENSConsultarRespuestaResumen) As DLL_EntidadNegocio.ConsultarRespuestaResumen.ENRConsultarRespuestaResumen
        Dim OLPMetodos As New LPMetodos
        Return OLPMetodos.ConsultarRespuestaResumen(objENConsultarRespuestaResumen)
    End Function

    ''' <summary>
    ''' Método para confirmar la respuesta de un resumen
    ''' </summary>
    ''' <param name="objENConfirmarRespuestaResumen"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function ConfirmarRespuestaResumen(ByVal objENConfirmarRespuestaResumen As DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENSConfirmarRespuestaResumen) As DLL_EntidadNegocio.ConfirmarRespuestaResumen.ENRConfirmarRespuestaResumen
        Dim OLPMetodos As New LPMetodos
        Return OLPMetodos.ConfirmarRespuestaResumen(objENConfirmarRespuestaResumen)
    End Function


#End Region

#Region "TipoCambio"

    <WebMethod()> _
    Public Function RegistrarTipoCambio(ByVal oENEnvioTipoCambio As ENEnvioTipoCambio, ByRef Cadena As String) As Boolean
        Dim oLPMetodos As New LPMetodos
        ' A TipoIntegracion that is Nothing, empty or only spaces defaults to "WS".
        ' A Nothing oENEnvioTipoCambio is passed on for LPMetodos to refuse.
        If oENEnvioTipoCambio IsNot Nothing AndAlso (IsNothing(oENEnvioTipoCambio.TipoIntegracion) OrElse oENEnvioTipoCambio.TipoIntegracion.ToString.Trim = "") Then
            oENEnvioTipoCambio.TipoIntegracion = "WS"
        End If

        ' Both the Boolean and any message placed in the ByRef Cadena come straight from
        ' LPMetodos. This method adds no error text of its own.
        Return oLPMetodos.RegistrarTipoCambio(oENEnvioTipoCambio, Cadena)
    End Function
#End Region

#Region "Obtener_XML"

    <WebMethod()> _
    Public Function Obtener_XML(ByVal oENPeticion As ENPeticion, ByRef Cadena As String) As ENRespuestaXML
        Dim oLPMetodos As New LPMetodos
        Dim data As ENRespuestaXML
        ' Cadena is passed ByRef, so error text written by LPMetodos reaches the SOAP caller
        ' alongside the returned ENRespuestaXML.
        data = oLPMetodos.Obtener_XML(oENPeticion, Cadena)
        Return data
    End Function
#End Region

#Region "Obtener_PDF"
    ''' <summary>
    ''' Devuelve el PDF de una factura o boleta, codificado Base64.
    ''' </summary>
    ''' <param name="oENPeticion">Proporciona RUSC, Tipo documento, serie y número de comprobante</param>
    ''' <param name="Cadena">Devuelve error del proceso</param>
    ''' <returns>ENRespuestaPDF. Propiedades: Codigo_Respuesta, Cadena y PDF_Base64</returns>
    ''' <remarks>DLL_LogicaProceso.LPMetodos.Obtener_PDF()</remarks>
    <WebMethod()> _
    Public Function Obtener_PDF(ByVal oENPeticion As ENPeticion, ByRef Cadena As String) As ENRespuestaPDF
        Dim oLPMetodos As New LPMetodos
        Dim data As ENRespuestaPDF
        ' No checks are made here; a missing or incomplete ENPeticion is left for LPMetodos to
        ' handle.
        data = oLPMetodos.Obtener_PDF(oENPeticion, Cadena)
        Return data
    End Function
#End Region

#Region "Registro de Comprobantes"
    ''' <summary>
    ''' Registro de facturas electronicas.
    ''' </summary>
    ''' <param name="oGeneral">Objeto de entidad General. Hijos ENEmpresa, ENComprobante</param> 
    ''' <param name="oTipoComprobante">Objeto de entidad TipoDocumento</param>
    ''' <param name="Cadena">Devuelve error</param> 
    ''' <param name="TipoCodigo">Códigos (1)</param>
    ''' <param name="CodigoBarras"> Devuelve el gráfico de barras (byte)</param>
    ''' <param name="CodigoHash">Devuelve el codigo HASH</param> 
    ''' <param name="ListaError"> Devuelve el listado de errores de validacion (si los hubiere)</param>
    ''' <param name="IdComprobanteCliente"> formato de impresion. Que se especifica en menu mantenimiento.</param> 
    ''' <param name="Otorgar">Indica si requiere otorgar (1)</param>
    ''' <returns></returns>
    ''' <remarks>Con el valor de retorno, el vendedor confirmará si se ha registrado el comprobante</remarks>
    <WebMethod()> _
    Public Function Registrar(ByVal oGeneral As General, ByVal oTipoComprobante As TipoDocumento, ByRef Cadena As String, ByVal TipoCodigo As Integer, ByRef CodigoBarras As Byte(), ByRef CodigoHash As String, ByRef ListaError As List(Of ENErrorComunicacion), ByVal IdComprobanteCliente As Integer, ByVal Otorgar As String) As Boolean
        Dim oLPMetodos As New LPMetodos
        Dim oxmlSoap As String = ""
        Dim oLNComprobante As New LNComprobante
        ' The configuration file is resolved against the application's base directory, so it must
        ' be deployed next to the service, not in the working directory.
        Dim RutaXMLConfiguracion As String = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        Dim ENxmlFACT As New ENxmlFACT
        ENxmlFACT.RutaXml = RutaXMLConfiguracion
        Dim oADComprobante As New ADComprobante

        ' CargarClase is called on the type, not on oADComprobante, and must succeed before any
        ' database work. On failure, any message it put into Cadena is replaced by this fixed
        ' text.
        If Not ADComprobante.CargarClase(ENxmlFACT, Cadena) Then
            Cadena = "El archivo de configuración se encuentra con datos erroneos"
            Return False
        End If

        ' The mapping check decides per request, with oGeneral as input, whether the raw SOAP
        ' envelope is captured. When it returns False, oxmlSoap stays "" and registration still
        ' proceeds.
        If oLNComprobante.ValidarRegistroMapeo("M_RegistrarSoapXml", oGeneral, Nothing) Then

            Try
                Dim documento As New XmlDocument()
                ' With no resolver, XmlDocument does not fetch external DTDs or entities named in
                ' the incoming envelope.
                documento.XmlResolver = Nothing
                Dim requestStream As System.IO.Stream
                requestStream = HttpContext.Current.Request.InputStream()
                ' The framework has already read the input stream to bind the method parameters,
                ' so it must be rewound or Load would see no content.
                requestStream.Position = 0
                Using sr As New System.IO.StreamReader(requestStream, System.Text.Encoding.UTF8)
                    documento.Load(sr)
                End Using
                ' InnerXml yields the whole envelope as one string, which LPMetodos.Registrar
                ' receives as oxmlSoap.
                oxmlSoap = documento.InnerXml
            Catch ex As Exception
                ' A body that cannot be read or parsed does not stop registration; it just sends
                ' an empty SOAP string downstream.
                oxmlSoap = ""
            End Try
        End If

        ' These checks run after the SOAP capture, so a missing ENEmpresa or RUC still costs the
        ' stream read. Only Nothing and "" are rejected; a RUC of spaces passes.
        If Not oGeneral.oENEmpresa Is Nothing Then
            With oGeneral.oENEmpresa
                If .Ruc Is Nothing OrElse .Ruc = "" Then
                    Cadena = "No se ha enviado el RUC de le empresa."
                    Return False
                End If
            End With
        Else
            Cadena = "No se ha enviado datos en la entidad ENEmpresa"
            Return False
        End If

        ' The checks run in order: type, then series, then number. With several fields missing,
        ' only the first one's message is returned. For example, Serie = "" and Numero = Nothing
        ' yields the series message.
        If Not oGeneral.oENComprobante Is Nothing Then
            With oGeneral.oENComprobante
                If .TipoComprobante Is Nothing OrElse .TipoComprobante = "" Then
                    Cadena = "No se ha enviado el tipo de comprobante."
                    Return False
                End If
                If .Serie Is Nothing OrElse .Serie = "" Then
                    Cadena = "No se ha enviado la serie del comprobante."
                    Return False
                End If
                If .Numero Is Nothing OrElse .Numero = "" Then
                    Cadena = "No se ha enviado el numero del comprobante."
                    Return False
                End If
            End With
        Else
            Cadena = "No se ha enviado datos en la entidad ENComprobante"
            Return False
        End If

        Dim Resultado As Boolean = False
        Dim proceso As String = "ValidarRegistroMapeo"
        ' The "EvitarDuplicado" mapping turns on the temporary-record guard around registration.
        ' When False, both temporary-record calls are skipped.
        Dim ValidarDuplicado As Boolean = oLNComprobante.ValidarRegistroMapeo("EvitarDuplicado", oGeneral, Nothing)

        Try

            ' proceso names the current stage, so the outer catch can log which step failed.
            proceso = "RegistrarComprobanteTemporal"
            Dim Ruc As String = oGeneral.oENEmpresa.Ruc
            Dim TipoComprobante As String = oGeneral.oENComprobante.TipoComprobante
            Dim Serie As String = oGeneral.oENComprobante.Serie
            Dim Numero As String = oGeneral.oENComprobante.Numero

            Dim DtResultado As DataTable

            If ValidarDuplicado Then
                ' The stored procedure's first row decides the outcome. "1" in column 0 rejects
                ' the request, with column 1 as the message given to the caller. Any other value
                ' is logged as info and registration continues.
                DtResultado = oADComprobante.RegistrarComprobanteTemporal(Ruc, TipoComprobante, Serie, Numero)
                If DtResultado.Rows(0).Item(0).ToString = "1" Then
                    Cadena = DtResultado.Rows(0).Item(1).ToString
                    log.Error(DtResultado.Rows(0).Item(1).ToString)
                    Return False
                Else
                    log.Info(DtResultado.Rows(0).Item(1).ToString)
                End If
            End If

            proceso = "Registro de comprobante"
            ' oxmlSoap may be empty here, and "WS" marks the web service as the origin of the
            ' document. An exception from Registrar is logged here and leaves False.
            Try
                Resultado = oLPMetodos.Registrar(oGeneral, oTipoComprobante, Cadena, TipoCodigo, CodigoBarras, CodigoHash, ListaError, IdComprobanteCliente, Otorgar, oxmlSoap, "WS")
            Catch ex As Exception
                log.Error("Ocurrió un error en el proceso: " & proceso & ", catch: " & ex.Message, ex)
            End Try

            ' The temporary record is removed after registration whether Registrar returned True,
            ' False or threw, so the same document can be sent again.
            proceso = "EliminarComprobanteTemporal"
            If ValidarDuplicado Then
                ' A "1" from the delete is only logged. It does not change Resultado, so a
                ' successful registration still returns True.
                DtResultado = oADComprobante.EliminarComprobanteTemporal(Ruc, TipoComprobante, Serie, Numero)
                If DtResultado.Rows(0).Item(0).ToString = "1" Then
                    log.Error(DtResultado.Rows(0).Item(1).ToString)
                Else
                    log.Info(DtResultado.Rows(0).Item(1).ToString)
                End If
            End If

        Catch ex As Exception
            log.Error("Ocurrió un error en el proceso: " & proceso & ", catch: " & ex.Message, ex)
        End Try

        ' Cadena, CodigoBarras, CodigoHash and ListaError reach the caller through their ByRef
        ' arguments, filled by LPMetodos.Registrar.
        Return Resultado

    End Function
#End Region

#Region "Registrar Resumen de boletas"

    ''' <summary>
    ''' Registro universal de resumenes de boletas.
    ''' </summary>
    ''' <param name="oResumen">Objeto de negocio universal.</param> 
    ''' <param name="Cadena">Devuelve error</param>
    ''' <param name="IdResumenCliente"> formato de impresion. Que se especifica en menu mantenimiento. </param> 
    ''' <returns></returns>
    ''' <remarks>Con el valor de retorno, el vendedor confirmará si se ha registrado el resumen</remarks>
    <WebMethod()> _
    Public Function RegistrarResumen(ByVal oResumen As ENResumen, ByRef Cadena As String, ByVal IdResumenCliente As Integer) As Boolean
        Dim oLPMetodos As New LPMetodos
        Dim oxmlSoap As String = ""
        Dim oLNComprobante As New LNComprobante
        Dim RutaXMLConfiguracion As String = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        Dim ENxmlFACT As New ENxmlFACT
        ENxmlFACT.RutaXml = RutaXMLConfiguracion
        Dim oADComprobante As New ADComprobante

        ' Same configuration gate as Registrar: without valid database settings, nothing below
        ' runs.
        If Not ADComprobante.CargarClase(ENxmlFACT, Cadena) Then
            Cadena = "El archivo de configuración se encuentra con datos erroneos"
            Return False
        End If

        Dim ruc As String = ""
        ' A missing RucEmpresa becomes "", so ValidarCorteResumenDiario always receives a string.
        If IsNothing(oResumen.RucEmpresa) Then
            ruc = String.Empty
        Else
            ruc = oResumen.RucEmpresa
        End If

        Dim objDA_consulta As New LPMetodos
        ' When the cutoff check returns True for this RUC, the method refuses the summary before
        ' any SOAP capture or registration.
        If objDA_consulta.ValidarCorteResumenDiario(ruc) Then
            Cadena = "El método 'RegistrarResumen' está desactivado"
            Return False
        End If

        ' This mapping check uses the summary instead of a General entity, which is why the second
        ' argument is Nothing.
        If oLNComprobante.ValidarRegistroMapeo("M_RegistrarSoapRC", Nothing, oResumen) Then
            Try
                Dim documento As New XmlDocument()
                documento.XmlResolver = Nothing
                Dim requestStream As System.IO.Stream
                requestStream = HttpContext.Current.Request.InputStream()
                requestStream.Position = 0
                Using sr As New System.IO.StreamReader(requestStream, System.Text.Encoding.UTF8)
                    documento.Load(sr)
                End Using
                oxmlSoap = documento.InnerXml
            Catch ex As Exception
                oxmlSoap = ""
            End Try
        End If

        ' "WS" fills two separate arguments of RegistrarResumen. The Boolean and any Cadena
        ' message come directly from LPMetodos.
        Dim Resultado As Boolean = oLPMetodos.RegistrarResumen(oResumen, Cadena, IdResumenCliente, "WS", oxmlSoap, "WS")
        Return Resultado
    End Function
#End Region

#Region "Recepcionar Respuesta de Resumen Boletas"

    ''' <summary>
    ''' Recepcionar Respuesta de Resumen al facturador (Boletas)
    ''' </summary>
    ''' <param name="oENPeticionRespuestaResumen">Objeto de entrada</param> 
    ''' <param name="MsgError">Devuelve error</param> 
    ''' <returns>List(Of ENRespuestaResumen). Lista de propiedades del objeto ENRespuestaResumen</returns>
    <WebMethod()> _
    Public Function RecepcionarRespuestaResumen(ByVal oENPeticionRespuestaResumen As ENPeticionRespuestaResumen, ByRef MsgError As String) As List(Of ENRespuestaResumen)
        Dim oLPMetodos As New LPMetodos
        Dim ListaResumen As List(Of ENRespuestaResumen)
        ' The returned list and the ByRef MsgError are both produced by LPMetodos; this method
        ' only forwards them.
        ListaResumen = oLPMetodos.RecepcionarRespuestaResumen(oENPeticionRespuestaResumen, MsgError)
        Return ListaResumen
    End Function

#End Region

#Region "Consultar Comprobantes Externos"

    ''' <summary>
    ''' Devuelve la respuesta de facturas y boletas registradas emitidas en forma externa.
    ''' </summary>
    ''' <param name="oENPeticionRpta">Objeto de entrada</param> 
    ''' <param name="cadena">Devuelve error</param> 
    ''' <returns>ENRespuestaExternos</returns>
    ''' <remarks></remarks>
    <WebMethod()> _
    Public Function ConsultarComprobantesExternos(ByVal oENPeticionRpta As ENPeticionRpta, ByRef cadena As String) As ENRespuestaExternos
        Dim oLPMetodos As New LPMetodos
        ' cadena is ByRef, so LPMetodos error text is returned together with the
        ' ENRespuestaExternos object.
        Dim data As ENRespuestaExternos = oLPMetodos.ConsultarComprobantesExternos(oENPeticionRpta, cadena)
        Return data
    End Function
#End Region

#Region "Recepcionar Respuestas"


    ''' <summary>
    ''' Registro Universal
    ''' </summary>
    ''' <param name="oENPeticionRpta">Objeto de entrada</param> 
    ''' <param name="Cadena">Devuelve error</param> 
    ''' <returns></returns>
    <WebMethod()> _
    Public Function RecepcionarRespuestas(ByVal oENPeticionRpta As ENPeticionRpta, ByRef Cadena As String) As List(Of DLL_EntidadNegocio.ENRespuesta)
        Dim oLPMetodos As New LPMetodos
        ' The list of ENRespuesta and the ByRef Cadena are returned exactly as LPMetodos produces
        ' them.
        Return oLPMetodos.RecepcionarRespuestas(oENPeticionRpta, Cadena)
    End Function

#End Region

#Region " Obtener Resultados de Comprobante "

    <WebMethod()> _
    Public Function Obtener_ResultadosComprobante(ByVal oENComprobante As ENComprobante, ByRef Rechazo As Boolean, ByRef FechaOtorgamiento As DateTime, ByRef RptCDR As String, ByRef Rpt_Anulacion As Boolean, ByVal strError As String) As Boolean
        Dim oLPMetodos As New LPMetodos
        ' The four ByRef values are filled by LPMetodos and returned to the caller. strError is
        ' ByVal, so nothing written to it comes back.
        Return oLPMetodos.Obtener_ResultadosComprobante(oENComprobante, Rechazo, FechaOtorgamiento, RptCDR, Rpt_Anulacion, strError)
    End Function

#End Region

#Region "Registro de Comunicación de Baja"

    <WebMethod()> _
    Public Function RegistrarComunicacionBaja(ByVal oGeneral As General, ByVal Cadena As String, ByRef ListaError As List(Of ENErrorComunicacion), ByVal IdCliente As Integer) As Boolean
        ' Cadena doubles as the integration type on input. Only "E" is kept; Nothing, "" or any
        ' other value, such as "e" or "X", becomes "WS".
        Dim TipoIntegracion As String = Cadena
        If String.IsNullOrEmpty(TipoIntegracion) Then
            TipoIntegracion = "WS"
        Else
            If TipoIntegracion <> "E" Then
                TipoIntegracion = "WS"
            End If
        End If
        Dim oLPMetodos As New LPMetodos
        Dim oLNComprobante As New LNComprobante
        Dim RutaXMLConfiguracion As String = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        Dim oxmlSoap As String = ""
        Dim ENxmlFACT As New ENxmlFACT
        ENxmlFACT.RutaXml = RutaXMLConfiguracion
        Dim oADComprobante As New ADComprobante

        ' Cadena is ByVal here, so messages set by CargarClase, this branch or LPMetodos stay
        ' local and do not reach the SOAP caller; only the Boolean and ListaError return.
        If Not ADComprobante.CargarClase(ENxmlFACT, Cadena) Then
            Cadena = "El archivo de configuración se encuentra con datos erroneos"
            Return False
        End If

        ' The mapping check uses the "M_RegistrarSoapCB" key; capture works as in Registrar, with
        ' "" on failure.
        If oLNComprobante.ValidarRegistroMapeo("M_RegistrarSoapCB", oGeneral, Nothing) Then
            Try
                Dim documento As New XmlDocument()
                documento.XmlResolver = Nothing
                Dim requestStream As System.IO.Stream
                requestStream = HttpContext.Current.Request.InputStream()
                requestStream.Position = 0
                Using sr As New System.IO.StreamReader(requestStream, System.Text.Encoding.UTF8)
                    documento.Load(sr)
                End Using
                oxmlSoap = documento.InnerXml
            Catch ex As Exception
                oxmlSoap = ""
            End Try
        End If

        ' TipoIntegracion carries the normalized "E" or "WS", while the last argument always marks
        ' the web service as the origin.
        Dim Resultado As Boolean = oLPMetodos.RegistrarComunicacionBaja(oGeneral, Cadena, ListaError, IdCliente, TipoIntegracion, oxmlSoap, "WS")
        Return Resultado
    End Function

#End Region

#Region "Registrar y Consultar Archivos Adjuntos"

    <WebMethod()> _
    Public Function RegistrarAdjunto(ByVal oENComprobanteAdjuntos As ENSRegistrarAdjunto) As ENRRegistrarAdjunto
        Dim oLPMetodos As New LPMetodos
        ' The adjunto entities go to LPMetodos unchanged; the outcome travels inside
        ' ENRRegistrarAdjunto rather than a separate error string.
        Return oLPMetodos.RegistrarAdjunto(oENComprobanteAdjuntos)
    End Function

    <WebMethod()> _
    Public Function ConsultarComprobanteAdjunto(ByVal oENPeticionComprobanteAdjunto As ENPeticionComprobanteAdjunto) As ENRespuestaComprobanteAdjunto
        Dim oLPMetodos As New LPMetodos
        ' Pass-through query; an empty or invalid request is left for LPMetodos to answer inside
        ' the response entity.
        Return oLPMetodos.ConsultarComprobanteAdjunto(oENPeticionComprobanteAdjunto)
    End Function

#End Region

#Region "Consultar Estado del Comprobante"

    <WebMethod()> _
    Public Function ConsultarEstadoComprobante(ByVal oENPeticionEstadoComprobante As ENPeticionEstadoComprobante) As ENRespuestaEstadoComprobante
        Dim oLPMetodos As New LPMetodos
        ' The state query is answered entirely by LPMetodos.ConsultarEstadoComprobante; nothing is
        ' validated here.
        Return oLPMetodos.ConsultarEstadoComprobante(oENPeticionEstadoComprobante)
    End Function

#End Region

#Region " Consultar Archivo Adjunto Por Comprobante"

    <WebMethod()> _
    Public Function ConsultarAdjunto(ByVal oENPeticionAdjunto As ENPeticionAdjunto) As ENRespuestaAdjunto
        Dim oLPMetodos As New LPMetodos
        ' Same pass-through shape, returning the ENRespuestaAdjunto exactly as LPMetodos builds
        ' it.
        Return oLPMetodos.ConsultarAdjunto(oENPeticionAdjunto)
    End Function

#End Region

#Region "Registrar Otorgamiento Del Comprobante"

    <WebMethod()> _
    Public Function RegistrarOtorgamiento(ByVal oENPeticionOtorgamiento As ENPeticionOtorgamiento) As ENRespuestaOtorgamiento
        Dim oLPMetodos As New LPMetodos
        ' The otorgamiento request is forwarded unchanged, and its result comes back in
        ' ENRespuestaOtorgamiento.
        Return oLPMetodos.RegistrarOtorgamiento(oENPeticionOtorgamiento)
    End Function

    <WebMethod()> _
    Public Function ConfirmarEstadoComprobante(ByVal oENPeticionConfirmacion As ENPeticionConfirmacion) As ENRespuestaConfirmacion
        Dim oLPMetodos As New LPMetodos
        ' Forwards the confirmation request; any error is carried inside ENRespuestaConfirmacion.
        Return oLPMetodos.ConfirmarEstadoComprobante(oENPeticionConfirmacion)
    End Function

#End Region

#Region "Consultar Información de un Comprobante"
    <WebMethod()> _
    Public Function ConsultarInformacionComprobante(ByVal oENPeticion As ENPeticionInformacionComprobante) As ENRespuestaInformacionComprobante
        Dim oLPMetodos As New LPMetodos
        ' Pass-through query with no checks in this class.
        Return oLPMetodos.ConsultarInformacionComprobante(oENPeticion)
    End Function
#End Region

#Region "Consultar Comprobante Individual"

    <WebMethod()> _
    Public Function ConsultarComprobanteIndividual(ByVal oENconsulta As ENComprobanteConsulta, ByRef Cadena As String) As DLL_EntidadNegocio.ENRespuesta
        Dim oLPMetodos As New LPMetodos
        ' Unlike the nearby queries, this one also returns a ByRef Cadena that LPMetodos can fill
        ' with error text.
        Return oLPMetodos.ConsultarComprobanteIndividual(oENconsulta, Cadena)
    End Function

#End Region

    <WebMethod()> _
    Public Function ConsultarComprobanteResumen(ByVal enConsultarResumen As ENConsultaComprobante) As ENRespuestaComprobanteResumen
        Dim oLPMetodos As New LPMetodos
        ' ENConsultaComprobante is shared with ConsultaDetalleEstadosComprobante and
        ' ConsultaEstadoCorreoComprobante; each passes it to a different LPMetodos query.
        Return oLPMetodos.ConsultarComprobanteResumen(enConsultarResumen)
    End Function

    <WebMethod()> _
    Public Function ConsultaDetalleEstadosComprobante(ByVal enConsultaIndividual As ENConsultaComprobante) As ENRespuestaDetalleEstadoComprobante
        Dim oLPMetodos As New LPMetodos
        ' Forwards the same consultation entity used by ConsultarComprobanteResumen, returning
        ' detailed states instead.
        Return oLPMetodos.ConsultaDetalleEstadosComprobante(enConsultaIndividual)
    End Function

#Region "Correo Masivo"

    <WebMethod()> _
    Public Function ConfirmaEstadoCorreo(ByVal enConfirmaEstadoCorreo As ENConfirmaEstadoCorreo) As ENRespuestaConfirmaEstadoCorreo
        Dim oLPMetodos As New LPMetodos
        ' Mail-state confirmation is handled entirely by LPMetodos.
        Return oLPMetodos.ConfirmaEstadoCorreo(enConfirmaEstadoCorreo)
    End Function

    <WebMethod()> _
    Public Function ConsultaEstadoCorreo(ByVal enConsultaEstadoCorreo As ENConsultaEstadoCorreo) As ENRespuestaEstadoCorreo
        Dim oLPMetodos As New LPMetodos
        ' Pass-through query for mail state, answered inside ENRespuestaEstadoCorreo.
        Return oLPMetodos.ConsultaEstadoCorreo(enConsultaEstadoCorreo)
    End Function

    <WebMethod()> _
    Public Function ReenviarCorreo(ByVal enEntradaCorreoReenvio As ENEntradaReenvio) As ENSalidaReenvio
        Dim oLPMetodos As New LPMetodos
        ' The resend request and its ENSalidaReenvio result pass through unchanged.
        Return oLPMetodos.ReenviarCorreo(enEntradaCorreoReenvio)
    End Function

#End Region

#Region "Consulta Estados Correo-Comprobantes"


    <WebMethod()> _
    Public Function ConsultaEstadoCorreoComprobante(ByVal enEntradaCorreoReenvio As ENConsultaComprobante) As ENRespuestaEstadoCorreoComprobante
        Dim oLPMetodos As New LPMetodos
        ' Despite the parameter's name, this method takes an ENConsultaComprobante and forwards it
        ' unchanged.
        Return oLPMetodos.ConsultaEstadoCorreoComprobante(enEntradaCorreoReenvio)
    End Function

#End Region

End Class
