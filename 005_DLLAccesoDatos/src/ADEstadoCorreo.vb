' Reads and confirms e-mail delivery status through three stored procedures in the Correo schema.
' Each method gets its connection from ADMetodosADO.fcn_ObtenerConexion. The two query methods
' follow the same pattern. The first result set holds one Codigo/Descripcion status row. A Codigo
' above zero ends the call with only that code and message; otherwise a second result set lists
' the e-mails, which are mapped row by row into entity objects. The confirmation method reads only
' the status row, and every method rethrows errors and closes an open connection in Finally.
Imports System.Data.SqlClient
Imports DLL_EntidadNegocio
Public Class ADEstadoCorreo

    ''' <summary>
    ''' Returns e-mails filtered by RUC, quantity and issue date. Each e-mail carries its own
    ''' comprobante (type, series, number) read from the same row, and Cantidad is set to the number
    ''' of rows mapped.
    ''' </summary>
    Public Function ConsultaEstadoCorreo(ByVal enConsultaEstadoCorreo As ENConsultaEstadoCorreo) As ENRespuestaEstadoCorreo

        Dim conexion As SqlConnection = ADMetodosADO.fcn_ObtenerConexion()
        Dim comando As New SqlCommand("Correo.usp_ConsultarEstadoCorreos", conexion)

        Dim enRespuestaEstadoCorreo As New ENRespuestaEstadoCorreo
        Dim lstCorreoConsulta As New List(Of ENCorreoComprobanteConsulta)

        Try

            comando.CommandType = CommandType.StoredProcedure
            comando.Parameters.Add("@ruc", SqlDbType.VarChar, 20).Value = enConsultaEstadoCorreo.Ruc
            comando.Parameters.Add("@cantidad", SqlDbType.Int).Value = enConsultaEstadoCorreo.Cantidad
            ' The issue date goes as text of at most 10 characters, so the caller must supply it
            ' already formatted.
            comando.Parameters.Add("@fechaemision", SqlDbType.VarChar, 10).Value = enConsultaEstadoCorreo.FechaEmision

            conexion.Open()
            Dim dr As SqlDataReader = comando.ExecuteReader
            ' If the first result set has no row, Codigo and Mensaje keep whatever the new
            ' response object was constructed with.
            If dr.Read Then
                enRespuestaEstadoCorreo.Codigo = dr.GetInt32(dr.GetOrdinal("Codigo"))
                enRespuestaEstadoCorreo.Mensaje = dr.GetString(dr.GetOrdinal("Descripcion"))
            End If

            ' A positive code means the procedure refused the query. The Return still runs
            ' Finally, so the connection is closed, and the fresh response carries no Correos and
            ' no Cantidad.
            If enRespuestaEstadoCorreo.Codigo > 0 Then
                Return New ENRespuestaEstadoCorreo(enRespuestaEstadoCorreo.Codigo, enRespuestaEstadoCorreo.Mensaje)
            End If

            ' The NextResult result is not checked: if there is no second result set, Read returns
            ' False, the list stays empty and Cantidad becomes 0.
            dr.NextResult()
            While dr.Read()
                Dim enCorreoConsulta As New ENCorreoComprobanteConsulta
                enCorreoConsulta.IdCorreo = dr.GetInt64(dr.GetOrdinal("IdCorreo"))
                ' De, Para, Asunto, Estado, TipoCorreo and the comprobante columns are read
                ' without a DBNull check, so a NULL in any of them makes the Get call throw and
                ' aborts the whole query.
                enCorreoConsulta.De = dr.GetString(dr.GetOrdinal("De"))
                enCorreoConsulta.Para = dr.GetString(dr.GetOrdinal("Para"))
                enCorreoConsulta.Asunto = dr.GetString(dr.GetOrdinal("Asunto"))
                ' The two dates may be NULL; in that case the property is left at its default
                ' instead of being assigned.
                If Not dr.IsDBNull(dr.GetOrdinal("FechaRegistro")) Then
                    enCorreoConsulta.FechaRegistro = dr.GetDateTime(dr.GetOrdinal("FechaRegistro"))
                End If

                If Not dr.IsDBNull(dr.GetOrdinal("FechaEnvio")) Then
                    enCorreoConsulta.FechaEnvio = dr.GetDateTime(dr.GetOrdinal("FechaEnvio"))
                End If

                enCorreoConsulta.Estado = dr.GetInt32(dr.GetOrdinal("Estado"))

                ' MensajeCancelacion is read only when Estado is 3. Every other state gets an
                ' empty string, so callers never see Nothing there.
                If enCorreoConsulta.Estado = 3 Then
                    enCorreoConsulta.MensajeCancelacion = dr.GetString(dr.GetOrdinal("MensajeCancelacion"))
                Else
                    enCorreoConsulta.MensajeCancelacion = String.Empty
                End If

                enCorreoConsulta.TipoCorreo = dr.GetString(dr.GetOrdinal("TipoCorreo"))
                ' A new comprobante object is built for each row so that every e-mail holds its
                ' own values.
                Dim enRespuestaComprobante As New ENRespuestaComprobante
                enRespuestaComprobante.TipoComprobante = dr.GetString(dr.GetOrdinal("TipoComprobante"))
                enRespuestaComprobante.Serie = dr.GetString(dr.GetOrdinal("Serie"))
                enRespuestaComprobante.Numero = dr.GetString(dr.GetOrdinal("Numero"))
                enCorreoConsulta.Comprobante = enRespuestaComprobante
                lstCorreoConsulta.Add(enCorreoConsulta)
            End While

            enRespuestaEstadoCorreo.Correos = lstCorreoConsulta
            enRespuestaEstadoCorreo.Cantidad = lstCorreoConsulta.Count
        Catch ex As Exception
            Throw ex
        Finally
            comando.Dispose()
            If conexion.State = ConnectionState.Open Then
                conexion.Close()
                conexion.Dispose()
            End If
        End Try

        Return enRespuestaEstadoCorreo

    End Function

    ''' <summary>
    ''' Same status-row-then-list pattern as ConsultaEstadoCorreo, but filtered to one comprobante
    ''' by RUC, type, series and number. The rows carry no IdCorreo and no comprobante of their own,
    ''' and Cantidad is never set.
    ''' </summary>
    Public Function ConsultaEstadoCorreoComprobante(ByVal enConsultaEstadoCorreo As ENConsultaComprobante) As ENRespuestaEstadoCorreoComprobante

        Dim conexion As SqlConnection = ADMetodosADO.fcn_ObtenerConexion()

        Dim comando As New SqlCommand("Correo.usp_ConsultarEstadoCorreoComprobante", conexion)

        Dim enRespuestaEstadoCorreo As New ENRespuestaEstadoCorreoComprobante
        Dim lstCorreoConsulta As New List(Of ENCorreoConsulta)
        Dim enRespuestaComprobante As New ENRespuestaComprobante

        Try

            comando.CommandType = CommandType.StoredProcedure
            comando.Parameters.Add("@ruc", SqlDbType.VarChar, 20).Value = enConsultaEstadoCorreo.Ruc
            comando.Parameters.Add("@tipoComprobante", SqlDbType.VarChar, 10).Value = enConsultaEstadoCorreo.TipoComprobante
            comando.Parameters.Add("@serie", SqlDbType.VarChar, 10).Value = enConsultaEstadoCorreo.Serie
            comando.Parameters.Add("@numero", SqlDbType.VarChar, 20).Value = enConsultaEstadoCorreo.Numero

            conexion.Open()
            Dim dr As SqlDataReader = comando.ExecuteReader
            If dr.Read Then
                enRespuestaEstadoCorreo.Codigo = dr.GetInt32(dr.GetOrdinal("Codigo"))
                enRespuestaEstadoCorreo.Mensaje = dr.GetString(dr.GetOrdinal("Descripcion"))
            End If

            ' A positive code returns only code and message, so Comprobante and Correos stay unset
            ' in that case.
            If enRespuestaEstadoCorreo.Codigo > 0 Then
                Return New ENRespuestaEstadoCorreoComprobante(enRespuestaEstadoCorreo.Codigo, enRespuestaEstadoCorreo.Mensaje)
            End If

            dr.NextResult()
            While dr.Read()
                Dim enCorreoConsulta As New ENCorreoConsulta

                enCorreoConsulta.De = dr.GetString(dr.GetOrdinal("De"))
                enCorreoConsulta.Para = dr.GetString(dr.GetOrdinal("Para"))
                enCorreoConsulta.Asunto = dr.GetString(dr.GetOrdinal("Asunto"))
                If Not dr.IsDBNull(dr.GetOrdinal("FechaRegistro")) Then
                    enCorreoConsulta.FechaRegistro = dr.GetDateTime(dr.GetOrdinal("FechaRegistro"))
                End If

                If Not dr.IsDBNull(dr.GetOrdinal("FechaEnvio")) Then
                    enCorreoConsulta.FechaEnvio = dr.GetDateTime(dr.GetOrdinal("FechaEnvio"))
                End If

                enCorreoConsulta.Estado = dr.GetInt32(dr.GetOrdinal("Estado"))

                If enCorreoConsulta.Estado = 3 Then
                    enCorreoConsulta.MensajeCancelacion = dr.GetString(dr.GetOrdinal("MensajeCancelacion"))
                Else
                    enCorreoConsulta.MensajeCancelacion = String.Empty
                End If

                enCorreoConsulta.TipoCorreo = dr.GetString(dr.GetOrdinal("TipoCorreo"))

                lstCorreoConsulta.Add(enCorreoConsulta)
            End While

            ' The comprobante in the response is copied from the request values, not read from the
            ' database, so it matches what the caller asked for even when no e-mails are found.
            enRespuestaComprobante.TipoComprobante = enConsultaEstadoCorreo.TipoComprobante
            enRespuestaComprobante.Serie = enConsultaEstadoCorreo.Serie
            enRespuestaComprobante.Numero = enConsultaEstadoCorreo.Numero

            enRespuestaEstadoCorreo.Comprobante = enRespuestaComprobante
            enRespuestaEstadoCorreo.Correos = lstCorreoConsulta
        Catch ex As Exception
            Throw ex
        Finally
            comando.Dispose()
            If conexion.State = ConnectionState.Open Then
                conexion.Close()
                conexion.Dispose()
            End If
        End Try

        Return enRespuestaEstadoCorreo

    End Function

    ''' <summary>
    ''' Sends the RUC and the 64-bit IdCorreo, the same type ConsultaEstadoCorreo reads with
    ''' GetInt64. It returns only the Codigo and Descripcion of the first row and leaves the code
    ''' for the caller to interpret.
    ''' </summary>
    Public Function ConfirmaEstadoCorreo(ByVal enConfirmaEstadoCorreo As ENConfirmaEstadoCorreo) As ENRespuestaConfirmaEstadoCorreo
        Dim conexion As SqlConnection = ADMetodosADO.fcn_ObtenerConexion()

        Dim comando As New SqlCommand("Correo.usp_ConfirmarEstadoCorreo", conexion)
        Dim enRespuestaConfirmaEstadoCorreo As New ENRespuestaConfirmaEstadoCorreo
        Try
            comando.CommandType = CommandType.StoredProcedure
            comando.Parameters.Add("@ruc", SqlDbType.VarChar, 20).Value = enConfirmaEstadoCorreo.Ruc
            comando.Parameters.Add("@idCorreo", SqlDbType.BigInt).Value = enConfirmaEstadoCorreo.IdCorreo

            conexion.Open()
            Dim dr As SqlDataReader = comando.ExecuteReader()
            If dr.Read Then
                enRespuestaConfirmaEstadoCorreo.Codigo = dr.GetInt32(dr.GetOrdinal("Codigo"))
                enRespuestaConfirmaEstadoCorreo.Mensaje = dr.GetString(dr.GetOrdinal("Descripcion"))
            End If
        Catch ex As Exception
            Throw ex
        Finally
            comando.Dispose()
            If conexion.State = ConnectionState.Open Then
                conexion.Close()
                conexion.Dispose()
            End If
        End Try

        Return enRespuestaConfirmaEstadoCorreo
    End Function

End Class
