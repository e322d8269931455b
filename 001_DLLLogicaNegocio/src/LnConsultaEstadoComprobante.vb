' Handles comprobante status operations through AdConsultaEstadoComprobante.
' ListarEstadoComprobante turns the data layer's rows for a company into status entries with
' granted, read and rejected flags and dates. ListarConfirmacionComprobante goes the other way: it
' packs caller-supplied flags into a DataTable that is sent in one update call.
' ConsultaDetalleEstadosComprobante runs a fixed sequence for a single comprobante. It logs the
' input, loads configuration, checks that the issuer is active and the caller authenticated, then
' runs ValidarExistencias before ValidarLongitudes, and only then queries. Each validator returns
' Nothing to signal a pass, or a response carrying a numeric code and a message.
Imports DLL_EntidadNegocio
Imports DLL_AccesoDatos.ADComprobante
Imports DLL_EntidadNegocio.Utilitarios
Imports DLL_AccesoDatos
Imports System.Globalization
Imports System.Threading
Imports System.IO
Public Class LnConsultaEstadoComprobante

    'Inicialización de variables
    Dim log As log4net.ILog = log4net.LogManager.GetLogger(GetType(LnConsultaEstadoComprobante))
    ''' <summary>
    ''' These lengths feed both the checks and the error texts in ValidarLongitudes, so changing a
    ''' value here changes the message with it.
    ''' </summary>
    Const TRuc As Integer = 11       'Longitud fija del RUC del emisor
    Const TTipoComprobante As Integer = 2      'Longitud fija del Tipo de Comprobante
    Const TSerie As Integer = 4       'Longitud fija de la Serie del Comprobante
    Const TNumero As Integer = 8      'Longitud fija del Numero del Comprobante

    ''' <summary>
    ''' Returns the status entries for Activos.IdEmpresa. Respuesta is 0 with "Sin Respuestas" for
    ''' an empty table. It is 2 for a Nothing table or for any exception outside the per-row
    ''' handling. Otherwise it is the number of entries actually built. When the table has no
    ''' columns, the new response object is returned without Respuesta or Descripcion being set.
    ''' </summary>
    Public Function ListarEstadoComprobante(ByVal Activos As ENMaestrosActivos, ByVal oConsulta As ENPeticionEstadoComprobante) As ENRespuestaEstadoComprobante

        Dim oADConsulta As New AdConsultaEstadoComprobante
        Dim oRespuesta As New ENRespuestaEstadoComprobante
        Dim oResultado As DataTable
        Dim oEstado As New ENListaEstadoComprobante
        Dim Formato As New ENFormatos

        Formato = Activos.Formatos

        Try

            oResultado = oADConsulta.ListarEstadoComprobante(Activos.IdEmpresa, oConsulta)

            If Not oResultado Is Nothing Then
                If oResultado.Columns.Count >= 1 Then
                    If oResultado.Rows.Count = 0 Then
                        oRespuesta.Respuesta = 0
                        oRespuesta.Descripcion = "Sin Respuestas"
                    Else

                        oRespuesta.ListaEstadoComprobante = New List(Of ENListaEstadoComprobante)

                        ' Each row is built inside its own Try, so a bad value in one row, such as
                        ' a non-numeric Numero or Otorgar, logs an error and skips only that row.
                        ' The entry is added as the last step, so a half-filled entry is never
                        ' kept.
                        For iContador As Integer = 0 To oResultado.Rows.Count - 1

                            oEstado = New ENListaEstadoComprobante

                            Try
                                ' Rows whose IdComprobante is not numeric are skipped with an info
                                ' log and do not count toward Respuesta.
                                If IsNumeric(oResultado.Rows(iContador).Item("IdComprobante").ToString) Then

                                    oEstado.TipoComprobante = oResultado.Rows(iContador).Item("TipoComprobante").ToString
                                    oEstado.Serie = oResultado.Rows(iContador).Item("Serie").ToString
                                    oEstado.Numero = CInt(oResultado.Rows(iContador).Item("Numero").ToString)

                                    oEstado.IdComprobanteEmisor = CInt(oResultado.Rows(iContador).Item("IdComprobanteCliente").ToString)

                                    'Otorgado'

                                    oEstado.Otorgado = New ENOtorgado

                                    ' A flag value of 1 or more marks the state active and reads
                                    ' its date. A date that fails CDate turns the state inactive
                                    ' with the fallback date 01/01/1900, formatted with
                                    ' Formato.FormatoFecha like a real date. The same pattern
                                    ' repeats for Leido and Rechazo.
                                    If CInt(oResultado.Rows(iContador).Item("Otorgar").ToString) >= 1 Then
                                        Try
                                            oEstado.Otorgado.Activo = True
                                            oEstado.Otorgado.FechaOtorgado = Format(CDate(oResultado.Rows(iContador).Item("FechaOtorgado").ToString), Formato.FormatoFecha)
                                        Catch ex As Exception
                                            oEstado.Otorgado.Activo = False
                                            oEstado.Otorgado.FechaOtorgado = Format(CDate("01/01/1900 00:00:00"), Formato.FormatoFecha)
                                        End Try
                                    Else
                                        oEstado.Otorgado.Activo = False
                                        oEstado.Otorgado.FechaOtorgado = Format(CDate("01/01/1900 00:00:00"), Formato.FormatoFecha)
                                    End If

                                    'Leido'

                                    oEstado.Leido = New ENLeido

                                    If CInt(oResultado.Rows(iContador).Item("Leido").ToString) >= 1 Then
                                        Try
                                            oEstado.Leido.Activo = True
                                            oEstado.Leido.FechaLeido = Format(CDate(oResultado.Rows(iContador).Item("FechaLeido").ToString), Formato.FormatoFecha)
                                        Catch ex As Exception
                                            oEstado.Leido.Activo = False
                                            oEstado.Leido.FechaLeido = Format(CDate("01/01/1900 00:00:00"), Formato.FormatoFecha)
                                        End Try
                                    Else
                                        oEstado.Leido.Activo = False
                                        oEstado.Leido.FechaLeido = Format(CDate("01/01/1900 00:00:00"), Formato.FormatoFecha)
                                    End If

                                    'Rechazado'
                                    oEstado.Rechazo = New ENRechazo

                                    If CInt(oResultado.Rows(iContador).Item("Rechazo").ToString) >= 1 Then
                                        Try
                                            oEstado.Rechazo.Activo = True
                                            oEstado.Rechazo.FechaRechazo = Format(CDate(oResultado.Rows(iContador).Item("FechaRechazo").ToString), Formato.FormatoFecha)
                                            ' The rejection reason is read only on this branch;
                                            ' every inactive or failed rejection carries an empty
                                            ' MotivoRechazo.
                                            oEstado.Rechazo.MotivoRechazo = oResultado.Rows(iContador).Item("TextoMotivo").ToString
                                        Catch ex As Exception
                                            oEstado.Rechazo.Activo = False
                                            oEstado.Rechazo.FechaRechazo = Format(CDate("01/01/1900 00:00:00"), Formato.FormatoFecha)
                                            oEstado.Rechazo.MotivoRechazo = ""
                                        End Try
                                    Else
                                        oEstado.Rechazo.Activo = False
                                        oEstado.Rechazo.FechaRechazo = Format(CDate("01/01/1900 00:00:00"), Formato.FormatoFecha)
                                        oEstado.Rechazo.MotivoRechazo = ""
                                    End If

                                    oRespuesta.ListaEstadoComprobante.Add(oEstado)

                                Else

                                    log.Info("Obtener Listado de estados")

                                End If

                            Catch ex As Exception
                                log.Error("Obtener Listado de estados " + ex.Message, ex)
                            End Try
                        Next


                        ' Respuesta counts built entries, not table rows. For example, 5 rows with
                        ' 2 skipped give 3 and "Se obtuvieron 3 estados de comprobantes
                        ' disponibles". If every row is skipped, the list is empty but not
                        ' Nothing, which gives 0 with the plural text.
                        oRespuesta.Respuesta = oRespuesta.ListaEstadoComprobante.Count

                        If oRespuesta.ListaEstadoComprobante.Count <> 1 Then
                            oRespuesta.Descripcion = "Se obtuvieron " + CStr(oRespuesta.ListaEstadoComprobante.Count) + " estados de comprobantes disponibles"
                        Else
                            oRespuesta.Descripcion = "Se obtuvo un estado de comprobante disponible"
                        End If
                    End If
                End If
            Else
                oRespuesta.Respuesta = 2
                oRespuesta.Descripcion = "Error en la Base de Datos"
            End If

        Catch ex As Exception
            oRespuesta.Respuesta = 2
            oRespuesta.Descripcion = "Error en la Base de Datos"
        End Try

        Return oRespuesta

    End Function

    ''' <summary>
    ''' Records the given states in a single batch. A null or empty list, or any null item, returns
    ''' False before anything is written.
    ''' </summary>
    Public Function ListarConfirmacionComprobante(ByVal Activos As ENMaestrosActivos, ByVal oConsulta As ENPeticionConfirmacion) As ENRespuestaConfirmacion

        Dim oADConsulta As New AdConsultaEstadoComprobante
        Dim oRespuesta As New ENRespuestaConfirmacion
        Dim oResultado As DataTable

        Dim oEstado As New ENListaEstadoComprobante

        Try

            If oConsulta.ListaConfirmacionComprobante Is Nothing OrElse oConsulta.ListaConfirmacionComprobante.Count = 0 Then
                oRespuesta.Respuesta = False
                oRespuesta.Descripcion = "Sin datos a informar"
                Return oRespuesta
            End If

            ' The columns are created as string columns, and their names are what
            ' EstadoComprobanteActualizar receives. A row is added before its item is checked, so
            ' indice always equals i.
            Dim dtDatos As New DataTable

            dtDatos.Columns.Add("IdCliente")
            dtDatos.Columns.Add("TipoComprobante")
            dtDatos.Columns.Add("Serie")
            dtDatos.Columns.Add("Numero")
            dtDatos.Columns.Add("Otorgado")
            dtDatos.Columns.Add("Leido")
            dtDatos.Columns.Add("Rechazo")

            Dim indice As Integer = 0

            Try

                For i As Integer = 0 To oConsulta.ListaConfirmacionComprobante.Count - 1

                    dtDatos.Rows.Add()

                    indice = dtDatos.Rows.Count - 1

                    If Not oConsulta.ListaConfirmacionComprobante(i) Is Nothing Then

                        With oConsulta.ListaConfirmacionComprobante(i)

                            ' An empty TipoComprobante or Serie, or a Numero of 0 or less, leaves
                            ' that cell as DBNull instead of writing the value.
                            If oConsulta.ListaConfirmacionComprobante(i).TipoComprobante <> "" Then
                                dtDatos.Rows(indice).Item("TipoComprobante") = .TipoComprobante
                            End If

                            If oConsulta.ListaConfirmacionComprobante(i).Serie <> "" Then
                                dtDatos.Rows(indice).Item("Serie") = .Serie
                            End If

                            If oConsulta.ListaConfirmacionComprobante(i).Numero > 0 Then
                                dtDatos.Rows(indice).Item("Numero") = .Numero
                            End If

                            dtDatos.Rows(indice).Item("IdCliente") = .IdComprobanteEmisor

                            ' Each Boolean flag is written as text, with True as "2" and False as
                            ' "1". For example, Otorgado True, Leido False and Rechazo False give
                            ' "2", "1", "1".
                            If oConsulta.ListaConfirmacionComprobante(i).Otorgado = True Then
                                dtDatos.Rows(indice).Item("Otorgado") = "2"
                            Else
                                dtDatos.Rows(indice).Item("Otorgado") = "1"
                            End If

                            If oConsulta.ListaConfirmacionComprobante(i).Leido = True Then
                                dtDatos.Rows(indice).Item("Leido") = "2"
                            Else
                                dtDatos.Rows(indice).Item("Leido") = "1"
                            End If

                            If oConsulta.ListaConfirmacionComprobante(i).Rechazo = True Then
                                dtDatos.Rows(indice).Item("Rechazo") = "2"
                            Else
                                dtDatos.Rows(indice).Item("Rechazo") = "1"
                            End If

                        End With
                    Else
                        oRespuesta.Respuesta = False
                        ' indice is the zero-based position in the request list, so a Nothing
                        ' third item is reported as row 2.
                        oRespuesta.Descripcion = "Error en el comprobante de la fila " + CStr(indice) + " esta vacío"
                        Return oRespuesta
                    End If
                Next

            Catch ex As Exception
                ' An exception while filling reports the last row index reached and returns before
                ' the update, so nothing is sent.
                oRespuesta.Respuesta = False
                oRespuesta.Descripcion = "Error en el comprobante de la fila " + CStr(indice)
                Return oRespuesta
            End Try

            ' One call sends every packed row together with the company id, and it is reached only
            ' after all items were packed.
            oResultado = oADConsulta.EstadoComprobanteActualizar(dtDatos, Activos.IdEmpresa)

            If oResultado Is Nothing Then
                oRespuesta.Respuesta = False
                oRespuesta.Descripcion = "Error en la actualización"
            Else
                If oResultado.Columns.Count >= 1 Then

                    ' The first cell of the first row is read as the processed count: 1 or more
                    ' means success, and 0 or less means nothing was processed. A result with
                    ' columns but no rows, or a non-numeric cell, throws here and is reported by
                    ' the outer catch as a communication error. A result with no columns leaves
                    ' the response unset.
                    Dim ResultadoProceso As Integer = CInt(oResultado.Rows(0)(0).ToString)

                    If ResultadoProceso = 1 Then
                        oRespuesta.Respuesta = True
                        oRespuesta.Descripcion = "Se realizo un procesado correctamente"
                    ElseIf ResultadoProceso > 1 Then
                        oRespuesta.Respuesta = True
                        oRespuesta.Descripcion = "Se realizo " + ResultadoProceso.ToString + " procesados correctamente"
                    Else
                        oRespuesta.Respuesta = False
                        oRespuesta.Descripcion = "No se realizo ningun proceso"
                    End If

                End If
            End If
        Catch ex As Exception
            oRespuesta.Respuesta = False
            oRespuesta.Descripcion = "Error en la comunicación"
        End Try

        Return oRespuesta

    End Function

#Region "Consulta de estados de comprobantes"

    ''' <summary>
    ''' Answers a single comprobante status query through ordered checks. Each early exit returns an
    ''' ENRespuestaDetalleEstadoComprobante built from a code and a message instead of throwing, and
    ''' any exception becomes code 99 with its message.
    ''' </summary>
    Public Function ConsultaDetalleEstadosComprobante(ByVal enConsultaIndividualEstado As ENConsultaComprobante) As ENRespuestaDetalleEstadoComprobante
        Dim Mensaje As String = CapturarParametros(enConsultaIndividualEstado)
        log.Info(Mensaje)

        Dim ObjXml As New ENxmlFACT
        Dim adConsultaEstado_ As New AdConsultaEstadoComprobante
        Dim oRespuesta As New ENRespuestaDetalleEstadoComprobante
        Dim MensajeRespuesta As String = ""
        Dim MensajeError As String = ""

        ' The culture and short date pattern are set on the calling thread and are not restored
        ' afterwards, so later date parsing and formatting on that thread also use es-PE with
        ' yyyy/MM/dd.
        System.Threading.Thread.CurrentThread.CurrentCulture = New CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"

        Try
            ' The configuration file is expected in the application's base directory; CargarClase
            ' fills ObjXml from it and reports problems through MensajeError.
            ObjXml.RutaXml = AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"
            If Not File.Exists(ObjXml.RutaXml) Then LNModuloGeneral.Validacion("No se encuentra el archivo de configuración.")
            If Not CargarClase(ObjXml, MensajeError) Then LNModuloGeneral.Validacion("Hubo un error al cargar el archivo de configuración.")

            'Verifica que el OSE esté activado
            Dim lnMaestroActivo As New LNMaestroActivo
            Dim oENMaestrosActivos As New ENMaestrosActivos
            If Not lnMaestroActivo.MaestrosActivados(enConsultaIndividualEstado.Ruc, oENMaestrosActivos, MensajeError) Then
                log.Error(MensajeError)
                Return (New ENRespuestaDetalleEstadoComprobante(99, MensajeError))
            End If
            'Termina: Verifica que el OSE esté activado

            'Verifica que el usuario esté autenticado'
            Dim mensajeCliente As String = ""
            ' The detailed MensajeError goes only to the log, while the caller receives
            ' mensajeCliente.
            If Not LNModuloGeneral.EstaAutenticado(enConsultaIndividualEstado.Ruc, enConsultaIndividualEstado, MensajeError, mensajeCliente) Then
                log.Error(MensajeError)
                log.Info("Proceso terminado.")
                Return (New ENRespuestaDetalleEstadoComprobante(99, mensajeCliente))
            End If
            'Termina: Verifica que el usuario esté autenticado'

            'Valida la existencia
            Dim oRespuestaExistencias As ENRespuestaDetalleEstadoComprobante = ValidarExistencias(enConsultaIndividualEstado)
            ' The existence check must run before the length check, because ValidarLongitudes
            ' reads the entity's properties without testing the entity for Nothing.
            If oRespuestaExistencias IsNot Nothing Then Return oRespuestaExistencias

            'Valida que las longitudes de los campos sean los correctos'
            Dim oRespuestaLongitudes As ENRespuestaDetalleEstadoComprobante = ValidarLongitudes(enConsultaIndividualEstado)
            If oRespuestaLongitudes IsNot Nothing Then Return oRespuestaLongitudes

            ' The data layer runs only after every check passes, and its response is returned as
            ' it comes, with its Mensaje logged.
            oRespuesta = adConsultaEstado_.ConsultaDetalleEstadosComprobante(enConsultaIndividualEstado)
            log.Info(oRespuesta.Mensaje)
        Catch ex As Exception
            MensajeError = ex.Message
            oRespuesta = (New ENRespuestaDetalleEstadoComprobante(99, ex.Message))
            log.Error(MensajeError, ex)
        End Try
        log.Info("Proceso terminado.")
        Return oRespuesta
    End Function

    ''' <summary>
    ''' Checks the entity first and then each required field in the order shown, stopping at the
    ''' first gap with codes 1 to 5; Nothing means everything is present. For example, a request
    ''' with the RUC set but an empty Serie returns code 4 even if Numero is also empty.
    ''' </summary>
    Public Function ValidarExistencias(ByVal enEstadoComprobante As ENConsultaComprobante) As ENRespuestaDetalleEstadoComprobante
        Dim parametros As ENConsultaComprobante = enEstadoComprobante

        If enEstadoComprobante Is Nothing Then
            Return (New ENRespuestaDetalleEstadoComprobante(1, "No se ha enviado la entidad ENConsultaEstadoComprobante."))
        ElseIf EsCadenaVacia(parametros.Ruc) Then
            Return (New ENRespuestaDetalleEstadoComprobante(2, "No se ha enviado el RUC emisor."))
        ElseIf EsCadenaVacia(parametros.TipoComprobante) Then
            Return (New ENRespuestaDetalleEstadoComprobante(3, "No se ha enviado el tipo de comprobante."))
        ElseIf EsCadenaVacia(parametros.Serie) Then
            Return (New ENRespuestaDetalleEstadoComprobante(4, "No se ha enviado la serie del comprobante."))
        ElseIf EsCadenaVacia(parametros.Numero) Then
            Return (New ENRespuestaDetalleEstadoComprobante(5, "No se ha enviado el número del comprobante."))
        End If
        parametros = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Applies format checks with codes 6 to 9, and the first failure wins; Nothing means every
    ''' format is valid. The lengths come from the class constants, and only the Numero message
    ''' speaks of a maximum rather than an exact size.
    ''' </summary>
    Public Function ValidarLongitudes(enEstadoComprobante As ENConsultaComprobante) As ENRespuestaDetalleEstadoComprobante
        Dim parametros As ENConsultaComprobante = enEstadoComprobante

        If Not FormatoNumerico(parametros.Ruc, TRuc, False, False) Then
            Return (New ENRespuestaDetalleEstadoComprobante(6, String.Format("El RUC del emisor debe constar de {0} dígitos.", TRuc)))
        ElseIf Not FormatoAlfanumerico(parametros.TipoComprobante, TTipoComprobante, False) Then
            Return (New ENRespuestaDetalleEstadoComprobante(7, String.Format("El tipo de comprobante debe contar de {0} caracteres alfanuméricos.", TTipoComprobante)))
        ElseIf Not FormatoAlfanumerico(parametros.Serie, TSerie, False) Then
            Return (New ENRespuestaDetalleEstadoComprobante(8, String.Format("La serie del comprobante debe constar de {0} caracteres alfanuméricos.", TSerie)))
        ElseIf Not FormatoNumerico(parametros.Numero, TNumero, True, False) Then
            Return (New ENRespuestaDetalleEstadoComprobante(9, String.Format("El número del comprobante debe constar como máximo de {0} dígitos.", TNumero)))
        End If
        parametros = Nothing
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds the log line that marks the start of a query. The argument is typed Object, so .Ruc
    ''' and the other members are bound at run time, and an object without them throws. With Nothing
    ''' the result is just "Proceso Iniciado". With a request it becomes "Proceso Iniciado,
    ''' parámetros recibidos: RucEmisor: ...| TipoComprobante: ...| Serie: ...| Numero: ...".
    ''' </summary>
    Public Function CapturarParametros(Optional ByVal oENConsultaIndividualEstado As Object = Nothing) As String
        Dim Parametros As String = ""

        If Not oENConsultaIndividualEstado Is Nothing Then
            With oENConsultaIndividualEstado
                Parametros = "RucEmisor: " & LNModuloGeneral.EsVacio(.Ruc) & "| TipoComprobante: " & LNModuloGeneral.EsVacio(.TipoComprobante) & "| Serie: " & LNModuloGeneral.EsVacio(.Serie) & "| Numero: " & LNModuloGeneral.EsVacio(.Numero)
            End With
        End If

        Return "Proceso Iniciado" & IIf(Parametros <> String.Empty, (", parámetros recibidos: " & Parametros), "")
    End Function

#End Region

End Class
