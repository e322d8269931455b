' Returns the stored XML or response for one voucher identified by RUC, serie, numero and query
' type. Results use a Boolean Resultado rather than a numeric code. After the culture and
' configuration steps, the method sets failure defaults, rejects a null request and runs the
' masters and authentication gates. It then validates the request fields and confirms the RUC
' exists. When the masters enable TipoDocumento, it translates TipoComprobante through
' LNTipoComprobante before LNConsultarXmlComprobante runs. The translated code is written back
' into the caller's request object, so the call changes that object.
Imports DLL_LogicaNegocio
Imports DLL_EntidadNegocio
Public Class ConsultarRespuestaSunatXML
#Region "Declaracion de Variables"
    Private oADComprobante As New DLL_AccesoDatos.ADComprobante
    Public oENxmlFACT As New DLL_AccesoDatos.ENxmlFACT
    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(ConsultarRespuestaSunatXML))

#End Region

    ''' <summary>
    ''' Descripcion: Consultar el XML de un comprobante
    ''' </summary>
    ''' <param name="oSolicitud"></param>
    ''' <returns></returns>
    Public Function ConsultarXMLComprobante(ByVal oSolicitud As ConsultarXML.ENSConsultarXMLComprobante) As ENRConsultarXMLComprobante
        Dim strNomOperacion As String = "ConsultarXMLComprobante"
        Dim objEmpresa As New DLL_AccesoDatos.ADEmpresa
        Dim objRespuesta As New ENRConsultarXMLComprobante
        Dim strPaso As String = ""
        Try
            ' The es-PE culture with "." decimals and yyyy/MM/dd dates is set on the calling
            ' thread and persists after return.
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
                ' These configuration failures return before the defaults below are assigned, so
                ' Resultado keeps whatever a new response object holds.
                If Not System.IO.File.Exists(oENxmlFACT.RutaXml) Then
                    objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                    Return objRespuesta
                End If
            Catch ex As Exception
                objRespuesta.Descripcion = "No se encuentra el archivo de configuración"
                Return objRespuesta
            End Try

            If Not DLL_AccesoDatos.ADComprobante.CargarClase(oENxmlFACT, strPaso) Then
                objRespuesta.Descripcion = "No se pudo establecer las configuraciones"
                Return objRespuesta
            End If

            ' From here on every failure keeps Resultado False unless a later step replaces the
            ' whole object.
            With objRespuesta
                .Resultado = False
                .Descripcion = "Error en el proceso de obtener las respuestas de SUNAT"
            End With

            ' This check must stay before MaestrosActivados, which reads oSolicitud.Ruc.
            If oSolicitud Is Nothing Then
                With objRespuesta
                    .Resultado = False
                    .Descripcion = "No se ha mandado datos en la solicitud"
                End With
                Return objRespuesta
            End If
            Dim objMaestrosActivos As New LNMaestroActivo
            Dim objMaestros As New ENMaestrosActivos
            strPaso = "(E002) "
            ' The RUC is passed here and to EstaAutenticado before the empty-RUC check further
            ' down.
            If Not objMaestrosActivos.MaestrosActivados(oSolicitud.Ruc, objMaestros, strPaso) Then
                objRespuesta.Resultado = False
                objRespuesta.Descripcion = "La empresa no esta completamente configurada en maestro activos"
                log.Error(strPaso & ", " & objRespuesta.Descripcion)
                Return objRespuesta
            End If

            Dim respuestaIntegridad As String = ""
            ' Resultado is not set on this branch; it keeps the False assigned above, and the
            ' description comes from respuestaIntegridad.
            If Not LNModuloGeneral.EstaAutenticado(oSolicitud.Ruc, oSolicitud, strPaso, respuestaIntegridad) Then
                log.Error(strPaso)
                objRespuesta.Descripcion = respuestaIntegridad
                log.Info("Proceso terminado.")
                Return objRespuesta
            End If

            Dim strMensaje As String = ""
            ' Each failing check overwrites strMensaje, so only the last one is reported. For
            ' example, an empty Serie with TipoConsulta "ABC" returns "El valor del tipo de
            ' consulta es invalido".
            With oSolicitud
                If .Ruc Is Nothing OrElse .Ruc.Trim.Length = 0 Then strMensaje = "Se debe ingresar el Ruc de la empresa"
                If .Serie Is Nothing OrElse .Serie.Trim.Length = 0 Then strMensaje = "Se debe ingresar la serie del comprobante"
                If .Numero = Nothing OrElse .Numero = 0 Then strMensaje = "Se debe ingresar el numero del comprobante"
                If .TipoConsulta Is Nothing OrElse .TipoConsulta.Trim.Length = 0 Then strMensaje = "Se debe ingresar el Tipo de consulta de la empresa"
                If .TipoConsulta IsNot Nothing AndAlso .TipoConsulta.Trim.Length > 0 Then
                    ' ToUpper makes the comparison case-insensitive, so "rce" passes; any value
                    ' other than these two is rejected.
                    Select Case .TipoConsulta.ToUpper
                        Case "RCE", "XCE"
                        Case Else
                            strMensaje = "El valor del tipo de consulta es invalido"
                    End Select
                End If
            End With
            If strMensaje.Length > 0 Then
                With objRespuesta
                    .Resultado = False
                    .Descripcion = strMensaje
                End With
                Return objRespuesta
            End If
            'Evaluar los parametros de la empresa 
            Dim tabEmpresa As New DataTable
            strPaso = "(E001) "
            tabEmpresa = objEmpresa.Listar_xRuc(oSolicitud.Ruc)
            If tabEmpresa.Rows.Count <= 0 Then
                objRespuesta.Descripcion = "Ruc de Empresa no encontrado"
                log.Error(objRespuesta.Descripcion)
                Return objRespuesta
            End If
            'Validado Tipo de Comprobante
            Dim strCodTipoComprobante As String = ""
            Dim strDescripcionError As String = ""
            ' Translation runs only when the company's masters enable TipoDocumento; otherwise the
            ' caller's code goes to the business layer unchanged.
            If objMaestros.TipoDocumento = True Then
                Try
                    ' The caller's code is kept so the error text can show it after
                    ' oSolicitud.TipoComprobante is overwritten with the translated value.
                    strCodTipoComprobante = oSolicitud.TipoComprobante
                    Dim objTipoComprobante As New LNTipoComprobante
                    oSolicitud.TipoComprobante = objTipoComprobante.ListarCodxEq(oSolicitud.Ruc, oSolicitud.TipoComprobante)
                    ' If ListarCodxEq returns Nothing, ToString throws and the catch reports the
                    ' same not-registered message as an empty result.
                    If oSolicitud.TipoComprobante.ToString = String.Empty Then
                        strDescripcionError = "Error:  El valor del tipo de comprobante " + strCodTipoComprobante.ToString() + " no se encuentra registrado."
                        With objRespuesta
                            .Resultado = False
                            .Descripcion = strDescripcionError
                        End With
                        Return objRespuesta
                    End If
                Catch ex As Exception
                    strDescripcionError = "Error:  El valor del tipo de comprobante " + strCodTipoComprobante.ToString() + " no se encuentra registrado."
                    With objRespuesta
                        .Resultado = False
                        .Descripcion = strDescripcionError
                    End With
                    Return objRespuesta
                End Try
            End If

#End Region

            Dim objLogicaNegocio As New LNConsultarXmlComprobante
            ' RutaProcesaOk is read from oENxmlFACT, which was handed to CargarClase; this class
            ' itself sets only RutaXml.
            objRespuesta = objLogicaNegocio.ConsultarXmlComprobante(oSolicitud, oENxmlFACT.RutaProcesaOk)
            Return objRespuesta
        Catch ex As Exception
            ' Unlike the early failures, this description appends the exception message, and it is
            ' logged.
            objRespuesta = New ENRConsultarXMLComprobante
            With objRespuesta
                .Resultado = False
                .Descripcion = "Error en el proceso de obtener las respuestas ConsultarXmlComprobante :" & ex.Message.ToString
            End With
            log.Error(objRespuesta.Descripcion)
            Return objRespuesta
        End Try
    End Function

End Class
