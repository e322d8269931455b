' Fetches the stored response data for one voucher, identified by RUC, type, series and number,
' with a TipoConsulta value passed through to the procedure. The rows come back as a DataTable, or
' as Nothing after any failure is logged.
Imports System.Data.SqlClient
Imports System.Data
Imports log4net

Public Class ADConsultarXmlComprobante
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(ADConsultarXmlComprobante))
    Public Function ConsultarXmlComprobante(ByVal objComprobante As DLL_EntidadNegocio.ConsultarXML.ENSConsultarXMLComprobante) As System.Data.DataTable

        Dim cmd As New SqlClient.SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            ' No sizes are given, so each VarChar parameter takes its length from the value
            ' assigned to it.
            .Add(New SqlClient.SqlParameter("@Ruc", SqlDbType.VarChar)).Value = objComprobante.Ruc
            .Add(New SqlClient.SqlParameter("@TipoComprobante", SqlDbType.VarChar)).Value = objComprobante.TipoComprobante
            .Add(New SqlClient.SqlParameter("@Serie", SqlDbType.VarChar)).Value = objComprobante.Serie
            .Add(New SqlClient.SqlParameter("@Numero", SqlDbType.VarChar)).Value = objComprobante.Numero
            .Add(New SqlClient.SqlParameter("@TipoConsulta", SqlDbType.VarChar)).Value = objComprobante.TipoConsulta
        End With

        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_ConsultarRespuestaComprobante_Sunat_lst", cmd)
            Return dt
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

End Class
