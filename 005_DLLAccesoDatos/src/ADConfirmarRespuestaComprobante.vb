Imports System.Data.SqlClient
Imports log4net

''' <summary>
''' Sends one receipt's company, series, number and type to the stored procedure
''' Facturacion.usp_ConfirmarRespuestaComprobante_upd. It returns the integer from
''' ExecuteNonQuery_ReturnID, or -5 after logging any exception.
''' </summary>
Public Class ADConfirmarRespuestaComprobante
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(ADConfirmarRespuestaComprobante))
    Public Function ConfirmarRespuestaComprobante(ByVal activos As DLL_EntidadNegocio.ENMaestrosActivos, ByVal oENComprobante As DLL_EntidadNegocio.ConfirmarRespuestaComprobante.ENDetalleComprobante) As Integer
        Dim cmd As New SqlClient.SqlCommand()
        Dim prmtro As SqlParameterCollection = cmd.Parameters
        Dim rpta As Integer

        ' Parameters are built outside the Try, so a null activos or oENComprobante throws to the
        ' caller instead of returning -5.
        With prmtro

            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = activos.IdEmpresa
            ' Series is sized to 4 characters and type to 5, and a sized VarChar parameter sends
            ' at most that many characters.
            .Add(New SqlParameter("@serie", SqlDbType.VarChar, 4)).Value = oENComprobante.Serie
            .Add(New SqlParameter("@numero", SqlDbType.Int)).Value = oENComprobante.Numero
            .Add(New SqlParameter("@tipoComprobante", SqlDbType.VarChar, 5)).Value = oENComprobante.TipoComprobante
            ' The document type comes from activos, not from the receipt entity.
            .Add(New SqlParameter("@ActivoTipoComprobante", SqlDbType.Int)).Value = activos.TipoDocumento
            ' @ID is an output parameter, and its value comes back through
            ' ExecuteNonQuery_ReturnID.
            .Add(New SqlParameter("@ID", SqlDbType.Int)).Direction = ParameterDirection.Output

        End With

        Try
            rpta = ADMetodosADO.ExecuteNonQuery_ReturnID("Facturacion.usp_ConfirmarRespuestaComprobante_upd", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            ' -5 marks a failure here, so callers must keep it distinct from any id the procedure
            ' returns.
            rpta = -5
        End Try
        Return rpta

    End Function
End Class
