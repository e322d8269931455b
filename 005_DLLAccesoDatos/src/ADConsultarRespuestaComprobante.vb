' Reads two kinds of processing results from the billing database: voucher responses for an issuer
' RUC, limited by a requested count, and the SUNAT error catalogue rows tied to one tracking id.
' Each call fills a DataTable through ADMetodosADO.FillDataTable and handles failure the same way.
Imports System.Data.SqlClient
Imports System.Data
Imports log4net

Public Class ADConsultarRespuestaComprobante
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(ADConsultarRespuestaComprobante))

    Public Function ConsultaRespuestaComprobante(ByVal RucEmisor As String, ByVal cantidadComprobante As Integer) As DataTable
        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlParameter("@rucEmpresa", SqlDbType.VarChar, 11)).Value = RucEmisor
            .Add(New SqlParameter("@cantidadComprobante", SqlDbType.Int)).Value = cantidadComprobante
        End With

        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_ConsultarRespuestaComprobante_lst", cmd)
            Return dt
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            ' On any failure the exception is logged and Nothing is returned, so callers must test
            ' for Nothing rather than catch an exception.
            Return Nothing
        End Try
    End Function

    Public Function ListarCatalogoErroresSunat(ByVal IdSeguimiento As Long) As DataTable


        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            ' BigInt matches the Long tracking id, so large ids pass without narrowing.
            .Add(New SqlParameter("@idSeguimiento", SqlDbType.BigInt)).Value = IdSeguimiento
        End With

        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Facturacion.usp_ObtenerErroresSunatComprobante_lst", cmd)
            Return dt
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return Nothing
        End Try

    End Function

End Class
