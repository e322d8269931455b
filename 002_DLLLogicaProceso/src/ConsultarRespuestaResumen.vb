' Queries the stored responses for an issuer's summaries. It follows the same order as the voucher
' query: culture, configuration file, CargarClase, active masters, authentication, company date
' format and RUC lookup. A positive CantidadResumen is then required before
' LNConsultarRespuestaResumen runs with the request and the masters. Early failures return the
' object built at the top, with CodigoResultado -1 and ResumenRespuesta Nothing, changing only
' Descripcion. Log lines here carry no step tags. strPaso is only passed to the configuration,
' masters and authentication calls, and the date check reuses it to hold its error text.
Imports DLL_LogicaNegocio
Imports DLL_EntidadNegocio
Imports DLL_EntidadNegocio.ConsultarRespuestaResumen
Public Class ConsultarRespuestaResumen
#Region "Declaracion de Variables"
    Private oADComprobante As New DLL_AccesoDatos.ADComprobante
    Public oENxmlFACT As New DLL_AccesoDatos.ENxmlFACT
    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(ConsultarRespuestaResumen))
  
#End Region

    ''' <summary>
    ''' Descripcion: Consular las respuestas de los comprobantes resumen
    ''' </summary>
    ''' <param name="oSolicitud"></param>
    ''' <returns></returns>
    Public Function ConsultarRespuestaResumen(ByVal oSolicitud As ENSConsultarRespuestaResumen) As ENRConsultarRespuestaResumen
        Dim strNomOperacion As String = "ConsultarRespuestaResumen"
        Dim objMensaje As New LPMensajes
        Dim objEmpresa As New DLL_AccesoDatos.ADEmpresa
        Dim objRespuesta As New ENRConsultarRespuestaResumen
        ' Failure defaults; every early return below keeps CodigoResultado -1 and changes only
        ' Descripcion.
        objRespuesta.CodigoResultado = -1
        objRespuesta.Descripcion = "Error en el proceso de obtener las respuestas"
        objRespuesta.ResumenRespuesta = Nothing

        Dim strPaso As String = ""
        Try
            ' Thread culture is fixed to es-PE with "." decimals and yyyy/MM/dd dates, persisting
            ' on the thread after return.
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
            Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
            oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory + "ConfiguracionBD.xml"

#Region "Validar la configuracion de la empresa"
            'Validar la estructura del Archivo.
            Try
                ' Missing file and an exception while checking give the same message, without
                ' logging.
                If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then
                    objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                    Return objRespuesta
                End If
            Catch ex As Exception
                objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                Return objRespuesta
            End Try

            ' CargarClase receives the instance field whose RutaXml was set just above.
            If Not DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, strPaso) Then
                objRespuesta.Descripcion = "No se pudo establecer las configuraciones"
                Return objRespuesta
            End If

            Dim objMaestrosActivos As New LNMaestroActivo
            Dim objMaestros As New ENMaestrosActivos
            ' objMaestros is filled in this call and later read by Formatos_Empresa and the
            ' business call, so it must precede them.
            If Not objMaestrosActivos.MaestrosActivados(oSolicitud.RucEmisor, objMaestros, strPaso) Then
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "La empresa no esta completamente configurada"
                log.Error(objRespuesta.Descripcion)
                Return objRespuesta
            End If

            Dim respuestaIntegridad As String = ""
            ' On failure the text returned in respuestaIntegridad becomes the description.
            If Not LNModuloGeneral.EstaAutenticado(oSolicitud.RucEmisor, oSolicitud, strPaso, respuestaIntegridad) Then
                log.Error(strPaso)
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = respuestaIntegridad
                log.Info("Proceso terminado.")
                Return objRespuesta
            End If

            'Obtener el formato para la aplicacion
            objMaestros.Formatos = objMaestrosActivos.Formatos_Empresa(objMaestros)

            Try
                ' The sample timestamp is formatted with the company's FormatoFecha and must parse
                ' back as a date; for example, yyyy-MM-dd yields 2014-08-13 and passes.
                ' Exceptions, such as a Nothing Formatos, get the same message.
                If Not IsDate(Format(CDate("2014-08-13 16:49:00.505"), objMaestros.Formatos.FormatoFecha)) Then
                    strPaso = "El Formato de Fecha configurado para la empresa, no es valido"
                    objRespuesta.Descripcion = strPaso
                    log.Error(objRespuesta.Descripcion)
                    Return objRespuesta
                End If
            Catch ex As Exception
                strPaso = "El Formato de Fecha configurado para la empresa, no es valido"
                objRespuesta.Descripcion = strPaso
                log.Error(objRespuesta.Descripcion)
                Return objRespuesta
            End Try
            'Evaluar los parametros de la empresa 
            Dim tabEmpresa As New DataTable
            tabEmpresa = objEmpresa.Listar_xRuc(oSolicitud.RucEmisor)
            ' Only the presence of a row for the RUC matters; the table is not used later.
            If tabEmpresa.Rows.Count <= 0 Then
                objRespuesta.Descripcion = "Ruc de Empresa no encontrado."
                log.Error(objRespuesta.Descripcion)
                Return objRespuesta
            End If

#End Region
            If objRespuesta Is Nothing Then
                objRespuesta = New ENRConsultarRespuestaResumen
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "Ocurrio un error al intentar obtener las respuestas"
                log.Error(objRespuesta.Descripcion)
                Return objRespuesta
            End If
            ' A count of zero or less is rejected before the business call.
            If oSolicitud.CantidadResumen <= 0 Then
                objRespuesta.Descripcion = "El parametro CantidadComprobante debe ser mayor a 0."
                log.Error(objRespuesta.Descripcion)
                Return objRespuesta
            End If
            Dim objLogicaNegocio As New LNConsultarRespuestaResumen
            ' The business layer's object replaces the default response, CodigoResultado included.
            objRespuesta = objLogicaNegocio.ConsultarRespuestaResumen(oSolicitud, objMaestros)
            ' If the business call returns Nothing, reading Descripcion here throws, and the catch
            ' below turns that into the generic error response.
            log.Info(objRespuesta.Descripcion)
            Return objRespuesta
        Catch ex As Exception
            ' The exception text is not kept; the caller and the log see only the generic
            ' description.
            objRespuesta = New ENRConsultarRespuestaResumen
            objRespuesta.CodigoResultado = -1
            objRespuesta.Descripcion = "Error en el proceso de obtener las respuestas"
            log.Error(objRespuesta.Descripcion)
            Return objRespuesta
        End Try
    End Function


End Class
