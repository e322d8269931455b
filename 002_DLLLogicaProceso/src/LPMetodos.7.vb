' Answers two kinds of status queries from a client. ConsultarComprobanteIndividual reports the
' processing state of one receipt, daily summary or cancellation notice as an ENRespuesta, and
' sends error text back through the ByRef Cadena. ConsultarComprobanteAdjunto lists the
' attachments pending for a company and reports the listed ids back to LNComprobante. Both methods
' follow the same order: fix the thread culture, point the oENxmlFACT field at ConfiguracionBD.xml
' and load it through ADComprobante.CargarClase, log the input, check the company and
' authentication, and only then touch the data layer. Validation failures return early, and each
' method has its own result codes.
Imports System.IO
Imports DLL_AccesoDatos
Imports DLL_LogicaNegocio
Imports DLL_EntidadNegocio

Partial Public Class LPMetodos

#Region "  Metodos  "
    ''' <summary>
    ''' Returns Nothing when the configuration file or class loading fails, and also when
    ''' authentication fails; in those cases only Cadena explains why. Input failures return
    ''' oENRespuesta with Respuesta -3 and IdDocumentoCliente -1. For a found document, Respuesta
    ''' comes from the database and may become 4 or 1. A missing document gives -2, and a pending
    ''' cancellation summary gives -1.
    ''' </summary>
    Public Function ConsultarComprobanteIndividual(ByVal oENconsulta As ENComprobanteConsulta, ByRef Cadena As String) As ENRespuesta
        Dim Nombre As String = "ConsultarComprobanteIndividual"
        Dim accion As String = "ConsultarComprobanteIndividual"
        Dim oADEmpresa As New ADEmpresa
        Dim oLNConsultaComprobanteIndividual As New LNConsultaComprobanteIndividual
        Dim oENConsultaParametros As New ENconsultaparametros
        Dim oENRespuesta As New ENRespuesta
        Dim Resultado As String = ""
        Dim idPuntoVenta As Integer = 0
        Dim Response As Boolean = False
        Dim oLNNumeradosNoEmitidosCab As New LNNumeradosNoEmitidosCab

        ' The culture change lasts on the calling thread after this method returns. The Format and
        ' CDate calls further down rely on it: dates use the yyyy/MM/dd short pattern, and numbers
        ' use "." for decimals and "," for groups.
        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","

        ' oENxmlFACT is not a local, so both methods in this file overwrite the same RutaXml
        ' before CargarClase reads it.
        oENxmlFACT.RutaXml = System.AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"

        Try
            If Not File.Exists(oENxmlFACT.RutaXml) Then
                Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                Return Nothing
            End If
        Catch ex As Exception
            Cadena = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
            Return Nothing
        End Try

        ' CargarClase fills Cadena with its own message on failure, and the method returns Nothing
        ' without logging.
        If ADComprobante.CargarClase(oENxmlFACT, Cadena) = False Then Return Nothing

        ' CapturarParametros takes fifteen positional slots, and the query object goes in the
        ' ninth. ConsultarComprobanteAdjunto puts its request in the eleventh.
        log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, oENconsulta, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing))

        'VALIDAR AUTETICACION DE USUARIO Y EMPRESA
        Dim oLNMaestroActivo As New LNMaestroActivo
        Dim oENMaestrosActivos As New ENMaestrosActivos
        Dim Ruc As String = ""
        ' A Nothing request or Nothing RucEmpresa leaves Ruc as "". That empty value is passed to
        ' MaestrosActivados.
        If oENconsulta IsNot Nothing Then
            If oENconsulta.RucEmpresa IsNot Nothing Then
                Ruc = oENconsulta.RucEmpresa
            End If
        End If

        ' MaestrosActivados fills oENMaestrosActivos, including IdEmpresa, the TipoDocumento flag
        ' and the data for Formatos. Every later step reads that object, so this call must stay
        ' ahead of them.
        If Not oLNMaestroActivo.MaestrosActivados(Ruc, oENMaestrosActivos, Cadena) Then
            Cadena = "Error " & Cadena
            oENRespuesta.Respuesta = -3
            oENRespuesta.IdDocumentoCliente = -1
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Return oENRespuesta
        End If


        Dim mensajeCliente As String = ""

        ' The original message is logged first. Cadena is then replaced by the text in
        ' mensajeCliente, and that is what the caller sees.
        If Not LNModuloGeneral.EstaAutenticado(Ruc, oENconsulta, Cadena, mensajeCliente) Then
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Cadena = mensajeCliente
            Return Nothing
        End If


        'VALIDAR PUNTO DE VENTA 
        If Not oENconsulta.PuntoVentaConfiguracion Is Nothing Then
            Dim RucEmpresa As String = ""
            If Not oENconsulta.RucEmpresa Is Nothing Then
                RucEmpresa = oENconsulta.RucEmpresa
            End If
            Response = oLNNumeradosNoEmitidosCab.ValidarPuntoVenta(oENconsulta.PuntoVentaConfiguracion, RucEmpresa, Resultado, idPuntoVenta)
            If Response = False Then
                ' Resultado arrives as "code|message". For example, "-3|texto" gives Respuesta -3
                ' and DescripcionRespuesta "texto". A Resultado without "|" would fail at
                ' userError(1) with no local Catch.
                Dim userError() As String = Resultado.Split("|"c)
                oENRespuesta.Respuesta = CInt(userError(0))
                oENRespuesta.DescripcionRespuesta = userError(1)
                Cadena = userError(1)
                oENRespuesta.IdDocumentoCliente = -1
                log.Error(Cadena)
                log.Info("Proceso terminado.")
                Return oENRespuesta
            End If
        End If

        ' NumeroComp is only written to the log after the lookup. For a receipt it reads
        ' RUC-type-series-number, and for a summary or notice it reads RUC-date-client id. The
        ' last block that applies wins.
        Dim NumeroComp As String = ""
        Try
            If Not oENconsulta.NComprobante Is Nothing Then
                If Not oENconsulta.RucEmpresa Is Nothing AndAlso Not oENconsulta.NComprobante.TipoComprobante Is Nothing AndAlso Not oENconsulta.NComprobante.Serie Is Nothing AndAlso Not oENconsulta.NComprobante.Numero Is Nothing Then
                    NumeroComp = oENconsulta.RucEmpresa.ToString & "-" & oENconsulta.NComprobante.TipoComprobante.ToString & "-" & oENconsulta.NComprobante.Serie.ToString & "-" & oENconsulta.NComprobante.Numero.ToString
                End If
            End If

            If Not oENconsulta.NResumenDiario Is Nothing Then
                If Not oENconsulta.NResumenDiario.IdConsolidadoCliente Then
                    NumeroComp = oENconsulta.RucEmpresa.ToString & "-" & oENconsulta.NResumenDiario.FechaEmision.ToString & "-" & oENconsulta.NResumenDiario.IdConsolidadoCliente
                End If
            End If
            If Not oENconsulta.NComunicacionBaja Is Nothing Then
                If Not oENconsulta.NComunicacionBaja.IdResumenCliente Then
                    NumeroComp = oENconsulta.RucEmpresa.ToString & "-" & oENconsulta.NComunicacionBaja.FechaEmision.ToString & "-" & oENconsulta.NComunicacionBaja.IdResumenCliente
                End If
            End If

        Catch ex As Exception
            Cadena = "Error al inicializar el objeto log. Catch: " & ex.Message.ToString
            log.Error(Cadena, ex)
            Return Nothing
        End Try

        ' Formatos must be loaded before the date-format check below and before every Format call
        ' that uses FormatoFecha.
        oENMaestrosActivos.Formatos = oLNMaestroActivo.Formatos_Empresa(oENMaestrosActivos)

        'FORMATOS DE FECHA
        Try
            ' Checks the company date format by formatting a fixed timestamp with it and asking
            ' IsDate whether the text still reads as a date. An unreadable pattern, or an
            ' exception while formatting, gives -3.
            If Not (IsDate(Format(CDate("2014-08-13 16:49:00.505"), oENMaestrosActivos.Formatos.FormatoFecha))) Then
                Cadena = "El Formato de Fecha configurado para la empresa, no es valido"
                log.Error(Cadena)
                oENRespuesta.Respuesta = -3
                oENRespuesta.IdDocumentoCliente = -1
                log.Info("Proceso terminado.")
                Return oENRespuesta
            End If
        Catch ex As Exception
            Cadena = "El Formato de Fecha configurado para la empresa, no es valido"
            oENRespuesta.Respuesta = -3
            oENRespuesta.IdDocumentoCliente = -1
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Return oENRespuesta
        End Try

        'listar empresa por ruc
        Dim dtEmpresa As New DataTable
        ' The company row is only checked for existence. The lookup itself later uses IdEmpresa
        ' from oENMaestrosActivos.
        dtEmpresa = oADEmpresa.Listar_xRuc(oENconsulta.RucEmpresa)
        If dtEmpresa.Rows.Count > 0 Then
            ' realizar consultas
            Dim dt As New DataTable
            ' Only 1 (receipt), 2 (daily summary) and 3 (cancellation notice) pass this check. For
            ' example, 0 or 4 return -3 here. Because of this range check, the later If/ElseIf
            ' chains on TipoConsulta never need an Else for other values.
            If oENconsulta.TipoConsulta >= 4 Or oENconsulta.TipoConsulta <= 0 Then
                Cadena = "Parametro Comprobante , solo acepta los valores de busqueda por : 1(Comprobante) 2(Resumen Diario) y 3 (Comunicacion Baja)"
                log.Info(Cadena)
                oENRespuesta.Respuesta = -3
                oENRespuesta.IdDocumentoCliente = -1
                log.Info("Proceso terminado.")
                Return oENRespuesta
            Else
                ' CodigoAntes keeps the type code exactly as the client sent it. The not-found
                ' reply returns this value even after the code below replaces it with the
                ' translated one.
                Dim CodigoAntes As String = ""
                If oENconsulta.TipoConsulta = 1 Then
                    If Not oENconsulta.NComprobante Is Nothing Then
                        CodigoAntes = oENconsulta.NComprobante.TipoComprobante
                        ' When TipoDocumento is True, the company sends its own type codes.
                        ' ListarCodxEq maps them to the stored code, and the request object is
                        ' changed in place. An empty mapping or an exception is reported as an
                        ' unregistered value.
                        If oENMaestrosActivos.TipoDocumento = True Then
                            Try
                                CodigoAntes = oENconsulta.NComprobante.TipoComprobante
                                oENconsulta.NComprobante.TipoComprobante = oLNTipoComprobante.ListarCodxEq(oENconsulta.RucEmpresa, oENconsulta.NComprobante.TipoComprobante)
                                If oENconsulta.NComprobante.TipoComprobante.ToString = String.Empty Then
                                    Cadena = "Comprobante: " & oENconsulta.NComprobante.Serie & "-" & oENconsulta.NComprobante.Numero & "; Error: El valor " & CodigoAntes & " no se encuentra registrado."
                                    oENRespuesta.Respuesta = -3
                                    oENRespuesta.IdDocumentoCliente = -1
                                    log.Error(Cadena)
                                    log.Info("Proceso terminado.")
                                    Return oENRespuesta
                                End If
                            Catch ex As Exception
                                Cadena = "Comprobante: " & oENconsulta.NComprobante.Serie & "-" & oENconsulta.NComprobante.Numero & "; Error: El valor " & CodigoAntes & " no se encuentra registrado."
                                oENRespuesta.Respuesta = -3
                                oENRespuesta.IdDocumentoCliente = -1
                                log.Error(Cadena, ex)
                                log.Info("Proceso terminado.")
                                Return oENRespuesta
                            End Try
                        End If
                    End If
                End If

                Dim dtMensaje As New DataTable
                Try
                    If oENconsulta.TipoConsulta = 1 Then
                        'setear el objeto comprobante a la entidad consulta
                        If Not oENconsulta.NComprobante Is Nothing Then

                            ' These checks run after the type translation, so a type code that
                            ' translates to an empty value has already been rejected above. These
                            ' early returns do not write the "Proceso terminado." log line.
                            With oENconsulta.NComprobante
                                If ((.Numero Is Nothing) OrElse (.Numero.ToString = "")) Then
                                    Cadena = "El numero del comprobante no puede ser vacio"
                                    oENRespuesta.Respuesta = -3
                                    oENRespuesta.IdDocumentoCliente = -1
                                    Return oENRespuesta
                                End If

                                If ((.Serie Is Nothing) OrElse (.Serie.ToString = "")) Then
                                    oENRespuesta.Respuesta = -3
                                    oENRespuesta.IdDocumentoCliente = -1
                                    Cadena = "La Serie del comprobante no puede ser vacio"
                                    Return oENRespuesta
                                End If

                                If ((.TipoComprobante Is Nothing) OrElse (.TipoComprobante.ToString = "")) Then
                                    oENRespuesta.Respuesta = -3
                                    oENRespuesta.IdDocumentoCliente = -1
                                    Cadena = "El tipo de comprobante no puede ser vacio"
                                    Return oENRespuesta
                                End If

                                oENConsultaParametros.Numero = .Numero
                                oENConsultaParametros.Serie = .Serie
                                oENConsultaParametros.TipoComprobante = .TipoComprobante
                                oENConsultaParametros.Comprobante = oENconsulta.TipoConsulta
                                ' For receipts, FechaEmision is set to the current time rather
                                ' than a date from the request.
                                oENConsultaParametros.FechaEmision = Now
                                oENConsultaParametros.IdComprobanteCliente = .IdComprobanteCliente
                                oENConsultaParametros.Idempresa = oENMaestrosActivos.IdEmpresa
                            End With
                        Else
                            Cadena = "NComprobante esta vacio"
                            oENRespuesta.Respuesta = -3
                            oENRespuesta.IdDocumentoCliente = -1
                            Return oENRespuesta
                        End If

                    ElseIf oENconsulta.TipoConsulta = 2 Then
                        'setear el objeto comprobante a la entidad consulta
                        If Not oENconsulta.NResumenDiario Is Nothing Then
                            ' For summaries, Numero, Serie and TipoComprobante are blank, so the
                            ' row is identified by the issue date and IdConsolidadoCliente.
                            With oENconsulta.NResumenDiario
                                oENConsultaParametros.Numero = ""
                                oENConsultaParametros.Serie = ""
                                oENConsultaParametros.TipoComprobante = ""
                                oENConsultaParametros.Comprobante = oENconsulta.TipoConsulta
                                oENConsultaParametros.FechaEmision = .FechaEmision
                                oENConsultaParametros.IdComprobanteCliente = .IdConsolidadoCliente
                                oENConsultaParametros.Idempresa = oENMaestrosActivos.IdEmpresa
                            End With
                        Else
                            Cadena = "NResumenDiario esta vacio"
                            oENRespuesta.Respuesta = -3
                            oENRespuesta.IdDocumentoCliente = -1
                            log.Info("Proceso terminado.")
                            Return oENRespuesta
                        End If

                    ElseIf oENconsulta.TipoConsulta = 3 Then
                        If Not oENconsulta.NComunicacionBaja Is Nothing Then
                            'setear el objeto comprobante a la entidad consulta
                            With oENconsulta.NComunicacionBaja
                                oENConsultaParametros.Numero = ""
                                oENConsultaParametros.Serie = ""
                                oENConsultaParametros.TipoComprobante = ""
                                oENConsultaParametros.Comprobante = oENconsulta.TipoConsulta
                                ' Unlike the daily summary branch, the cancellation notice date is
                                ' first turned into text with the company FormatoFecha before it
                                ' is stored.
                                oENConsultaParametros.FechaEmision = Format(oENconsulta.NComunicacionBaja.FechaEmision, oENMaestrosActivos.Formatos.FormatoFecha)
                                oENConsultaParametros.IdComprobanteCliente = .IdResumenCliente
                                oENConsultaParametros.Idempresa = oENMaestrosActivos.IdEmpresa
                            End With
                        Else
                            oENRespuesta.Respuesta = -3
                            oENRespuesta.IdDocumentoCliente = -1
                            Cadena = "NComunicacionBaja esta vacio"
                            Return oENRespuesta
                        End If
                    End If

                    ' The search is scoped to the company and to idPuntoVenta. Only the first
                    ' returned row is read; any extra rows are ignored.
                    dtMensaje = oLNConsultaComprobanteIndividual.ListarComprobantesindividual(oENConsultaParametros, idPuntoVenta)
                    log.Info(NumeroComp)
                    If dtMensaje.Rows.Count > 0 Then
                        'setear datos a la entidad respuesta
                        With oENRespuesta
                            .Respuesta = dtMensaje.Rows(0)("Respuesta").ToString
                            .DescripcionRespuesta = dtMensaje.Rows(0)("DescripcionRespuesta").ToString
                            ' The stored Fecha is converted with CDate and then reformatted with
                            ' the company pattern, so its result depends on the culture set at the
                            ' start.
                            .FechaRespuesta = Format(CDate(dtMensaje.Rows(0)("Fecha")), oENMaestrosActivos.Formatos.FormatoFecha)
                            If oENconsulta.TipoConsulta = 1 Then
                                .IdDocumentoCliente = oENconsulta.NComprobante.IdComprobanteCliente
                            ElseIf oENconsulta.TipoConsulta = 2 Then
                                .IdDocumentoCliente = oENconsulta.NResumenDiario.IdConsolidadoCliente
                            ElseIf oENconsulta.TipoConsulta = 3 Then
                                .IdDocumentoCliente = oENconsulta.NComunicacionBaja.IdResumenCliente
                            End If

                            If oENconsulta.TipoConsulta = 1 Then
                                ' An IdSeguimiento of "-1" means no tracking row. The reply keeps
                                ' the database status, only Cadena gets a message, and ListaError
                                ' stays unset.
                                If dtMensaje.Rows(0)("IdSeguimiento").ToString = "-1" Then
                                    Cadena = "Error : No se obtiene la lista de errores"
                                Else
                                    Dim Lista As List(Of String)
                                    Lista = oADRespuesta.ListaErrores(dtMensaje.Rows(0)("IdSeguimiento").ToString)
                                    .ListaError = Lista
                                End If
                            ElseIf oENconsulta.TipoConsulta = 2 Then

                                ' The two checks read the row's own Respuesta column, not the
                                ' value just assigned. So a row with Reintento "C" and Respuesta
                                ' "1" first gets 4 with the retry list, and then ends as 1 with
                                ' the error list.
                                If dtMensaje.Rows(0)("Reintento").ToString = "C" Then
                                    .Respuesta = 4
                                    Dim Lista As List(Of String)
                                    Lista = oADRespuesta.ListaReintento(dtMensaje.Rows(0)("IdSeguimiento").ToString)
                                    .ListaError = Lista
                                End If
                                If dtMensaje.Rows(0)("Respuesta").ToString = "1" Then
                                    .Respuesta = 1
                                    Dim Lista As List(Of String)
                                    Lista = oADRespuesta.ListaErrores(dtMensaje.Rows(0)("IdSeguimiento").ToString)
                                    .ListaError = Lista
                                End If

                            ElseIf oENconsulta.TipoConsulta = 3 Then

                                If dtMensaje.Rows(0)("Reintento").ToString = "C" Then
                                    .Respuesta = 4
                                    Dim Lista As List(Of String)
                                    Lista = oADRespuesta.ListaReintento(dtMensaje.Rows(0)("IdSeguimiento").ToString)
                                    .ListaError = Lista
                                End If
                                If dtMensaje.Rows(0)("Respuesta").ToString = "1" Then
                                    .Respuesta = 1
                                    Dim Lista As List(Of String)
                                    Lista = oADRespuesta.ListaErrores(dtMensaje.Rows(0)("IdSeguimiento").ToString)
                                    .ListaError = Lista
                                End If
                            End If

                            ' For a found receipt, the reply echoes Numero, Serie and the
                            ' translated TipoComprobante. Summaries and notices blank those
                            ' fields.
                            If oENconsulta.TipoConsulta = 1 Then
                                .IdDocumentoCliente = oENconsulta.NComprobante.IdComprobanteCliente
                                .Numero = oENconsulta.NComprobante.Numero
                                .Serie = oENconsulta.NComprobante.Serie
                                .TipoComprobante = oENconsulta.NComprobante.TipoComprobante
                            Else
                                ' The self-assignment keeps the client id already set a few lines
                                ' above.
                                .IdDocumentoCliente = .IdDocumentoCliente
                                .Numero = ""
                                .Serie = ""
                                .TipoComprobante = ""
                            End If
                        End With
                    Else
                        'con la consulta : al no encontrar el comprobante , verificar si el comprobante ha sido anulado por un resumen de anulacion 
                        With oENRespuesta
                            Dim oLNComprobante As LNComprobante = New LNComprobante
                            Dim IdSolicitudDeAnulacion As Integer = 0
                            ' Only a request that carries NComunicacionBaja is checked against
                            ' pending cancellation requests. Any request without it keeps 0 and
                            ' falls to the not-found branch.
                            If Not oENconsulta.NComunicacionBaja Is Nothing Then
                                IdSolicitudDeAnulacion = oLNComprobante.VerificarSolicitudDeAnulacion(oENMaestrosActivos.IdEmpresa, oENconsulta.NComunicacionBaja.IdResumenCliente)
                            End If

                            If IdSolicitudDeAnulacion = 0 Then
                                .Respuesta = "-2"
                                .DescripcionRespuesta = "-"
                                ' The 1900-01-01 placeholder is formatted with the company pattern
                                ' and parsed back with CDate. This works only if the culture fixed
                                ' at the start can read that pattern.
                                .FechaRespuesta = CDate(Format(CDate("01/01/1900"), oENMaestrosActivos.Formatos.FormatoFecha))
                                .IdDocumentoCliente = 0

                                If oENconsulta.TipoConsulta = 1 Then
                                    .IdDocumentoCliente = oENconsulta.NComprobante.IdComprobanteCliente
                                    .Numero = oENconsulta.NComprobante.Numero
                                    .Serie = oENconsulta.NComprobante.Serie
                                    ' The not-found reply returns the client's original type code,
                                    ' not the translated one that a found receipt returns.
                                    .TipoComprobante = CodigoAntes
                                    Cadena = "Error: Comprobante No Existe"
                                ElseIf oENconsulta.TipoConsulta = 2 Then
                                    Cadena = "Error : Resumen Diario No Existe"
                                    .IdDocumentoCliente = -1
                                    .Numero = ""
                                    .Serie = ""
                                    .TipoComprobante = ""
                                Else
                                    Cadena = "Error : Comunicado de Baja No Existe"
                                    .IdDocumentoCliente = -1
                                    .Numero = ""
                                    .Serie = ""
                                    .TipoComprobante = ""
                                End If

                            Else
                                ' A non-zero id from VerificarSolicitudDeAnulacion means a
                                ' cancellation for this document is still being prepared. This is
                                ' reported as -1 instead of not found.
                                .Respuesta = "-1"
                                .DescripcionRespuesta = ""
                                .FechaRespuesta = CDate(Format(CDate("01/01/1900"), oENMaestrosActivos.Formatos.FormatoFecha))
                                Cadena = "Error : Resumen diario de anulación en proceso de generación."
                                .IdDocumentoCliente = -1
                                .Numero = ""
                                .Serie = ""
                                .TipoComprobante = ""
                            End If

                        End With

                    End If

                    log.Info("Proceso terminado.")


                Catch ex As Exception
                    ' An exception inside the lookup replaces Cadena with the exception text. The
                    ' partly filled oENRespuesta is still returned.
                    Cadena = ex.Message.ToString
                    log.Error("Catch: " & ex.Message, ex)
                End Try
                Return oENRespuesta
            End If
        Else
            Cadena = "Error: Ruc de Empresa no encontrado"
            oENRespuesta.Respuesta = -3
            oENRespuesta.IdDocumentoCliente = -1
            log.Error(Cadena)
            log.Info("Proceso terminado.")
            Return oENRespuesta
        End If
    End Function

    ''' <summary>
    ''' Result codes are 2 for any failure, 1 when no attachments are pending and 0 when
    ''' ListaAdjuntos is filled. Descripcion always carries the text, and nothing is returned as
    ''' Nothing.
    ''' </summary>
    Public Function ConsultarComprobanteAdjunto(ByVal PeticionComprobanteAdjunto As ENPeticionComprobanteAdjunto) As ENRespuestaComprobanteAdjunto

        '-----------------Formatos----------------------
        Dim Nombre As String = "Establecer Formatos"

        System.Threading.Thread.CurrentThread.CurrentCulture = New System.Globalization.CultureInfo("es-PE")
        System.Threading.Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd"
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.CurrencyGroupSeparator = ","
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator = "."
        System.Threading.Thread.CurrentThread.CurrentCulture.NumberFormat.NumberGroupSeparator = ","
        '------------------------------------------

        Dim accion As String
        Dim Mensajes As String
        Dim oENPeticionComprobanteAdjunto As ENPeticionComprobanteAdjunto = PeticionComprobanteAdjunto
        Dim oENConsultaComprobanteAdjunto As New ENRespuestaComprobanteAdjunto()
        ' Starting from Respuesta 2 means every early validation return below reports an error
        ' without setting it again.
        oENConsultaComprobanteAdjunto.Respuesta = 2
        oENConsultaComprobanteAdjunto.ListaAdjuntos = Nothing
        Dim idEmpresa As Integer
        Dim DTEmpresa As New DataTable
        Dim razonSocial As String = ""
        Dim oLNEMpresa As New LNEmpresa
        Dim sruc As String = ""

        Try

            log.Info(CapturarParametros(Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, Nothing, PeticionComprobanteAdjunto, Nothing, Nothing, Nothing, Nothing))

            oENxmlFACT.RutaXml = System.AppDomain.CurrentDomain.BaseDirectory & "ConfiguracionBD.xml"

            Try
                ' Descripcion is filled before the existence test, so both the missing-file return
                ' and the exception return carry the path message.
                Mensajes = "No se encuentra el archivo de configuración: " & oENxmlFACT.RutaXml
                oENConsultaComprobanteAdjunto.Descripcion = Mensajes
                If Not File.Exists(oENxmlFACT.RutaXml) Then
                    Return oENConsultaComprobanteAdjunto
                End If
            Catch ex As Exception
                Return oENConsultaComprobanteAdjunto
            End Try

            If Not ADComprobante.CargarClase(oENxmlFACT, Mensajes) Then
                Mensajes = "El archivo de configuración se encuentra con datos erroneos"
                oENConsultaComprobanteAdjunto.Descripcion = Mensajes
                Return oENConsultaComprobanteAdjunto
            End If

            ' A Nothing Ruc leaves sruc as "", and ExistenciaEmpresa receives that empty string.
            If Not PeticionComprobanteAdjunto.Ruc Is Nothing Then sruc = PeticionComprobanteAdjunto.Ruc.ToString()
            ' False means the lookup itself failed. True with idEmpresa 0 means no company has
            ' this RUC.
            If Not oLNEMpresa.ExistenciaEmpresa(sruc, idEmpresa, razonSocial) Then
                ' When ExistenciaEmpresa fails, razonSocial holds its error text rather than a
                ' company name.
                Mensajes = "Error: " & razonSocial
                log.Error(Mensajes)
                oENConsultaComprobanteAdjunto.Descripcion = Mensajes
                log.Info("Proceso terminado.")
                Return oENConsultaComprobanteAdjunto
            Else
                If idEmpresa = 0 Then
                    Mensajes = "Error: Razon social no existe"
                    log.Error(Mensajes)
                    oENConsultaComprobanteAdjunto.Descripcion = Mensajes
                    log.Info("Proceso terminado.")
                    Return oENConsultaComprobanteAdjunto
                End If
            End If
            Dim mensajeCliente As String = ""
            ' The caller receives the mensajeCliente text, while Mensajes is only logged.
            If Not LNModuloGeneral.EstaAutenticado(sruc, PeticionComprobanteAdjunto, Mensajes, mensajeCliente) Then
                log.Error(Mensajes)
                oENConsultaComprobanteAdjunto.Descripcion = mensajeCliente
                log.Info("Proceso terminado.")
                Return oENConsultaComprobanteAdjunto
            End If

            ' Codigo must be 0 or 1 here. It is shifted by one before the data call.
            If oENPeticionComprobanteAdjunto.Codigo < 0 Or oENPeticionComprobanteAdjunto.Codigo > 1 Then
                oENConsultaComprobanteAdjunto.Descripcion = "Codigo no valido, solo se permiten 0 y 1"
                Return oENConsultaComprobanteAdjunto
            End If
            ' Comparing with Nothing tests FechaConsulta against its default value.
            If oENPeticionComprobanteAdjunto.FechaConsulta = Nothing Then
                oENConsultaComprobanteAdjunto.Descripcion = "Fecha no valida"
                Return oENConsultaComprobanteAdjunto
            End If
            ' A Nothing Ruc raises an exception here, and the outer Catch turns it into Respuesta
            ' 2 with "Error no controlado".
            If oENPeticionComprobanteAdjunto.Ruc.Trim() = "" Then
                oENConsultaComprobanteAdjunto.Descripcion = "No contiene Ruc en la consulta"
                Return oENConsultaComprobanteAdjunto
            End If
            If Not IsNumeric(oENPeticionComprobanteAdjunto.TipoPeticion) Then
                oENConsultaComprobanteAdjunto.Descripcion = "Tipo de Peticion no valido, solo se permiten 1 y 2"
                Return oENConsultaComprobanteAdjunto
            End If

            ' TipoPeticion must be 1 or 2. For example, 3 is rejected here even though it passed
            ' IsNumeric.
            If oENPeticionComprobanteAdjunto.TipoPeticion < 1 Or oENPeticionComprobanteAdjunto.TipoPeticion > 2 Then
                oENConsultaComprobanteAdjunto.Descripcion = "Tipo de Peticion no valido, solo se permiten 1 y 2"
                Return oENConsultaComprobanteAdjunto
            End If

            ' After this line, a client Codigo of 0 reaches the data layer as 1, and 1 reaches it
            ' as 2. Both ListaDocumentoAdjunto and ActualizarListaDocumentoAdjunto receive the
            ' shifted value.
            oENPeticionComprobanteAdjunto.Codigo = oENPeticionComprobanteAdjunto.Codigo + 1

            accion = "ConsultarComprobanteAdjunto"

            Dim oLnMensajes As New LPMensajes

            ' The mail attempt runs before the listing, and its outcome is only logged. A failed
            ' mail does not stop the query.
            Dim correoEnviado As Boolean = oLnMensajes.MailConsultarComprobanteAdjunto(PeticionComprobanteAdjunto)
            If correoEnviado = True Then
                log.Info("Correo enviado")
            Else
                log.Info("Correo no enviado")
            End If

            Dim oLNcomprobante As New LNComprobante
            ' A Nothing table is treated as a failed listing with Respuesta 2, while an empty
            ' table is a normal reply with Respuesta 1.
            Dim dtIddocEX As DataTable = oLNcomprobante.ListaDocumentoAdjunto(idEmpresa, oENPeticionComprobanteAdjunto.Codigo, oENPeticionComprobanteAdjunto.TipoPeticion, oENPeticionComprobanteAdjunto.FechaConsulta)

            If Not dtIddocEX Is Nothing Then
                If dtIddocEX.Rows.Count = 0 Then
                    ' A new response object replaces the preset one, so the earlier path message
                    ' in Descripcion does not leak into this reply.
                    oENConsultaComprobanteAdjunto = New ENRespuestaComprobanteAdjunto()
                    oENConsultaComprobanteAdjunto.Respuesta = 1
                    oENConsultaComprobanteAdjunto.Descripcion = "Sin Registros disponibles"
                    log.Info("Proceso terminado.")
                    Return oENConsultaComprobanteAdjunto
                Else
                    Dim oENConsultaComprobanteAdjunto1 As New ENListaAdjutos
                    oENConsultaComprobanteAdjunto = New ENRespuestaComprobanteAdjunto()
                    oENConsultaComprobanteAdjunto.ListaAdjuntos = New List(Of ENListaAdjutos)
                    ' DtAUX collects the IddocEx of each listed row in the same order as
                    ' ListaAdjuntos. After the loop it goes to ActualizarListaDocumentoAdjunto
                    ' together with the same Codigo, TipoPeticion and date used for the listing.
                    Dim DtAUX As New DataTable
                    DtAUX.Columns.Add("IddocEx")
                    For i As Integer = 0 To dtIddocEX.Rows.Count - 1 Step 1
                        oENConsultaComprobanteAdjunto1 = New ENListaAdjutos
                        oENConsultaComprobanteAdjunto1.Item = dtIddocEX.Rows(i)("Item").ToString()
                        oENConsultaComprobanteAdjunto1.RucEmisor = dtIddocEX.Rows(i)("RucEmisor").ToString()
                        oENConsultaComprobanteAdjunto1.RucReceptor = dtIddocEX.Rows(i)("RucReceptor").ToString()

                        ' M_TipoComprobante per row picks which code the client sees: the company
                        ' equivalence when True, otherwise the stored type code. This matches the
                        ' TipoDocumento translation in ConsultarComprobanteIndividual.
                        If CBool(dtIddocEX.Rows(i)("M_TipoComprobante")) Then
                            oENConsultaComprobanteAdjunto1.TipoComprobante = dtIddocEX.Rows(i)("Equivalencia").ToString()
                        Else
                            oENConsultaComprobanteAdjunto1.TipoComprobante = dtIddocEX.Rows(i)("TipoComprobante").ToString()
                        End If

                        oENConsultaComprobanteAdjunto1.Serie = dtIddocEX.Rows(i)("Serie").ToString()
                        oENConsultaComprobanteAdjunto1.Numero = dtIddocEX.Rows(i)("Numero").ToString()
                        oENConsultaComprobanteAdjunto1.NombreAdjunto = dtIddocEX.Rows(i)("NombreArchivo").ToString()
                        oENConsultaComprobanteAdjunto.ListaAdjuntos.Add(oENConsultaComprobanteAdjunto1)
                        DtAUX.Rows.Add(dtIddocEX.Rows(i)("IddocEx").ToString())
                    Next

                    oENConsultaComprobanteAdjunto.Respuesta = 0
                    oENConsultaComprobanteAdjunto.Descripcion = "Registros Disponibles"
                    ' The update runs only when at least one row was listed. If it throws, the
                    ' Catch below discards the built list and returns Respuesta 2.
                    oLNcomprobante.ActualizarListaDocumentoAdjunto(oENPeticionComprobanteAdjunto.Codigo, oENPeticionComprobanteAdjunto.TipoPeticion, oENPeticionComprobanteAdjunto.FechaConsulta, DtAUX)
                    log.Info("Proceso terminado.")
                    Return oENConsultaComprobanteAdjunto
                End If
            Else
                oENConsultaComprobanteAdjunto.Respuesta = 2
                oENConsultaComprobanteAdjunto.Descripcion = "Error al listar los documentos adjuntos"
                log.Error(oENConsultaComprobanteAdjunto.Descripcion)
                log.Info("Proceso terminado.")
                Return oENConsultaComprobanteAdjunto
            End If
        Catch ex As Exception
            ' The exception detail goes only to the log. The caller receives a fresh response with
            ' Respuesta 2 and the generic "Error no controlado".
            Mensajes = "Error no Controlado : " & vbCr & ex.Message
            log.Error(Mensajes, ex)
            Mensajes = "Error no controlado"
            oENConsultaComprobanteAdjunto = New ENRespuestaComprobanteAdjunto()
            oENConsultaComprobanteAdjunto.Respuesta = 2
            oENConsultaComprobanteAdjunto.Descripcion = Mensajes
            Return oENConsultaComprobanteAdjunto
        End Try
    End Function

#End Region

End Class
