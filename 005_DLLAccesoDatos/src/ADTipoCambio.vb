Imports DLL_EntidadNegocio
Imports System.Data
Imports System.Data.SqlClient
Imports log4net
Public Class ADTipoCambio
    Public ParamConf As New ENxmlFACT()
    Public oENxmlFACT As New ENxmlFACT()
    Dim log As ILog = LogManager.GetLogger(GetType(ADTipoCambio))

    Public Function Registrar(TipoCambio As ENEnvioTipoCambio) As Integer

        ' The connection is opened inside the Try and closed in Finally. It is therefore released
        ' even when Open or ExecuteNonQuery throws.
        Dim oConexion As SqlConnection = ADMetodosADO.fcn_ObtenerConexion()
        Dim oComando As New SqlCommand
        Dim respuesta As Integer
        With oComando.Parameters
            .Add(New SqlParameter("@Respuesta", SqlDbType.Int)).Direction = ParameterDirection.Output
            .Add(New SqlParameter("@FechaTipoCambio", SqlDbType.DateTime)).Value = TipoCambio.FechaTipoCambio
            .Add(New SqlParameter("@TipoCambio", SqlDbType.Decimal)).Value = TipoCambio.TipoCambio
            .Add(New SqlParameter("@CodMoneda", SqlDbType.VarChar, 5)).Value = TipoCambio.CodigoMoneda
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = TipoCambio.Ruc
            ' TipoIntegracion is sent under the parameter name @TipoGeneracion.
            .Add(New SqlParameter("@TipoGeneracion", SqlDbType.VarChar, 3)).Value = TipoCambio.TipoIntegracion
        End With
        Try
            oComando.Connection = oConexion
            oComando.CommandText = "[Maestro].[usp_TipoCambio_ins_ws]"
            oComando.CommandType = System.Data.CommandType.StoredProcedure
            oConexion.Open()
            ' The output parameter holds its value once ExecuteNonQuery returns, so closing the
            ' connection before reading it is fine.
            oComando.ExecuteNonQuery()
            oConexion.Close()
            ' If the procedure leaves @Respuesta NULL, Convert.ToInt32 throws and the catch
            ' rethrows it.
            respuesta = Convert.ToInt32(oComando.Parameters("@Respuesta").Value)
            Return respuesta
        Catch ex As Exception
            log.Error("Catch: " + ex.Message, ex)
            ' Callers receive a plain Exception with only the message. The original type and stack
            ' trace survive only in the log entry above.
            Throw New Exception(ex.Message)
        Finally
            ' This runs on both success and failure. Calling Close again after the earlier Close
            ' does not throw.
            oConexion.Close()
        End Try
    End Function
End Class
