Imports System.IO
Imports System.Globalization
Imports DLL_AccesoDatos
Imports DLL_EntidadNegocio
Imports DLL_LogicaNegocio

Partial Public Class LPMetodos

#Region "Recepcionar Respuestas"

    ''' <summary>
    ''' Answers of the company's daily summaries for FechaPeticion, each with its reasons
    ''' (DetalleRespuesta). Configuration, company and authentication failures return Nothing with
    ''' the reason in MsgError; on success MsgError is "" (or "Sin Respuestas" with an empty list).
    ''' </summary>
    Public Function RecepcionarRespuestaResumen(ByVal oENPeticionRespuestaResumen As ENPeticionRespuestaResumen, ByRef MsgError As String) As List(Of ENRespuestaResumen)
        ' The thread culture becomes es-PE with yyyy/MM/dd short dates, "." as decimal separator
        ' and "," for grouping, so the CDate, Format and CInt calls below parse and print the same
        ' way on any server; the setting stays on the calling thread after the method returns.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        ' The configuration path is built from the application base directory and stored in the
        ' shared oENxmlFACT, which is then handed to CargarClase.
        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        'Validacion de archivos de configuracion
        Try
            ' A missing file and an exception while checking for it both return Nothing with the
            ' same message, so a caller cannot tell the two apart.
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                MsgError = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return Nothing
            End If
        Catch ex As Exception
            MsgError = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return Nothing
        End Try

        ' On failure CargarClase leaves its own text in MsgError, and that text is returned
        ' unchanged; nothing is logged, because the first log call comes after this step.
        If ADComprobante.CargarClase(Me.oENxmlFACT, MsgError) = False Then
            Return Nothing
        End If

        ' CapturarParametros has one slot per request type; the summary request goes in the fourth
        ' slot and every other slot gets Nothing.
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, oENPeticionRespuestaResumen, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        ' RucEmpresa stays "" when the request carries none, and that empty value is what
        ' MaestrosActivados and EstaAutenticado receive.
        Dim RucEmpresa As String = ""
        Dim oListaRespuesta As New List(Of ENRespuestaResumen)

        Try
            If oENPeticionRespuestaResumen.RucEmpresa IsNot Nothing Then
                RucEmpresa = oENPeticionRespuestaResumen.RucEmpresa.ToString()
            End If

            Dim oLNMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos
            ' MaestrosActivados fills oENMaestrosActivos for the company, and the later steps read
            ' it; its failure text comes back in MsgError and gets the prefix "Error ".
            If oLNMaestroActivo.MaestrosActivados(RucEmpresa, oENMaestrosActivos, MsgError) = False Then
                MsgError = "Error " & MsgError
                log.Error(MsgError)
                log.Info("Proceso terminado.")
                Return Nothing
            End If

            Dim strAutorizacion As String = ""
            ' On failure the authentication message in MsgError is logged first, and then MsgError
            ' is replaced by strAutorizacion, so the caller gets the authorization text rather
            ' than the logged one.
            If LNModuloGeneral.EstaAutenticado(RucEmpresa, _
                                               oENPeticionRespuestaResumen, _
                                               MsgError, _
                                               strAutorizacion) = False Then
                log.Error(MsgError)
                log.Info("Proceso terminado.")
                MsgError = strAutorizacion
                Return Nothing
            End If

            ' The dates go back in the company's format, as in ConsultarRespuestaResumen.
            oENMaestrosActivos.Formatos = oLNMaestroActivo.Formatos_Empresa(oENMaestrosActivos)

            ' A Nothing table is reported as a database error, while an empty table goes through
            ' the loop and ends as "Sin Respuestas".
            Dim dtResumenes As DataTable = oADRespuesta.ListaRespuestasResumen(oENPeticionRespuestaResumen, oENMaestrosActivos)
            If dtResumenes Is Nothing Then
                MsgError = "Error en la Base de Datos"
                log.Error(MsgError)
                log.Info("Proceso terminado.")
                Return Nothing
            End If

            For i As Integer = 0 To dtResumenes.Rows.Count - 1
                Dim oENRespuestaResumen As New ENRespuestaResumen
                With oENRespuestaResumen
                    .NombreResumen = dtResumenes.Rows(i)("Nombre").ToString
                    ' Each date is formatted with the company's FormatoFecha and parsed back with
                    ' the same pattern, which drops any part the pattern leaves out; with a
                    ' pattern that has no hours, any time of day comes back as midnight. A null
                    ' column makes CDate throw, which sends the whole call to the Catch.
                    .FechaEmisionResumen = Date.ParseExact(Format(CDate(dtResumenes.Rows(i)("FechaEmision")), oENMaestrosActivos.Formatos.FormatoFecha), oENMaestrosActivos.Formatos.FormatoFecha, System.Globalization.CultureInfo.CurrentCulture)
                    .FechaRespuesta = Date.ParseExact(Format(CDate(dtResumenes.Rows(i)("FechaRespuesta")), oENMaestrosActivos.Formatos.FormatoFecha), oENMaestrosActivos.Formatos.FormatoFecha, System.Globalization.CultureInfo.CurrentCulture)
                    ' CInt runs over the column's text, so an empty or non-numeric value throws
                    ' and fails the whole request, not only this row.
                    .IdResumenCliente = CInt(dtResumenes.Rows(i)("IdComprobanteCliente").ToString)
                    .TipoResumen = dtResumenes.Rows(i)("TipoResumen").ToString
                    .CodigoRespuesta = CInt(dtResumenes.Rows(i)("Respuesta").ToString)
                    .DescripcionRespuesta = dtResumenes.Rows(i)("DescripcionRespuesta").ToString
                    ' The reasons of each summary come from its tracking row.
                    .DetalleRespuesta = New List(Of String)
                    ' One extra query runs per summary, keyed by that summary's IdSeguimiento, and
                    ' the reasons are added in the order the table returns them.
                    Dim dtMotivos As DataTable = oADRespuesta.ListaMotivosResumen(CInt(dtResumenes.Rows(i)("IdSeguimiento")))
                    For j As Integer = 0 To dtMotivos.Rows.Count - 1
                        .DetalleRespuesta.Add(dtMotivos.Rows(j)("Descripcion").ToString)
                    Next
                End With
                oListaRespuesta.Add(oENRespuestaResumen)
            Next

            ' "Sin Respuestas" comes with an empty list that is not Nothing, so a caller must test
            ' the list for Nothing, not the message, to detect a failure.
            If oListaRespuesta.Count = 0 Then
                MsgError = "Sin Respuestas"
            Else
                MsgError = ""
            End If
            log.Info("Proceso terminado.")
            Return oListaRespuesta

        Catch ex As Exception
            ' An exception at any point in the loop discards the summaries already built, and the
            ' caller gets only Nothing and this fixed text.
            MsgError = "Error al obtener las respuestas de los resumenes"
            log.Error(MsgError, ex)
            log.Info("Proceso terminado.")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Answers of the company's documents for FechaPeticion, each with its error list. Failures
    ''' return Nothing with the reason in Cadena; on success Cadena is "" (or "Sin Respuestas" with
    ''' an empty list).
    ''' </summary>
    Public Function RecepcionarRespuestas(ByVal oENPeticionRpta As ENPeticionRpta, ByRef Cadena As String) As List(Of DLL_EntidadNegocio.ENRespuesta)
        ' The same culture setup as the summary method; the CInt and CDate conversions of the
        ' answer fields below depend on it.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        'Validacion de archivos de configuracion
        Try
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return Nothing
            End If
        Catch ex As Exception
            Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return Nothing
        End Try

        ' A failure here returns Nothing with CargarClase's own message in Cadena, and nothing is
        ' logged.
        If ADComprobante.CargarClase(Me.oENxmlFACT, Cadena) = False Then
            Return Nothing
        End If

        ' ENPeticionRpta goes in the fifth slot of CapturarParametros, the same slot
        ' ConsultarComprobantesExternos uses for this request type.
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, oENPeticionRpta, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        Dim RucEmpresa As String = ""
        ' oLPMensajes is used only for the notification mail sent after authentication.
        Dim oLPMensajes As New LPMensajes
        Dim oListaRespuesta As New List(Of DLL_EntidadNegocio.ENRespuesta)

        Try
            If oENPeticionRpta.RucEmpresa IsNot Nothing Then
                RucEmpresa = oENPeticionRpta.RucEmpresa.ToString()
            End If

            Dim oLNMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos
            ' The master data must load before authentication, and a failure here stops the call
            ' before any mail is sent.
            If oLNMaestroActivo.MaestrosActivados(RucEmpresa, oENMaestrosActivos, Cadena) = False Then
                Cadena = "Error " & Cadena
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Return Nothing
            End If

            Dim strAutorizacion As String = ""
            If LNModuloGeneral.EstaAutenticado(RucEmpresa, _
                                               oENPeticionRpta, _
                                               Cadena, _
                                               strAutorizacion) = False Then
                ' The authentication message is logged, but the caller receives strAutorizacion in
                ' Cadena.
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Cadena = strAutorizacion
                Return Nothing
            End If

            ' The mail result is logged and never stops the query.
            If oLPMensajes.MailRecepcionarRespuestas(oENPeticionRpta) = True Then
                log.Info("Correo enviado")
            Else
                log.Info("Correo no enviado")
            End If

            ' Formatos_Empresa is not called in this method, so Listar receives oENMaestrosActivos
            ' with only what MaestrosActivados filled in.
            Dim lstRespuesta As List(Of ADRespuestaLista) = oADRespuesta.Listar(oENPeticionRpta, oENMaestrosActivos)
            If lstRespuesta Is Nothing Then
                Cadena = "Error en la Base de Datos"
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Return Nothing
            End If

            For Each oADRespuestaLista As ADRespuestaLista In lstRespuesta
                Dim oENRespuesta As New DLL_EntidadNegocio.ENRespuesta
                With oENRespuesta
                    .TipoComprobante = oADRespuestaLista.Tipo
                    .Serie = oADRespuestaLista.Serie
                    .Numero = oADRespuestaLista.Numero
                    ' IdDocumentoCliente and Respuesta go through CInt, and FechaRespuesta through
                    ' CDate, under the culture set above; a value that does not convert ends in
                    ' the Catch with "Error al obtener las respuestas".
                    .IdDocumentoCliente = CInt(oADRespuestaLista.IdDocumentoCliente)
                    .Respuesta = CInt(oADRespuestaLista.Respuesta)
                    .DescripcionRespuesta = oADRespuestaLista.DescripcionRespuesta
                    .FechaRespuesta = CDate(oADRespuestaLista.FechaRespuesta)
                    ' The errors of each answer come from its tracking row.
                    .ListaError = oADRespuesta.ListaErrores(CInt(oADRespuestaLista.IdSeguimiento))
                End With
                oListaRespuesta.Add(oENRespuesta)
            Next

            ' An empty list with "Sin Respuestas" still counts as success; only Nothing marks a
            ' failure.
            If oListaRespuesta.Count = 0 Then
                Cadena = "Sin Respuestas"
            Else
                Cadena = ""
            End If
            log.Info("Proceso terminado.")
            Return oListaRespuesta

        Catch ex As Exception
            ' The answers collected before the exception are dropped, and the exception goes only
            ' to the log.
            Cadena = "Error al obtener las respuestas"
            log.Error(Cadena, ex)
            log.Info("Proceso terminado.")
            Return Nothing
        End Try
    End Function

#End Region

#Region "Consultar Comprobantes Externos"

    ''' <summary>
    ''' Documents received from suppliers for the company from FechaPeticion. Respuesta is 0 with
    ''' the list, 1 with an empty list when there are none, and 2 on any failure; Descripcion and
    ''' cadena carry the same text.
    ''' </summary>
    Public Function ConsultarComprobantesExternos(ByVal oENPeticionRpta As ENPeticionRpta, ByRef cadena As String) As ENRespuestaExternos
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        ' The result object exists before any check, so every path returns an object rather than
        ' Nothing, and callers judge the outcome by Respuesta.
        Dim oENRespuestaExternos As New ENRespuestaExternos
        ' The default of 2 makes every early return below report a failure.
        oENRespuestaExternos.Respuesta = 2

        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        'Validacion de archivos de configuracion
        Try
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                oENRespuestaExternos.Descripcion = cadena
                Return oENRespuestaExternos
            End If
        Catch ex As Exception
            cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            oENRespuestaExternos.Descripcion = cadena
            Return oENRespuestaExternos
        End Try

        ' CargarClase's own message is overwritten here with a fixed text, while the other methods
        ' in this class pass it through unchanged.
        If ADComprobante.CargarClase(Me.oENxmlFACT, cadena) = False Then
            cadena = "El archivo de configuración se encuentra con datos erroneos"
            oENRespuestaExternos.Descripcion = cadena
            Return oENRespuestaExternos
        End If

        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, oENPeticionRpta, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        Dim RucEmpresa As String = ""
        Dim oLPMensajes As New LPMensajes

        Try
            If oENPeticionRpta.RucEmpresa IsNot Nothing Then
                RucEmpresa = oENPeticionRpta.RucEmpresa.ToString()
            End If

            Dim oLNMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos
            If oLNMaestroActivo.MaestrosActivados(RucEmpresa, oENMaestrosActivos, cadena) = False Then
                cadena = "Error " & cadena
                log.Error(cadena)
                oENRespuestaExternos.Descripcion = cadena
                log.Info("Proceso terminado.")
                Return oENRespuestaExternos
            End If

            Dim strAutorizacion As String = ""
            If LNModuloGeneral.EstaAutenticado(RucEmpresa, _
                                               oENPeticionRpta, _
                                               cadena, _
                                               strAutorizacion) = False Then
                ' The authentication message is only logged; cadena and Descripcion both receive
                ' strAutorizacion.
                log.Error(cadena)
                cadena = strAutorizacion
                oENRespuestaExternos.Descripcion = cadena
                log.Info("Proceso terminado.")
                Return oENRespuestaExternos
            End If

            ' The mail result is logged and never stops the query.
            If oLPMensajes.MailConsultarComprobantesExternos(oENPeticionRpta) = True Then
                log.Info("Correo enviado")
            Else
                log.Info("Correo no enviado")
            End If

            Dim oLNComprobante As New LNComprobante
            ' ListarComprobantesProveedor receives only the request, so the company masters loaded
            ' above are not passed to this query.
            Dim dtExternos As DataTable = oLNComprobante.ListarComprobantesProveedor(oENPeticionRpta)

            oENRespuestaExternos.ListaComprobantesExternos = New List(Of ENComprobanteExternos)
            ' Each column is read with ToString, so a DBNull field becomes "" instead of throwing.
            For i As Integer = 0 To dtExternos.Rows.Count - 1
                Dim oENComprobanteExternos As New ENComprobanteExternos
                oENComprobanteExternos.Ruc = dtExternos.Rows(i)("Ruc").ToString()
                oENComprobanteExternos.TipoComprobante = dtExternos.Rows(i)("TipoComprobante").ToString()
                oENComprobanteExternos.Serie = dtExternos.Rows(i)("Serie").ToString()
                oENComprobanteExternos.Numero = dtExternos.Rows(i)("Numero").ToString()
                oENRespuestaExternos.ListaComprobantesExternos.Add(oENComprobanteExternos)
            Next

            ' Respuesta 1 (none found) and 0 (some found) are both successful outcomes; only 2
            ' marks a failure, and cadena always ends equal to Descripcion.
            If oENRespuestaExternos.ListaComprobantesExternos.Count = 0 Then
                oENRespuestaExternos.Respuesta = 1
                cadena = "Sin Registros disponibles"
            Else
                oENRespuestaExternos.Respuesta = 0
                cadena = "Registros Disponibles"
            End If
            oENRespuestaExternos.Descripcion = cadena
            log.Info("Proceso terminado.")
            Return oENRespuestaExternos

        Catch ex As Exception
            cadena = "Error no controlado"
            log.Error(cadena, ex)
            log.Info("Proceso terminado.")
            ' A fresh object replaces the partial one, so items added before the exception are not
            ' returned and ListaComprobantesExternos stays unset.
            oENRespuestaExternos = New ENRespuestaExternos
            oENRespuestaExternos.Respuesta = 2
            oENRespuestaExternos.Descripcion = cadena
            Return oENRespuestaExternos
        End Try
    End Function

#End Region

#Region "Consultar Estado del Comprobante"

    ''' <summary>
    ''' States (granted, read, rejected) of the company's documents, dates in the company's format.
    ''' Respuesta is -1 when the request fails before the query; otherwise the business layer sets
    ''' it (the number of states, 0 "Sin Respuestas", 2 database error).
    ''' </summary>
    Public Function ConsultarEstadoComprobante(ByVal oENPeticionEstadoComprobante As ENPeticionEstadoComprobante) As ENRespuestaEstadoComprobante
        Dim RucEmpresa As String = ""
        Dim oLPMensajes As New LPMensajes
        Dim oENRespuestaEstadoComprobante As New ENRespuestaEstadoComprobante
        ' A value of -1 marks failures that happen before the business layer runs, which keeps
        ' them apart from the codes ListarEstadoComprobante sets.
        oENRespuestaEstadoComprobante.Respuesta = -1
        ' strMensaje collects the texts from CargarClase, MaestrosActivados and EstaAutenticado;
        ' this method has no ByRef output, so only Descripcion reaches the caller.
        Dim strMensaje As String = ""

        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        oENxmlFACT.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
        'Validacion de archivos de configuracion
        Try
            If File.Exists(oENxmlFACT.RutaXml) = False Then
                ' Unlike the other methods in this class, this message leaves out the file path.
                oENRespuestaEstadoComprobante.Descripcion = "No se encuentra el archivo de configuración"
                Return oENRespuestaEstadoComprobante
            End If
        Catch ex As Exception
            oENRespuestaEstadoComprobante.Descripcion = "No se encuentra el archivo de configuración"
            Return oENRespuestaEstadoComprobante
        End Try
        If DLL_AccesoDatos.ADComprobante.CargarClase(Me.oENxmlFACT, strMensaje) = False Then
            oENRespuestaEstadoComprobante.Descripcion = strMensaje
            Return oENRespuestaEstadoComprobante
        End If

        ' This read and the log call after it run outside the Try, so an exception here propagates
        ' to the caller instead of turning into a Respuesta of -1.
        If oENPeticionEstadoComprobante.RucEmpresa IsNot Nothing Then
            RucEmpresa = oENPeticionEstadoComprobante.RucEmpresa.ToString()
        End If
        ' The estado request goes in the sixth slot of CapturarParametros.
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, oENPeticionEstadoComprobante, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))
        Try
            Dim oLNMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos
            If oLNMaestroActivo.MaestrosActivados(RucEmpresa, oENMaestrosActivos, strMensaje) = False Then
                strMensaje = "Error " & strMensaje
                log.Error(strMensaje)
                oENRespuestaEstadoComprobante.Descripcion = strMensaje
                log.Info("Proceso terminado.")
                Return oENRespuestaEstadoComprobante
            End If

            Dim strAutorizacion As String = ""
            If LNModuloGeneral.EstaAutenticado(RucEmpresa, _
                                               oENPeticionEstadoComprobante, _
                                               strMensaje, _
                                               strAutorizacion) = False Then
                log.Error(strMensaje)
                ' Descripcion receives strAutorizacion, while strMensaje, which holds the
                ' authentication message, goes only to the log.
                oENRespuestaEstadoComprobante.Descripcion = strAutorizacion
                log.Info("Proceso terminado.")
                Return oENRespuestaEstadoComprobante
            End If

            ' The mail result is logged and never stops the query.
            If oLPMensajes.MailConsultarEstadoComprobante(oENPeticionEstadoComprobante) = True Then
                log.Info("Correo enviado")
            Else
                log.Info("Correo no enviado")
            End If

            ' ListarEstadoComprobante writes every date with the company's FormatoFecha.
            oENMaestrosActivos.Formatos = oLNMaestroActivo.Formatos_Empresa(oENMaestrosActivos)

            Dim oLnConsultaEstadoComprobante As New DLL_LogicaNegocio.LnConsultaEstadoComprobante
            ' The business layer's result replaces the local object entirely, so its own Respuesta
            ' and Descripcion are returned and the -1 default no longer applies.
            oENRespuestaEstadoComprobante = oLnConsultaEstadoComprobante.ListarEstadoComprobante(oENMaestrosActivos, oENPeticionEstadoComprobante)
            log.Info("Proceso terminado.")
            Return oENRespuestaEstadoComprobante

        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            log.Info("Proceso terminado.")
            ' A fresh object drops any Descripcion set earlier, and ex.Message goes only to the
            ' log, so the caller sees just "Error no controlado" with -1.
            oENRespuestaEstadoComprobante = New ENRespuestaEstadoComprobante
            oENRespuestaEstadoComprobante.Respuesta = -1
            oENRespuestaEstadoComprobante.Descripcion = "Error no controlado"
            Return oENRespuestaEstadoComprobante
        End Try
    End Function

#End Region

End Class
