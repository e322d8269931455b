' Queries the stored responses for an issuer's vouchers. It runs the same culture, configuration,
' masters and authentication gates as the summary handlers. It then checks that the company's date
' format yields parseable text, that the RUC exists and that CantidadComprobante is positive
' before LNConsultarRespuestaComprobante runs with the request and the loaded masters. strPaso
' advances through tags E002 to E009, so each error log shows the failing step. Formatos_Empresa
' must run before the date check, which reads objMaestros.Formatos.
Imports DLL_LogicaNegocio
Imports DLL_EntidadNegocio
Imports DLL_EntidadNegocio.ConsultarRespuestaComprobante
Public Class ConsultarRespuestaComprobante
#Region "Declaracion de Variables"
    Private oADComprobante As New DLL_AccesoDatos.ADComprobante
    Public oENxmlFACT As New DLL_AccesoDatos.ENxmlFACT
    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(ConsultarRespuestaComprobante))
#End Region

    ''' <summary>
    ''' Descripcion: Consular las respuestas de los comprobantes
    ''' </summary>
    ''' <param name="oSolicitud"></param>
    ''' <returns></returns>
    Public Function ConsultarRespuestaComprobante(ByVal oSolicitud As ENSConsultarRespuestaComprobante) As ENRConsultarRespuestaComprobante
        Dim strNomOperacion As String = "ConsultarRespuestaComprobante"
        Dim objEmpresa As New DLL_AccesoDatos.ADEmpresa
        Dim objRespuesta As New ENRConsultarRespuestaComprobante
        ' These defaults double as the failure response; the early returns below overwrite only
        ' Descripcion, so CodigoResultado stays -1 and ComprobanteRespuesta stays Nothing.
        objRespuesta.CodigoResultado = -1
        objRespuesta.Descripcion = "Error en el proceso de obtener las respuestas"
        objRespuesta.ComprobanteRespuesta = Nothing
        Dim strPaso As String = ""
        Try
            ' Sets the culture on the calling thread, where it persists after return: "." decimal,
            ' "," group, yyyy/MM/dd short date, which the IsDate check below parses under.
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
                ' A missing file and an exception while checking both return the same message
                ' without logging.
                If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then
                    objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                    Return objRespuesta
                End If
            Catch ex As Exception
                objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                Return objRespuesta
            End Try

            ' Failure to load the configuration has its own message, distinct from the
            ' missing-file case.
            If Not DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, strPaso) Then
                objRespuesta.Descripcion = "No se pudo establecer las configuraciones"
                Return objRespuesta
            End If

            Dim objMaestrosActivos As New LNMaestroActivo
            Dim objMaestros As New ENMaestrosActivos
            strPaso = "(E002) "
            If Not objMaestrosActivos.MaestrosActivados(oSolicitud.RucEmisor, objMaestros, strPaso) Then
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "La empresa no esta completamente configurada"
                log.Error(strPaso & objRespuesta.Descripcion)
                Return objRespuesta
            End If

            Dim respuestaIntegridad As String = ""
            If Not LNModuloGeneral.EstaAutenticado(oSolicitud.RucEmisor, oSolicitud, strPaso, respuestaIntegridad) Then
                log.Error(strPaso)
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = respuestaIntegridad
                log.Info("Proceso terminado.")
                Return objRespuesta
            End If
            strPaso = "(E003) "
            ' Formatos is derived from the masters loaded by MaestrosActivados; if they are
            ' incomplete, the date check below fails or throws.
            objMaestros.Formatos = objMaestrosActivos.Formatos_Empresa(objMaestros)

            Try
                strPaso = "(E004) "
                ' Formats a fixed sample timestamp with the company's FormatoFecha and asks IsDate
                ' whether the text parses back; for example, yyyy-MM-dd gives 2014-08-13, which
                ' passes. An exception, such as from a Nothing Formatos, lands in the catch with
                ' the same message.
                If Not IsDate(Format(CDate("2014-08-13 16:49:00.505"), objMaestros.Formatos.FormatoFecha)) Then
                    objRespuesta.Descripcion = "El Formato de Fecha configurado para la empresa, no es valido"
                    log.Error(strPaso & objRespuesta.Descripcion)
                    Return objRespuesta
                End If
            Catch ex As Exception
                objRespuesta.Descripcion = "El Formato de Fecha configurado para la empresa, no es valido"
                log.Error(strPaso & objRespuesta.Descripcion)
                Return objRespuesta
            End Try
            'Evaluar los parametros de la empresa 
            Dim tabEmpresa As New DataTable
            strPaso = "(E005) "
            tabEmpresa = objEmpresa.Listar_xRuc(oSolicitud.RucEmisor)
            strPaso = "(E006) "
            If tabEmpresa.Rows.Count <= 0 Then
                objRespuesta.Descripcion = "Ruc de Empresa no encontrado"
                log.Error(strPaso & objRespuesta.Descripcion)
                Return objRespuesta
            End If

            strPaso = "(E007) "
            ' A count of zero or less is rejected before any query, so the business layer only
            ' receives positive counts.
            If oSolicitud.CantidadComprobante <= 0 Then
                objRespuesta.Descripcion = "El parametro CantidadComprobante debe ser mayor a 0"
                log.Error(strPaso & objRespuesta.Descripcion)
                Return objRespuesta
            End If

#End Region
            strPaso = "(E008) "
            Dim objLogicaNegocio As New LNConsultarRespuestaComprobante
            ' The business layer's object replaces the default response entirely, CodigoResultado
            ' included.
            objRespuesta = objLogicaNegocio.ConsultaRespuestaComprobante(oSolicitud, objMaestros)
            strPaso = "(E009) "
            ' A Nothing result is logged as an error; otherwise the returned Descripcion is logged
            ' as info with the E009 tag.
            If objRespuesta Is Nothing Then
                objRespuesta = New ENRConsultarRespuestaComprobante
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "Ocurrio un error al intentar obtener las respuestas"
                log.Error(strPaso & objRespuesta.Descripcion)
            Else : log.Info(strPaso & objRespuesta.Descripcion)
            End If
            Return objRespuesta
        Catch ex As Exception
            ' The exception text is dropped: only the generic description and the last step tag
            ' reach the log.
            objRespuesta = New ENRConsultarRespuestaComprobante
            objRespuesta.CodigoResultado = -1
            objRespuesta.Descripcion = "Error en el proceso de obtener las respuestas"
            log.Error(strPaso & objRespuesta.Descripcion)
            Return objRespuesta
        End Try
    End Function
End Class
