' Validates a request to confirm vouchers for one emitting RUC and hands it to the business-logic
' layer. It returns that layer's response, or an error response with CodigoResultado -1. The
' single method runs a fixed sequence: set the thread culture, check for ConfiguracionBD.xml in
' the application base directory and load it into oENxmlFACT, check active masters,
' authentication, the company record and a non-empty DetalleComprobante, and then call
' LNConfirmarRespuestaComprobante. Each failing check returns at once, so later steps can rely on
' the earlier ones having passed. The ENMaestrosActivos instance given to the masters check is the
' same one handed to the final call.
Imports DLL_EntidadNegocio.ConfirmarRespuestaComprobante
Imports log4net
Imports DLL_LogicaNegocio

Public Class ConfirmarRespuestaComprobante

    Private oADComprobante As New DLL_AccesoDatos.ADComprobante
    ''' <summary>
    ''' RutaXml is reassigned on every call before the file check, so any value a caller sets
    ''' beforehand is not used.
    ''' </summary>
    Public oENxmlFACT As New DLL_AccesoDatos.ENxmlFACT
    ''' <summary>
    ''' Used for the error and info entries below; the configuration failures return without writing
    ''' to it.
    ''' </summary>
    Private log As ILog = LogManager.GetLogger(GetType(ConfirmarRespuestaComprobante))
  

    ''' <summary>
    ''' Every local failure returns CodigoResultado -1; only a non-Nothing result from the
    ''' business-logic call can carry another code. Descripcion holds the caller-facing text, while
    ''' mensajeError holds a stage tag such as (E004) that prefixes log entries.
    ''' </summary>
    Public Function ConfirmarRespuestaComprobante(ByVal oSolicitud As ENSConfirmarRespuestaComprobante) As ENRConfirmarRespuestaComprobante
        Dim MetodoCallName As String = "ConfirmarRespuestaComprobante"
        Dim oMensaje As New LPMensajes
        Dim oADEmpresa As New DLL_AccesoDatos.ADEmpresa

        Dim oLNConfirmarRespuestaComprobante As DLL_LogicaNegocio.LNConfirmarRespuestaComprobante
        ' The defaults are in place so that an early Return still hands back a populated object;
        ' each failure branch writes its own Descripcion over the placeholder.
        Dim oRespuesta As New ENRConfirmarRespuestaComprobante
        oRespuesta.CodigoResultado = -1
        oRespuesta.Descripcion = "Error "
        oRespuesta.DetalleRespuestaError = Nothing

        ' mensajeError is reassigned to a stage code before each step, so the catch block logs the
        ' code of the last step reached; an exception inside Listar_xRuc, for instance, is logged
        ' with (E004).
        Dim mensajeError As String = "E001"

        Try

            ' The culture change stays on the current thread after the method returns. The
            ' overrides force a dot decimal separator, a comma group separator and a yyyy/MM/dd
            ' short date, whatever es-PE would otherwise use.
            System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
            System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","

            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
            System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
            '--------------------------------------------
            'Variables para cargar las configuraciones 
            oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
            '************************************************************************************************************
            '* 1: comprobamos que el XML del CLIENTE esté con Datos.
            '************************************************************************************************************
            Try
                ' A missing file and an exception during the check return the same message.
                If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then
                    oRespuesta.CodigoResultado = -1
                    oRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                    Return oRespuesta
                End If
            Catch ex As Exception
                oRespuesta.CodigoResultado = -1
                oRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                Return oRespuesta
            End Try

            'Leemos datos del XML del CLIENTE.
            If DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, mensajeError) = False Then
                ' Reached when CargarClase reports failure after the file was found; any text it
                ' left in mensajeError is not returned, only this fixed message.
                oRespuesta.CodigoResultado = -1
                oRespuesta.Descripcion = "Ocurrio un error en los archivos de configuración"
                Return oRespuesta
            End If
            '*********************************************  
            '* 1 Activar los maestros del emisor 
            '********************************************* 
            Dim oAgtMaestrosActivos As New DLL_LogicaNegocio.LNMaestroActivo
            Dim oConsultarMaestrosActivos As New DLL_EntidadNegocio.ENMaestrosActivos
            '*********************************************
            '* 2: Validamos si los MAESTROS están activos 
            '********************************************* 
            mensajeError = "(E003) "

            ' On failure, the text in mensajeError after the call goes both to the log and to
            ' Descripcion.
            If Not oAgtMaestrosActivos.MaestrosActivados(oSolicitud.RucEmisor, _
                                                     oConsultarMaestrosActivos, _
                                                     mensajeError) Then
                'El RUC emisor NO tiene MAESTROS activos en el sistema, se cancela el proceso 
                log.Error(mensajeError)
                oRespuesta.CodigoResultado = -1
                oRespuesta.Descripcion = mensajeError
                Return oRespuesta

            End If

            Dim strComentarios As String = ""

            '************************************************************************************************************
            '* 4: Comprobamos si la EMPRESA está activa en el sistema
            '************************************************************************************************************
            If Not DLL_LogicaNegocio.LNModuloGeneral.EstaAutenticado(oSolicitud.RucEmisor, oSolicitud, mensajeError, strComentarios) Then
                ' The log gets mensajeError but the caller gets strComentarios, so the two texts
                ' can differ.
                log.Error(mensajeError)
                oRespuesta.CodigoResultado = -1
                oRespuesta.Descripcion = strComentarios
                log.Info("Proceso terminado.")
                Return oRespuesta
            End If

            '************************************************************************************************************
            '* 5: Obtenemos los datos de la Empresa 
            '************************************************************************************************************
            Dim oTB_Empresa As New DataTable
            mensajeError = "(E004) "
            ' Only the row count is used; an empty table means no company matches the RUC.
            oTB_Empresa = oADEmpresa.Listar_xRuc(oSolicitud.RucEmisor)

            If oTB_Empresa.Rows.Count <= 0 Then
                oRespuesta.CodigoResultado = -1
                oRespuesta.Descripcion = "Ruc de Empresa no encontrado"
                log.Error(mensajeError & oRespuesta.Descripcion)
                Return oRespuesta
            End If
            '****************************************************************************************************************
            mensajeError = "(E005) "

            ' A null list and an empty list give the same caller text; only the log tag differs,
            ' (E005) against (E006).
            If oSolicitud.DetalleComprobante Is Nothing Then
                oRespuesta.CodigoResultado = -1
                oRespuesta.Descripcion = "No se encontró ningún Comprobante a ser confirmado en el DetalleComprobante"
                log.Error(mensajeError & oRespuesta.Descripcion)
                Return oRespuesta
            Else
                mensajeError = "(E006) "
                If oSolicitud.DetalleComprobante.Count = 0 Then
                    oRespuesta.CodigoResultado = -1
                    oRespuesta.Descripcion = "No se encontró ningún Comprobante a ser confirmado en el DetalleComprobante"
                    log.Error(mensajeError & oRespuesta.Descripcion)
                    Return oRespuesta
                End If

            End If

            oLNConfirmarRespuestaComprobante = New DLL_LogicaNegocio.LNConfirmarRespuestaComprobante
            mensajeError = "(E006) "
            ' The business-logic response replaces the default object entirely, so its
            ' CodigoResultado and Descripcion are returned as they are; a Nothing result is turned
            ' into the generic error below.
            oRespuesta = oLNConfirmarRespuestaComprobante.ConfirmarRespuestaComprobante(oConsultarMaestrosActivos, oSolicitud)
            mensajeError = "(E007) "
            If oRespuesta Is Nothing Then
                oRespuesta = New ENRConfirmarRespuestaComprobante
                oRespuesta.CodigoResultado = -1
                oRespuesta.Descripcion = "Ocurrio un error al intentar confirmar los comprobantes"
                log.Error(mensajeError & oRespuesta.Descripcion)
            Else
                log.Info(oRespuesta.Descripcion)
            End If

            Return oRespuesta

        Catch ex As Exception
            ' A fresh object is built so no partly filled response is returned; the exception
            ' itself goes only to the log, prefixed with the last stage tag.
            oRespuesta = New ENRConfirmarRespuestaComprobante
            oRespuesta.CodigoResultado = -1
            oRespuesta.Descripcion = "Ocurrio un error al intentar confirmar los comprobantes"
            oRespuesta.DetalleRespuestaError = Nothing
            log.Error(mensajeError & oRespuesta.Descripcion, ex)
            Return oRespuesta


        End Try

    End Function


End Class
