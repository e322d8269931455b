Imports System.Data.SqlClient
Imports log4net
Imports DLL_EntidadNegocio
Imports DLL_EntidadNegocio.ConfirmarRespuestaResumen
Public Class ADConfirmarRespuestaResumen
    Private log As ILog = LogManager.GetLogger(GetType(ADConfirmarRespuestaResumen))
    Public Function ConfirmarRespuestaResumen(Activos As ENMaestrosActivos, oENDetalleResumen As ENDetalleResumen) As Integer
        Dim cmd As New SqlCommand()
        Dim idResumen As Integer = 0
        With cmd.Parameters
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.VarChar)).Value = Activos.IdEmpresa
            ' NombreResumen is passed as @codigo. ValidarResumenConfirmadoExistente sends the same
            ' value as @NombreResumen.
            .Add(New SqlParameter("@codigo", SqlDbType.VarChar)).Value = oENDetalleResumen.NombreResumen
            .Add(New SqlParameter("@TipoResumen", SqlDbType.VarChar)).Value = oENDetalleResumen.TipoResumen
            ' IdResumenCliente is passed as @idComprobanteCliente. It pairs with NombreResumen as
            ' the key that the validation method also uses.
            .Add(New SqlParameter("@idComprobanteCliente", SqlDbType.Int)).Value = oENDetalleResumen.IdResumenCliente
            ' The two-argument ExecuteNonQuery_ReturnID reads this output back as the result, so
            ' it must stay an Int output parameter.
            .Add(New SqlParameter("@ID", SqlDbType.Int)).Direction = ParameterDirection.Output
        End With
        Try
            Return ADMetodosADO.ExecuteNonQuery_ReturnID("Facturacion.usp_ConfirmarRespuestaResumen_upd", cmd)
        Catch ex As Exception
            log.Error("Catch: " + ex.Message, ex)
            ' No exception leaves this method. The caller only ever gets an integer, and the log
            ' holds the failure details.
            Return -6
        End Try

    End Function
    ''' <summary>
    ''' Returns the scalar the validation procedure yields. Any exception is logged and rethrown to
    ''' the caller.
    ''' </summary>
    Public Function ValidarResumenConfirmadoExistente(oENDetalleResumen As ENDetalleResumen) As Integer
        Dim cmd As New SqlCommand()
        Dim idResumen As Integer = 0
        With cmd.Parameters
            ' The same two fields that ConfirmarRespuestaResumen sends identify the summary here.
            .Add(New SqlParameter("@NombreResumen", SqlDbType.VarChar)).Value = oENDetalleResumen.NombreResumen
            .Add(New SqlParameter("@IdResumenCliente", SqlDbType.Int)).Value = oENDetalleResumen.IdResumenCliente
        End With
        Try
            idResumen = ADMetodosADO.ExecuteScalar("Facturacion.usp_ValidarResumenConsultadoExistente", cmd)
            Return idResumen
        Catch ex As Exception
            log.Error("Catch: " + ex.Message, ex)
            ' A bare Throw keeps the original exception and stack trace. This differs from
            ' ConfirmarRespuestaResumen, which swallows the error and returns -6.
            Throw
        End Try
    End Function
End Class
