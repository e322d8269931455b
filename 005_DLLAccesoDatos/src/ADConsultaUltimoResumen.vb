' Runs the stored procedure Facturacion.usp_ConsultarResumenDiario for one document, identified by
' RUC, type, series and number, and maps its two result sets into an
' ENRespuestaComprobanteResumen. The first result set carries a status row (Codigo, Descripcion,
' Estado). A positive Codigo ends the call early with a new response holding only the code and
' message. Otherwise the second result set fills one ENResumenConsultado, which is attached to the
' response. The connection comes from ADMetodosADO.fcn_ObtenerConexion and is closed in Finally on
' both paths.
Imports System.Data.SqlClient
Imports DLL_EntidadNegocio
Public Class ADConsultaUltimoResumen

    Public Function ConsultarComprobanteResumen(enConsultarResumen As ENConsultaComprobante) As ENRespuestaComprobanteResumen
        Dim oConexion As SqlConnection = ADMetodosADO.fcn_ObtenerConexion()
        Dim oComando As SqlCommand = New SqlCommand("Facturacion.usp_ConsultarResumenDiario", oConexion)
        Dim oENRespuestaResumen As New ENRespuestaComprobanteResumen()
        Dim oENResumen As New ENResumenConsultado()

        Try
            oComando.CommandType = System.Data.CommandType.StoredProcedure
            oComando.Parameters.Add("@ruc", SqlDbType.VarChar, 20).Value = enConsultarResumen.Ruc
            oComando.Parameters.Add("@tipoComprobante", SqlDbType.VarChar, 10).Value = enConsultarResumen.TipoComprobante
            oComando.Parameters.Add("@serie", SqlDbType.VarChar, 10).Value = enConsultarResumen.Serie
            oComando.Parameters.Add("@numero", SqlDbType.VarChar, 20).Value = enConsultarResumen.Numero
            oConexion.Open()
            Dim oDataReader As SqlDataReader = oComando.ExecuteReader()
            ' When no status row comes back, the three fields keep whatever the
            ' ENRespuestaComprobanteResumen constructor gave them, and the early return below
            ' depends on that Codigo.
            If oDataReader.Read() Then
                oENRespuestaResumen.Codigo = oDataReader.GetInt32(oDataReader.GetOrdinal("Codigo"))
                oENRespuestaResumen.Mensaje = oDataReader.GetString(oDataReader.GetOrdinal("Descripcion"))
                oENRespuestaResumen.Estado = oDataReader.GetString(oDataReader.GetOrdinal("Estado"))
            End If
            ' A positive code is taken as a stop condition: the summary result set is never read
            ' and Resumen stays unset on the returned object, while Finally still disposes the
            ' command and closes the connection.
            If oENRespuestaResumen.Codigo > 0 Then
                Return New ENRespuestaComprobanteResumen(oENRespuestaResumen.Codigo, oENRespuestaResumen.Mensaje)
            End If
            oDataReader.NextResult()
            ' Every row writes into the same oENResumen, so with several rows each property ends
            ' with the last non-null value seen; for example, if row 1 has FechaRespuesta and row
            ' 2 has NULL there, row 1's date remains.
            While oDataReader.Read()
                ' Each IsDBNull guard leaves the property at its prior value when the column is
                ' NULL, instead of letting the typed getter throw.
                If (Not oDataReader.IsDBNull(oDataReader.GetOrdinal("CodigoGenerado"))) Then oENResumen.Codigo = oDataReader.GetString(oDataReader.GetOrdinal("CodigoGenerado"))
                If (Not oDataReader.IsDBNull(oDataReader.GetOrdinal("FechaEmision"))) Then oENResumen.FechaEmision = oDataReader.GetDateTime(oDataReader.GetOrdinal("FechaEmision"))
                If (Not oDataReader.IsDBNull(oDataReader.GetOrdinal("FechaRegistro"))) Then oENResumen.FechaGeneracion = oDataReader.GetDateTime(oDataReader.GetOrdinal("FechaRegistro"))
                If (Not oDataReader.IsDBNull(oDataReader.GetOrdinal("Respuesta"))) Then oENResumen.Respuesta = oDataReader.GetInt32(oDataReader.GetOrdinal("Respuesta"))
                If (Not oDataReader.IsDBNull(oDataReader.GetOrdinal("FechaRespuesta"))) Then oENResumen.FechaRespuesta = oDataReader.GetDateTime(oDataReader.GetOrdinal("FechaRespuesta"))
            End While
            oENRespuestaResumen.Resumen = oENResumen
        Catch ex As Exception
            Throw ex
        Finally
            ' The reader is not closed explicitly; the connection is closed and disposed only when
            ' it reached the Open state.
            oComando.Dispose()
            If oConexion.State = ConnectionState.Open Then
                oConexion.Close()
                oConexion.Dispose()
            End If
        End Try
        Return oENRespuestaResumen
    End Function

End Class
