' Reads and updates the tracking of voucher status checks. ListarEstadoComprobante pulls a batch
' for a company, sized by CantidadComprobantes, and EstadoComprobanteActualizar sends checked rows
' back as a table-valued parameter; both return Nothing after logging a failure.
' ConsultaDetalleEstadosComprobante instead opens its own connection. It walks up to four result
' sets of one procedure in fixed order: a code and message, then electronic-voucher states, SUNAT
' state and transmission state, all gathered into one response object.
Imports System.Data.SqlClient
Imports System.Data
Imports log4net

Public Class AdConsultaEstadoComprobante
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(AdConsultaEstadoComprobante))

    Public Function ListarEstadoComprobante(ByVal IdEmpresa As Integer, ByVal oConsulta As DLL_EntidadNegocio.ENPeticionEstadoComprobante) As DataTable
        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters
        With prm
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
            .Add(New SqlParameter("@CantidadComprobante", SqlDbType.Int)).Value = oConsulta.CantidadComprobantes
        End With

        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_SeguimientoEstadoConsulta_lst", cmd)
            Return dt
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function

    Public Function EstadoComprobanteActualizar(dtConsultados As DataTable, ByVal IdEmpresa As Integer) As DataTable

        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            ' The DataTable goes as a table-valued parameter, so its columns must match the
            ' procedure's table type in order and type.
            .Add(New SqlParameter("@SeguimientoConfirmarEstadoConsulta", SqlDbType.Structured)).Value = dtConsultados
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
        End With

        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_SeguimientoEstadoConsulta_upd", cmd)
            Return dt
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return Nothing
        End Try

    End Function


    ''' <summary>
    ''' The result sets must come in the order read here, because NextResult only moves forward. A
    ''' section whose result set has no row leaves that property of the response unset.
    ''' </summary>
    Public Function ConsultaDetalleEstadosComprobante(ByVal enConsultaIndividualEstado As DLL_EntidadNegocio.ENConsultaComprobante) As DLL_EntidadNegocio.ENRespuestaDetalleEstadoComprobante
        Dim oConexion As SqlConnection = Nothing
        Dim cmd As SqlCommand = Nothing
        Dim oENRespuestaConsultaComprobante As New DLL_EntidadNegocio.ENRespuestaDetalleEstadoComprobante

        Try
            ' The connection comes from ADMetodosADO but is opened here and closed in the Finally
            ' block below.
            oConexion = ADMetodosADO.fcn_ObtenerConexion()
            cmd = New SqlCommand("Facturacion.usp_ConsultarEstadoComprobanteIndividual", oConexion)

            cmd.CommandType = CommandType.StoredProcedure

            With cmd
                .Parameters.Add("@ruc", SqlDbType.VarChar, 20).Value = enConsultaIndividualEstado.Ruc
                .Parameters.Add("@tipoComprobante", SqlDbType.VarChar, 10).Value = enConsultaIndividualEstado.TipoComprobante
                .Parameters.Add("@serie", SqlDbType.VarChar, 10).Value = enConsultaIndividualEstado.Serie
                .Parameters.Add("@numero", SqlDbType.VarChar, 20).Value = enConsultaIndividualEstado.Numero
            End With

            oConexion.Open()

            Dim rsta As SqlDataReader = cmd.ExecuteReader()

            ' If the first result set is empty, Codigo keeps its initial value and the method goes
            ' on to read the state sections.
            If rsta.Read() Then
                oENRespuestaConsultaComprobante.Codigo = rsta.GetInt32(rsta.GetOrdinal("Codigo"))
                oENRespuestaConsultaComprobante.Mensaje = rsta.GetString(rsta.GetOrdinal("Descripcion"))
            End If

            ' A positive code ends the lookup. A new response holding only code and message is
            ' returned at once, the later result sets are not read, and the Finally block still
            ' closes the connection.
            If (oENRespuestaConsultaComprobante.Codigo > 0) Then
                Return New DLL_EntidadNegocio.ENRespuestaDetalleEstadoComprobante(oENRespuestaConsultaComprobante.Codigo, oENRespuestaConsultaComprobante.Mensaje)
            End If

            rsta.NextResult()

            If rsta.Read() Then
                Dim enEstadoCE As New DLL_EntidadNegocio.ENEstadoCE
                Dim enOtorgado As New DLL_EntidadNegocio.ENOtorgado
                Dim enLeido As New DLL_EntidadNegocio.ENLeido
                Dim enRechazo As New DLL_EntidadNegocio.ENRechazo

                ' Each state flag is read as a required bit, while its date is set only when the
                ' column is not NULL; otherwise the date property keeps its default.
                enOtorgado.Activo = rsta.GetBoolean(rsta.GetOrdinal("ActivoOtorgado"))
                If Not rsta.IsDBNull(rsta.GetOrdinal("FechaOtorgado")) Then
                    enOtorgado.FechaOtorgado = rsta.GetDateTime(rsta.GetOrdinal("FechaOtorgado"))
                End If

                enLeido.Activo = rsta.GetBoolean(rsta.GetOrdinal("ActivoLeido"))
                If Not rsta.IsDBNull(rsta.GetOrdinal("FechaLeido")) Then
                    enLeido.FechaLeido = rsta.GetDateTime(rsta.GetOrdinal("FechaLeido"))
                End If

                enRechazo.Activo = rsta.GetBoolean(rsta.GetOrdinal("ActivoRechazo"))
                If Not rsta.IsDBNull(rsta.GetOrdinal("FechaRechazo")) Then
                    enRechazo.FechaRechazo = rsta.GetDateTime(rsta.GetOrdinal("FechaRechazo"))
                End If
                ' MotivoRechazo is read with GetString and no NULL check, so the procedure must
                ' return a non-NULL value for this column.
                enRechazo.MotivoRechazo = rsta.GetString(rsta.GetOrdinal("MotivoRechazo"))

                enEstadoCE.Otorgado = enOtorgado
                enEstadoCE.Leido = enLeido
                enEstadoCE.Rechazo = enRechazo

                oENRespuestaConsultaComprobante.EstadoCE = enEstadoCE
            End If

            rsta.NextResult()
            If rsta.Read() Then
                Dim enEstadoSUNAT As New DLL_EntidadNegocio.ENEstadoSUNAT

                ' EstadoSUNAT and DescripcionRespuesta are read without a NULL check; only
                ' FechaRespuesta is optional.
                enEstadoSUNAT.EstadoSUNAT = rsta.GetString(rsta.GetOrdinal("EstadoSUNAT"))
                If Not rsta.IsDBNull(rsta.GetOrdinal("FechaRespuesta")) Then
                    enEstadoSUNAT.FechaEstado = rsta.GetDateTime(rsta.GetOrdinal("FechaRespuesta"))
                End If
                enEstadoSUNAT.MensajeEstado = rsta.GetString(rsta.GetOrdinal("DescripcionRespuesta"))

                oENRespuestaConsultaComprobante.EstadoSUNAT = enEstadoSUNAT
            End If

            rsta.NextResult()
            If rsta.Read() Then
                Dim enEstadoTransmision As New DLL_EntidadNegocio.ENEstadoTransmision

                enEstadoTransmision.EstadoTransmision = rsta.GetString(rsta.GetOrdinal("Estado"))

                ' The date column depends on the transmission state: P reads FechaRegistro, E
                ' reads FechaEnvio and B reads FechaBaja. For example, Estado "E" with a non-NULL
                ' FechaEnvio sets FechaEstado to that value, and any other code leaves FechaEstado
                ' unset.
                Select Case enEstadoTransmision.EstadoTransmision
                    Case "P"
                        If Not rsta.IsDBNull(rsta.GetOrdinal("FechaRegistro")) Then
                            enEstadoTransmision.FechaEstado = rsta.GetDateTime(rsta.GetOrdinal("FechaRegistro"))
                        End If
                    Case "E"
                        If Not rsta.IsDBNull(rsta.GetOrdinal("FechaEnvio")) Then
                            enEstadoTransmision.FechaEstado = rsta.GetDateTime(rsta.GetOrdinal("FechaEnvio"))
                        End If
                    Case "B"
                        If Not rsta.IsDBNull(rsta.GetOrdinal("FechaBaja")) Then
                            enEstadoTransmision.FechaEstado = rsta.GetDateTime(rsta.GetOrdinal("FechaBaja"))
                        End If
                End Select
                ' CodigoComunicado and MotivoBaja are read for every state, not just B, and need
                ' non-NULL values.
                enEstadoTransmision.CodigoComunicado = rsta.GetString(rsta.GetOrdinal("CodigoComunicado"))
                enEstadoTransmision.MotivoBaja = rsta.GetString(rsta.GetOrdinal("MotivoBaja"))

                oENRespuestaConsultaComprobante.EstadoTransmision = enEstadoTransmision
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If (Not cmd Is Nothing) Then
                cmd.Dispose()
            End If
            If (oConexion.State = ConnectionState.Open) Then
                oConexion.Close()
                oConexion.Dispose()
            End If
        End Try
        ' Reaching here means the code was not positive; which sections are filled depends on
        ' which result sets had a row.
        Return oENRespuestaConsultaComprobante
    End Function


End Class
