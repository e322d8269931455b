' Validates and dispatches three email-status requests for an issuer identified by RUC: a status
' query by emission date and count, a status query for one voucher, and a confirmation by email
' id. Each entry point runs the same ordered pipeline: set the thread culture, load the
' configuration file, reject a missing request, check active masters, authenticate, run the
' matching ValidarExistencias then ValidarLongitudes overload, and only then call ADEstadoCorreo.
' Validators return Nothing on success or a coded response on failure, so the first failure ends
' the request. Exceptions inside the pipeline become code 99 with the exception message.
Imports System.Threading
Imports System.Globalization
Imports System.IO
Imports Libreria.XML.Facturacion
Imports DLL_EntidadNegocio
Imports DLL_EntidadNegocio.Utilitarios
Imports DLL_EntidadNegocio.ENRespuesta
Imports DLL_AccesoDatos

Public Class LNEstadoCorreo

    ''' <summary>
    ''' Logger tagged with this class, used for the progress and error entries of each request.
    ''' </summary>
    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(LNEstadoCorreo))

    ''' <summary>
    ''' Field lengths for the format checks: the RUC must be exactly 11 digits, the serie 4
    ''' alphanumeric characters and the numero at most 8 digits, as the validators' messages state.
    ''' </summary>
    Private Const TRuc As Integer = 11
    Private Const TTipoComprobante As Integer = 2
    Private Const TSerie As Integer = 4
    Private Const TNumero As Integer = 8

    ''' <summary>
    ''' Query by date and count. Early returns inside the Try skip the final "Proceso terminado"
    ''' log, which only the authentication branch writes itself. A Nothing result from the data
    ''' layer is mapped to code 12 rather than returned.
    ''' </summary>
    Public Function ConsultaEstadoCorreo(enConsultaEstadoCorreo As ENConsultaEstadoCorreo) As ENRespuestaEstadoCorreo

        log.Info("Proceso Iniciado")
        Dim ParamConf As New ENxmlFACT
        Dim AdEstadoCorreo As New ADEstadoCorreo

        Dim msgError As String = ""
        Dim msgErrorTemp As String = ""
        Dim oENRespuestaEstadoCorreo As New ENRespuestaEstadoCorreo
        ' Sets the calling thread's culture to Peruvian Spanish with a year-first, slash-separated
        ' short date. This persists on the thread after the method returns and governs how
        ' FechaEmision is turned into text and parsed back in ValidarLongitudes.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        Try
            ' The configuration file must sit in the application's base directory; CargarClase
            ' reads it into ParamConf.
            ParamConf.RutaXml = AppDomain.CurrentDomain.BaseDirectory() & "ConfiguracionBD.xml"

            If Not File.Exists(ParamConf.RutaXml) Then
                LNModuloGeneral.Validacion("No se encuentra el archivo de configuración.")
            End If
            ' CargarClase's own error text lands in msgErrorTemp but is not returned. The same
            ' variable is then reused by MaestrosActivados, so a later failure there that leaves
            ' it untouched reports this text instead.
            If Not ADComprobante.CargarClase(ParamConf, msgErrorTemp) Then
                LNModuloGeneral.Validacion("Hubo un error al cargar el archivo de configuración.")
            End If

            ' Checked only after the configuration steps, so those steps run even for an empty
            ' request; code 1 means no request entity.
            If enConsultaEstadoCorreo Is Nothing Then
                Return New ENRespuestaEstadoCorreo(1, "No se ha enviado la entidad ENConsultaEstadoCorreo.")
            End If

            Dim LMaestroActivo As New LNMaestroActivo()
            Dim ENMaestroActivo As New ENMaestrosActivos()

            ' On failure, the masters message itself is returned to the caller with code 99,
            ' unlike the authentication branch below, which returns only the client-facing text.
            If Not LMaestroActivo.MaestrosActivados(enConsultaEstadoCorreo.Ruc, ENMaestroActivo, msgErrorTemp) Then
                log.Error(msgErrorTemp)
                Return New ENRespuestaEstadoCorreo(99, msgErrorTemp)
            End If

            Dim mensajeCliente As String = ""

            ' On failure the response message is mensajeCliente as set by EstaAutenticado;
            ' msgErrorTemp goes only to the log.
            If Not LNModuloGeneral.EstaAutenticado(enConsultaEstadoCorreo.Ruc, enConsultaEstadoCorreo, msgErrorTemp, mensajeCliente) Then
                log.Error(msgErrorTemp)
                log.Info("Proceso terminado.")
                Return New ENRespuestaEstadoCorreo(99, mensajeCliente)
            End If

            ' Presence is validated before format because ValidarLongitudes dereferences
            ' Cantidad.Value and FechaEmision without checking them. A non-Nothing result is a
            ' ready response (codes 2 to 8) and is returned as it is.
            oENRespuestaEstadoCorreo = Me.ValidarExistencias(enConsultaEstadoCorreo)
            If oENRespuestaEstadoCorreo IsNot Nothing Then
                Return oENRespuestaEstadoCorreo
            End If

            oENRespuestaEstadoCorreo = Me.ValidarLongitudes(enConsultaEstadoCorreo)
            If oENRespuestaEstadoCorreo IsNot Nothing Then
                Return oENRespuestaEstadoCorreo
            End If

            ' The data layer signals no rows by returning Nothing, which becomes code 12.
            ' Otherwise its response, with its own code and message, is returned after logging.
            oENRespuestaEstadoCorreo = AdEstadoCorreo.ConsultaEstadoCorreo(enConsultaEstadoCorreo)
            If oENRespuestaEstadoCorreo Is Nothing Then
                Return New ENRespuestaEstadoCorreo(12, "No se encontraron registros con los parámetros especificados.")
            End If

            log.Info(oENRespuestaEstadoCorreo.Mensaje)
        Catch ex As Exception
            ' Any exception in the pipeline ends here as code 99 with the exception text;
            ' execution then falls through to the end log and the return.
            msgError = ex.Message
            oENRespuestaEstadoCorreo = New ENRespuestaEstadoCorreo(99, ex.Message)
            log.Error(msgError, ex)
        End Try
        log.Info("Proceso terminado.")
        Return oENRespuestaEstadoCorreo
    End Function

    ''' <summary>
    ''' Query for a single voucher. It follows the same pipeline as ConsultaEstadoCorreo, with
    ''' overload resolution picking the ENConsultaComprobante validators, and the data-layer result
    ''' is returned without a Nothing check.
    ''' </summary>
    Public Function ConsultaEstadoCorreoComprobante(enConsultaEstadoCorreo As ENConsultaComprobante) As ENRespuestaEstadoCorreoComprobante

        log.Info("Proceso Iniciado")
        Dim ParamConf As New ENxmlFACT
        Dim AdEstadoCorreo As New ADEstadoCorreo

        Dim msgError As String = ""
        Dim msgErrorTemp As String = ""
        Dim oENRespuestaEstadoCorreo As New ENRespuestaEstadoCorreoComprobante
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        Try
            ParamConf.RutaXml = AppDomain.CurrentDomain.BaseDirectory() & "ConfiguracionBD.xml"

            If Not File.Exists(ParamConf.RutaXml) Then
                LNModuloGeneral.Validacion("No se encuentra el archivo de configuración.")
            End If
            If Not ADComprobante.CargarClase(ParamConf, msgErrorTemp) Then
                LNModuloGeneral.Validacion("Hubo un error al cargar el archivo de configuración.")
            End If

            If enConsultaEstadoCorreo Is Nothing Then
                Return New ENRespuestaEstadoCorreoComprobante(1, "No se ha enviado la entidad ENConsultaEstadoComprobante.")
            End If

            Dim LMaestroActivo As New LNMaestroActivo()
            Dim ENMaestroActivo As New ENMaestrosActivos()

            If Not LMaestroActivo.MaestrosActivados(enConsultaEstadoCorreo.Ruc, ENMaestroActivo, msgErrorTemp) Then
                log.Error(msgErrorTemp)
                Return New ENRespuestaEstadoCorreoComprobante(99, msgErrorTemp)
            End If

            Dim mensajeCliente As String = ""

            If Not LNModuloGeneral.EstaAutenticado(enConsultaEstadoCorreo.Ruc, enConsultaEstadoCorreo, msgErrorTemp, mensajeCliente) Then
                log.Error(msgErrorTemp)
                log.Info("Proceso terminado.")
                Return New ENRespuestaEstadoCorreoComprobante(99, mensajeCliente)
            End If

            ' Presence codes here are 2 to 5 (RUC, type, serie, numero) and format codes are 6 to
            ' 8; the voucher type is only checked for presence.
            oENRespuestaEstadoCorreo = Me.ValidarExistencias(enConsultaEstadoCorreo)
            If oENRespuestaEstadoCorreo IsNot Nothing Then
                Return oENRespuestaEstadoCorreo
            End If

            oENRespuestaEstadoCorreo = Me.ValidarLongitudes(enConsultaEstadoCorreo)
            If oENRespuestaEstadoCorreo IsNot Nothing Then
                Return oENRespuestaEstadoCorreo
            End If

            oENRespuestaEstadoCorreo = AdEstadoCorreo.ConsultaEstadoCorreoComprobante(enConsultaEstadoCorreo)

            log.Info(oENRespuestaEstadoCorreo.Mensaje)
        Catch ex As Exception
            msgError = ex.Message
            oENRespuestaEstadoCorreo = New ENRespuestaEstadoCorreoComprobante(99, ex.Message)
            log.Error(msgError, ex)
        End Try
        log.Info("Proceso terminado.")
        Return oENRespuestaEstadoCorreo
    End Function

    ''' <summary>
    ''' Confirmation by email id. Unlike the two queries, the termination log sits in Finally, so it
    ''' is written on every exit, including early returns.
    ''' </summary>
    Public Function ConfirmaEstadoCorreo(enConfirmaEstadoCorreo As ENConfirmaEstadoCorreo) As ENRespuestaConfirmaEstadoCorreo

        log.Info("Proceso Iniciado")
        Dim ParamConf As New ENxmlFACT
        Dim AdEstadoCorreo As New ADEstadoCorreo

        Dim msgError As String = ""
        Dim msgErrorTemp As String = ""
        Dim oENRespuestaConfirmaEstadoCorreo As New ENRespuestaConfirmaEstadoCorreo
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        Try
            ParamConf.RutaXml = AppDomain.CurrentDomain.BaseDirectory() & "ConfiguracionBD.xml"

            If Not File.Exists(ParamConf.RutaXml) Then
                LNModuloGeneral.Validacion("No se encuentra el archivo de configuración.")
            End If
            If Not ADComprobante.CargarClase(ParamConf, msgErrorTemp) Then
                LNModuloGeneral.Validacion("Hubo un error al cargar el archivo de configuración.")
            End If

            If enConfirmaEstadoCorreo Is Nothing Then
                Return New ENRespuestaConfirmaEstadoCorreo(1, "No se ha enviado la entidad ENConfirmaEstadoCorreo.")
            End If

            Dim LMaestroActivo As New LNMaestroActivo()
            Dim ENMaestroActivo As New ENMaestrosActivos()

            If Not LMaestroActivo.MaestrosActivados(enConfirmaEstadoCorreo.Ruc, ENMaestroActivo, msgErrorTemp) Then
                log.Error(msgErrorTemp)
                Return New ENRespuestaConfirmaEstadoCorreo(99, msgErrorTemp)
            End If

            Dim mensajeCliente As String = ""

            If Not LNModuloGeneral.EstaAutenticado(enConfirmaEstadoCorreo.Ruc, enConfirmaEstadoCorreo, msgErrorTemp, mensajeCliente) Then
                log.Error(msgErrorTemp)
                Return New ENRespuestaConfirmaEstadoCorreo(99, mensajeCliente)
            End If

            ' Resolves to the ENConfirmaEstadoCorreo overloads: codes 2 and 3 for a missing RUC or
            ' IdCorreo, and 5 and 6 for a bad format.
            oENRespuestaConfirmaEstadoCorreo = Me.ValidarExistencias(enConfirmaEstadoCorreo)
            If oENRespuestaConfirmaEstadoCorreo IsNot Nothing Then
                Return oENRespuestaConfirmaEstadoCorreo
            End If

            oENRespuestaConfirmaEstadoCorreo = Me.ValidarLongitudes(enConfirmaEstadoCorreo)
            If oENRespuestaConfirmaEstadoCorreo IsNot Nothing Then
                Return oENRespuestaConfirmaEstadoCorreo
            End If

            oENRespuestaConfirmaEstadoCorreo = AdEstadoCorreo.ConfirmaEstadoCorreo(enConfirmaEstadoCorreo)

            log.Info(oENRespuestaConfirmaEstadoCorreo.Mensaje)
        Catch ex As Exception
            msgError = ex.Message
            oENRespuestaConfirmaEstadoCorreo = New ENRespuestaConfirmaEstadoCorreo(99, ex.Message)
            log.Error(msgError, ex)
        Finally
            log.Info("Proceso terminado.")
        End Try

        Return oENRespuestaConfirmaEstadoCorreo
    End Function

    ''' <summary>
    ''' Checks run in the order RUC, Cantidad, FechaEmision, and the first missing field wins; for
    ''' example, an empty RUC with no date returns code 2, not 4.
    ''' </summary>
    Public Function ValidarExistencias(enConsultaEstado As ENConsultaEstadoCorreo) As ENRespuestaEstadoCorreo
        With enConsultaEstado
            If (EsCadenaVacia(.Ruc)) Then
                Return New ENRespuestaEstadoCorreo(2, "No se ha enviado el RUC emisor.")
            End If
            If (EsNumeroVacio(.Cantidad)) Then
                Return New ENRespuestaEstadoCorreo(3, "No se ha enviado la cantidad de correos a consultar.")
            End If
            If (.FechaEmision Is Nothing) Then
                Return New ENRespuestaEstadoCorreo(4, "No se ha enviado la Fecha de emisión  a consultar.")
            End If
        End With
        Return Nothing
    End Function

    Public Function ValidarLongitudes(enConsultaEstado As ENConsultaEstadoCorreo) As ENRespuestaEstadoCorreo
        With enConsultaEstado
            ' FormatoNumerico receives the expected length 11 with both flags False; the message
            ' for this case states exactly that many digits.
            If Not (FormatoNumerico(.Ruc, TRuc, False, False)) Then
                Return New ENRespuestaEstadoCorreo(5, String.Format("El RUC del emisor debe constar de {0} dígitos.", TRuc))
            End If
            ' Length 0 with the last flag True; per the message, any positive whole number passes.
            ' .Value is read here only after ValidarExistencias has rejected an empty Cantidad.
            If Not (FormatoNumerico(CStr(.Cantidad.Value), 0, False, True)) Then
                Return New ENRespuestaEstadoCorreo(6, "La cantidad debe ser un número entero positivo.")
            End If

            ' The date is turned into text under the culture set by the caller and must parse back
            ' as a date; CDate then converts it for the comparison below.
            If Not (EsFecha(.FechaEmision.ToString())) Then
                Return New ENRespuestaEstadoCorreo(7, "La fecha de emisión no tiene el formato correcto.")
            End If

            ' Compared with the current date and time, so a value at midnight of today passes,
            ' while any instant later than now fails with code 8.
            If (CDate(.FechaEmision) > DateTime.Now) Then
                Return New ENRespuestaEstadoCorreo(8, "La fecha de emisión debe ser menor o igual a la fecha actual.")
            End If

        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' Only RUC and IdCorreo are required for a confirmation, checked in that order as codes 2 and
    ''' 3.
    ''' </summary>
    Public Function ValidarExistencias(enConsultaEstado As ENConfirmaEstadoCorreo) As ENRespuestaConfirmaEstadoCorreo
        With enConsultaEstado
            If (EsCadenaVacia(.Ruc)) Then
                Return New ENRespuestaConfirmaEstadoCorreo(2, "No se ha enviado el RUC emisor.")
            End If
            If (EsNumeroVacio(.IdCorreo)) Then
                Return New ENRespuestaConfirmaEstadoCorreo(3, "No se ha enviado la cantidad de correos a consultar.")
            End If
        End With
        Return Nothing
    End Function

    Public Function ValidarLongitudes(enConsultaEstado As ENConfirmaEstadoCorreo) As ENRespuestaConfirmaEstadoCorreo
        With enConsultaEstado
            If Not (FormatoNumerico(.Ruc, TRuc, False, False)) Then
                Return New ENRespuestaConfirmaEstadoCorreo(5, String.Format("El RUC del emisor debe constar de {0} dígitos.", TRuc))
            End If
            ' IdCorreo must be a positive whole number under the same rule as Cantidad.
            If Not (FormatoNumerico(CStr(.IdCorreo.Value), 0, False, True)) Then
                Return New ENRespuestaConfirmaEstadoCorreo(6, "La cantidad debe ser un número entero positivo.")
            End If
        End With
        Return Nothing
    End Function

    ''' <summary>
    ''' A voucher request needs all four identifying fields; codes 2 to 5 follow field order, and
    ''' the first missing one is returned.
    ''' </summary>
    Public Function ValidarExistencias(enEstadoComprobante As ENConsultaComprobante) As ENRespuestaEstadoCorreoComprobante
        With enEstadoComprobante
            If (EsCadenaVacia(.Ruc)) Then
                Return New ENRespuestaEstadoCorreoComprobante(2, "No se ha enviado el RUC emisor.")
            End If
            If (EsCadenaVacia(.TipoComprobante)) Then
                Return New ENRespuestaEstadoCorreoComprobante(3, "No se ha enviado el tipo de comprobante.")
            End If
            If (EsCadenaVacia(.Serie)) Then
                Return New ENRespuestaEstadoCorreoComprobante(4, "No se ha enviado la serie del comprobante.")
            End If
            If (EsCadenaVacia(.Numero)) Then
                Return New ENRespuestaEstadoCorreoComprobante(5, "No se ha enviado el número del comprobante.")
            End If
        End With
        Return Nothing
    End Function

    Public Function ValidarLongitudes(enEstadoComprobante As ENConsultaComprobante) As ENRespuestaEstadoCorreoComprobante
        With enEstadoComprobante
            If Not (FormatoNumerico(.Ruc, TRuc, False, False)) Then
                Return New ENRespuestaEstadoCorreoComprobante(6, String.Format("El RUC del emisor debe constar de {0} dígitos.", TRuc))
            End If
            ' The serie is checked with FormatoAlfanumerico against length 4 (code 7). The numero
            ' check passes True as its third argument, which the message describes as at most 8
            ' digits (code 8).
            If Not FormatoAlfanumerico(.Serie, TSerie, False) Then
                Return New ENRespuestaEstadoCorreoComprobante(7, String.Format("La serie del comprobante debe constar de {0} caracteres alfanuméricos.", TSerie))
            End If
            If Not (FormatoNumerico(.Numero, TNumero, True, False)) Then
                Return New ENRespuestaEstadoCorreoComprobante(8, String.Format("El número del comprobante debe constar como máximo de {0} dígitos.", TNumero))
            End If
        End With
        Return Nothing
    End Function

End Class
