' Two queries that delegate to ADMetodosADO.FillDataTable, one listing summary responses for a
' company and one listing error catalogue rows for a tracking id and response code. Neither lets
' an exception escape: failures are logged with their message and the method returns Nothing, so
' callers must test the result for Nothing.
Imports System.Data.SqlClient
Imports DLL_EntidadNegocio
Imports log4net
Public Class ADConsultarRespuestaResumen
    ''' <summary>
    ''' Logger named after this class, shared by both methods' catch blocks.
    ''' </summary>
    Private log As ILog = LogManager.GetLogger(GetType(ADConsultarRespuestaResumen))

    Public Function ConsultarRespuestaResumen(oENSolicitud As ConsultarRespuestaResumen.ENSConsultarRespuestaResumen, activos As ENMaestrosActivos) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            ' IdEmpresa is sent as VarChar with no size, taken from the active-masters entity
            ' rather than from the request.
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.VarChar)).Value = activos.IdEmpresa
            .Add(New SqlParameter("@cantidadResumen", SqlDbType.Int)).Value = oENSolicitud.CantidadResumen
        End With
        Try
            ConsultarRespuestaResumen = ADMetodosADO.FillDataTable("Facturacion.usp_ConsultarRespuestaResumen_lst", cmd)
        Catch ex As Exception
            log.Error("Catch: " + ex.Message, ex)
            ConsultarRespuestaResumen = Nothing
        End Try
    End Function

    ''' <summary>
    ''' All three values go to the procedure unchanged; nombreResumen is sent as VarChar(100).
    ''' </summary>
    Public Function ListarCatalogoErroresSunat(idSeguimiento As Long, CodigoRespuesta As Integer, nombreResumen As String) As DataTable
        Dim _cmd As New SqlCommand()
        With _cmd.Parameters
            .Add(New SqlParameter("@idSeguimiento", SqlDbType.BigInt)).Value = idSeguimiento
            .Add(New SqlParameter("@CodigoRespuesta", SqlDbType.Int)).Value = CodigoRespuesta
            .Add(New SqlParameter("@NombreResumen", SqlDbType.VarChar, 100)).Value = nombreResumen
        End With
        Try
            ListarCatalogoErroresSunat = ADMetodosADO.FillDataTable("Facturacion.usp_ObtenerErroresSunatResumen_lst", _cmd)
        Catch ex As Exception
            log.Error("Catch: " + ex.Message, ex)
            ListarCatalogoErroresSunat = Nothing
        End Try
    End Function
End Class
