' Confirms the response to a summary for an issuing company. It first fixes the thread culture,
' then checks that the database configuration file exists and loads it. It then runs a fixed chain
' of gates: active masters, authentication and a company lookup by RUC. Only then does
' LNConfirmarRespuestaResumen handle the request. Any failing gate returns at once with
' CodigoResultado -1 and a Spanish description, and objMaestros from the masters gate is what the
' business call receives, so the gates must keep this order.
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports DLL_EntidadNegocio.ConfirmarRespuestaResumen
Imports DLL_LogicaNegocio
Imports System.Net.Mail
Imports System.IO
Imports System.Xml
Public Class ConfirmarRespuestaResumen

#Region "Declaracion de Variables"
    Private oADComprobante As New ADComprobante
    ''' <summary>
    ''' Public and held per instance; each call overwrites RutaXml and hands this same object to
    ''' CargarClase, so calls on one instance share it.
    ''' </summary>
    Public oENxmlFACT As New ENxmlFACT
    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(ConfirmarRespuestaResumen))
    ''' <descripcion>Proceso de confirmacion de respuesta de resumen</descripcion>
    '''<fecha_creacion>2015-05</fecha_creacion>
    '''<fecha_modificacion>2015-07-30</fecha_modificacion>
#End Region
    Public Function ConfirmarRespuestaResumen(ByVal oSolicitud As ENSConfirmarRespuestaResumen) As ENRConfirmarRespuestaResumen
        Dim strNomOperacion As String = "ConfirmarRespuestaResumen"
        Dim objEmpresa As New ADEmpresa
        Dim objRespuesta As New ENRConfirmarRespuestaResumen
        ' These starting values are the failure defaults; the early returns below rely on
        ' CodigoResultado already being -1.
        objRespuesta.CodigoResultado = -1
        objRespuesta.Descripcion = ""
        objRespuesta.DetalleRespuestaError = Nothing

        Dim strPaso As String = ""
        Try
            ' The culture is changed on the calling thread and stays changed after return, so
            ' later formatting there uses "." for decimals, "," for groups and yyyy/MM/dd as short
            ' date.
            Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
            Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
            Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
            oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory + "ConfiguracionBD.xml"
            'Validar la estructura del Archivo.
            Try
                ' A missing file and an exception while checking give the same response, so
                ' callers cannot tell them apart.
                If Not File.Exists(oENxmlFACT.RutaXml) Then
                    objRespuesta.CodigoResultado = -1
                    objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                    Return objRespuesta
                End If
            Catch ex As Exception
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                objRespuesta.DetalleRespuestaError = Nothing
                Return objRespuesta
            End Try


            ' CargarClase is called through the type with the instance field; failure here reuses
            ' the missing-file message.
            If Not ADComprobante.CargarClase(oENxmlFACT, strPaso) Then
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                objRespuesta.DetalleRespuestaError = Nothing
                Return objRespuesta
            End If

            Dim objMaestrosActivos As New LNMaestroActivo
            Dim objMaestros As New ENMaestrosActivos
            strPaso = "(E002) "
            ' objMaestros is created just above and handed unchanged to the business call, so this
            ' gate must come first.
            If Not objMaestrosActivos.MaestrosActivados(oSolicitud.RucEmisor, objMaestros, strPaso) Then
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "La empresa no esta completamente configurada"
                log.Error(strPaso & objRespuesta.Descripcion)
                Return objRespuesta
            End If

            Dim respuestaIntegridad As String = ""
            ' On failure the text returned in respuestaIntegridad becomes the response
            ' description.
            If Not LNModuloGeneral.EstaAutenticado(oSolicitud.RucEmisor, oSolicitud, strPaso, respuestaIntegridad) Then
                log.Error(strPaso)
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = respuestaIntegridad
                log.Info("Proceso terminado.")
                Return objRespuesta
            End If

            'Evaluar los parametros de la empresa 
            Dim tabEmpresa As New DataTable
            strPaso = "(E003) "
            tabEmpresa = objEmpresa.Listar_xRuc(oSolicitud.RucEmisor)
            ' Only the presence of a row for the RUC is checked; the table is not read afterwards.
            If tabEmpresa.Rows.Count <= 0 Then
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "Error: Ruc de Empresa no encontrado."
                log.Error(strPaso & objRespuesta.Descripcion)
                Return objRespuesta
            End If

            Dim objLogicaNegocio As New LNConfirmarRespuestaResumen
            ' No path reaching this line changes CodigoResultado from the -1 set at the start, so
            ' the business call always runs here.
            If objRespuesta.CodigoResultado = -1 Then
                objRespuesta = objLogicaNegocio.ConfirmarRespuestaResumen(objMaestros, oSolicitud)
            End If
            If objRespuesta Is Nothing Then
                objRespuesta = New ENRConfirmarRespuestaResumen
                objRespuesta.CodigoResultado = -1
                objRespuesta.Descripcion = "El Metodo ConfirmarRespuestaResumen retorno Nothing"
                log.Info(objRespuesta.Descripcion)
            End If
            Return objRespuesta
        Catch ex As Exception
            ' An exception discards any partial response and returns CodigoResultado 0 with the
            ' exception message, logged after the last step tag.
            objRespuesta = New ENRConfirmarRespuestaResumen
            objRespuesta.CodigoResultado = 0
            objRespuesta.Descripcion = ex.Message.ToString
            log.Error(strPaso & objRespuesta.Descripcion)
            Return objRespuesta
        End Try
    End Function

End Class
