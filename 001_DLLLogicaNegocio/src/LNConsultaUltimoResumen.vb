' Answers a query about one voucher sent in a summary. It logs the incoming parameters, sets the
' thread culture, and loads the database configuration. It then runs the gatekeeping steps in a
' fixed order: null request, active masters for the RUC, authentication, field presence, then
' field format. Only after all of them pass does it call ADConsultaUltimoResumen. Each failed step
' returns an ENRespuestaComprobanteResumen with a numeric code. Codes 1 to 10 come from the
' request itself, and 99 comes from masters, authentication or any exception.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports System.IO
Imports System.Threading
Imports System.Globalization
Imports Libreria.XML.Facturacion
Imports log4net

Public Class LNConsultaUltimoResumen
    Private log As ILog = LogManager.GetLogger(GetType(LNConsultaUltimoResumen))
    ''' <summary>
    ''' Sizes used by ValidarLongitudes, both in the checks and in the text of the error messages.
    ''' </summary>
    Private Const TRuc As Integer = 11
    Private Const TTipoComprobante As Integer = 2
    Private Const TSerie As Integer = 4
    Private Const TNumero As Integer = 8

    ''' <summary>
    ''' Letter passed to FormatoElectronico; the code 10 message says the series must begin with it.
    ''' </summary>
    Private Const TLetra As String = "B"

    Public Function ConsultarComprobanteResumen(ByVal enConsultarResumen As ENConsultaComprobante) As ENRespuestaComprobanteResumen
        log.Info(CapturarParametros(enConsultarResumen))

        Dim enxmlFact As New ENxmlFACT
        Dim adConsComp As New ADConsultaUltimoResumen
        Dim enResp As New ENRespuestaComprobanteResumen

        Dim strResultadoCla As String = ""

        ' The culture is set on the thread, so it also affects later date formatting on this
        ' thread after the call returns. The short date pattern is changed after the assignment,
        ' so it overrides the es-PE default on that new, writable culture instance.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        Dim strResultado As String = ""
        Try
            ' The configuration file is looked up in the application's base directory, not the
            ' current working directory.
            enxmlFact.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
            If File.Exists(enxmlFact.RutaXml) = False Then LNModuloGeneral.Validacion("No se encuentra el archivo de configuración.")
            If ADComprobante.CargarClase(enxmlFact, strResultadoCla) = False Then LNModuloGeneral.Validacion("Hubo un error al cargar el archivo de configuración.")

            ' This null check runs after the configuration is loaded; CapturarParametros has
            ' already logged safely because it accepts Nothing.
            If enConsultarResumen Is Nothing Then Return (New ENRespuestaComprobanteResumen(1, "No se ha enviado la entidad ENConsultaComprobanteResumen."))

            Dim lnMaestrosActivos As New LNMaestroActivo
            Dim activos As New ENMaestrosActivos
            ' strResultadoCla is reused as the error output of this call, and its text is what the
            ' caller receives with code 99.
            If lnMaestrosActivos.MaestrosActivados(enConsultarResumen.Ruc, activos, strResultadoCla) = False Then
                log.Error(strResultadoCla)
                Return (New ENRespuestaComprobanteResumen(99, strResultadoCla))
            End If

            Dim strMensaje As String = ""

            ' The caller receives strMensaje, while strResultadoCla is only written to the log.
            If LNModuloGeneral.EstaAutenticado(enConsultarResumen.Ruc, enConsultarResumen, strResultadoCla, strMensaje) = False Then
                log.Error(strResultadoCla)
                log.Info("Proceso terminado.")
                Return (New ENRespuestaComprobanteResumen(99, strMensaje))
            End If

            ' Presence is checked before format, so a missing field yields codes 2 to 5 rather
            ' than a format code from 6 to 10.
            enResp = ValidarExistencias(enConsultarResumen)
            If enResp IsNot Nothing Then Return enResp

            enResp = ValidarLongitudes(enConsultarResumen)
            If enResp IsNot Nothing Then Return enResp

            ' The data layer's response is then overwritten with the request's type, series and
            ' number, so the caller always sees the values it sent.
            enResp = adConsComp.ConsultarComprobanteResumen(enConsultarResumen)
            enResp.TipoComprobante = enConsultarResumen.TipoComprobante
            enResp.Serie = enConsultarResumen.Serie
            enResp.Numero = enConsultarResumen.Numero
            log.Info(strResultado)
        Catch ex As Exception
            strResultado = ex.Message
            ' Any exception, including one from the data layer or from the validation helpers,
            ' becomes code 99 carrying the exception message.
            enResp = (New ENRespuestaComprobanteResumen(99, ex.Message))
            log.Error(strResultado, ex)
        End Try
        log.Info("Proceso terminado.")
        Return enResp
    End Function

    ''' <summary>
    ''' Checks RUC, type, series and number in that order and reports only the first missing one. It
    ''' returns Nothing when all four are present, which the caller treats as a pass.
    ''' </summary>
    Public Function ValidarExistencias(ByVal enEstadoComprobante As ENConsultaComprobante) As ENRespuestaComprobanteResumen
        With enEstadoComprobante
            If Utilitarios.EsCadenaVacia(.Ruc) Then Return New ENRespuestaComprobanteResumen(2, "No se ha enviado el RUC emisor.")
            If Utilitarios.EsCadenaVacia(.TipoComprobante) Then Return New ENRespuestaComprobanteResumen(3, "No se ha enviado el tipo de comprobante.")
            If Utilitarios.EsCadenaVacia(.Serie) Then Return New ENRespuestaComprobanteResumen(4, "No se ha enviado la serie del comprobante.")
            If Utilitarios.EsCadenaVacia(.Numero) Then Return New ENRespuestaComprobanteResumen(5, "No se ha enviado el número del comprobante.")
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first failing format rule, or Nothing if all pass. For example, an RUC of "2010"
    ''' fails with code 6 before the series is looked at. A series of the right length that does not
    ''' satisfy FormatoElectronico fails with code 10.
    ''' </summary>
    Public Function ValidarLongitudes(ByVal enEstadoComprobante As ENConsultaComprobante) As ENRespuestaComprobanteResumen
        With enEstadoComprobante
            If Not Utilitarios.FormatoNumerico(.Ruc, TRuc, False, False) Then Return New ENRespuestaComprobanteResumen(6, String.Format("El RUC del emisor debe constar de {0} dígitos.", TRuc))
            If Not Utilitarios.FormatoAlfanumerico(.TipoComprobante, TTipoComprobante, False) Then Return New ENRespuestaComprobanteResumen(7, String.Format("El tipo de comprobante debe contar de {0} caracteres alfanuméricos.", TTipoComprobante))
            If Not Utilitarios.FormatoAlfanumerico(.Serie, TSerie) Then Return New ENRespuestaComprobanteResumen(8, String.Format("La serie del comprobante debe constar de {0} caracteres alfanuméricos.", TSerie))
            If Not Utilitarios.FormatoNumerico(.Numero, TNumero, True) Then Return New ENRespuestaComprobanteResumen(9, String.Format("El número del comprobante debe constar como máximo de {0} dígitos.", TNumero))
            If Not Utilitarios.FormatoElectronico(.Serie, TLetra) Then Return New ENRespuestaComprobanteResumen(10, String.Format("La serie del comprobante debe iniciar con la letra {0}.", TLetra))
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' The parameter is typed Object, so the With block uses late binding and works for any object
    ''' exposing Ruc, TipoComprobante, Serie and Numero. Passing Nothing produces just "Proceso
    ''' Iniciado".
    ''' </summary>
    Function CapturarParametros(Optional ByVal oENConsultaUltimoResumen As Object = Nothing) As String
        Dim strResultado As String = ""
        If Not oENConsultaUltimoResumen Is Nothing Then
            With oENConsultaUltimoResumen
                strResultado = "Ruc: " & LNModuloGeneral.EsVacio(.Ruc) _
                                & "| TipoComprobante: " & LNModuloGeneral.EsVacio(.TipoComprobante) _
                                & "| Serie: " & LNModuloGeneral.EsVacio(.Serie) _
                                & "| Numero: " & LNModuloGeneral.EsVacio(.Numero)
            End With
        End If
        Return "Proceso Iniciado" & IIf(strResultado <> String.Empty, ", parámetros recibidos: " & strResultado, "")
    End Function
End Class
