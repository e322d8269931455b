' Runs two stored procedures in the billing schema and returns their rows as DataTables. One looks
' up a single voucher by company, type, series, number, issue date, client and point of sale. The
' other is keyed only by company. Both fill a fresh SqlCommand's parameters and let
' ADMetodosADO.FillDataTable execute it; on failure they log and throw.
Imports System.Data.SqlClient
Imports System.Data
Imports log4net

Public Class ADConsultacomprobanteIndividual
    Dim log As ILog = log4net.LogManager.GetLogger(GetType(ADConsultacomprobanteIndividual))

    Public Function ListarComprobantesindividual(ByVal entidad As DLL_EntidadNegocio.ENconsultaparametros, ByVal IdPuntoVenta As Integer) As DataTable
        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            ' The company goes in as VarChar(11) here but as Int in validar_tope, so the two calls
            ' take the company key in different forms.
            .Add(New SqlParameter("@Idempresa", SqlDbType.VarChar, 11)).Value = entidad.Idempresa
            .Add(New SqlParameter("@ComprobanteFlag", SqlDbType.Int)).Value = entidad.Comprobante
            .Add(New SqlParameter("@TipoComprobante", SqlDbType.VarChar, 2)).Value = entidad.TipoComprobante
            .Add(New SqlParameter("@Serie", SqlDbType.VarChar, 6)).Value = entidad.Serie
            .Add(New SqlParameter("@Numero", SqlDbType.VarChar, 20)).Value = entidad.Numero
            .Add(New SqlParameter("@fechaemision", SqlDbType.DateTime)).Value = entidad.FechaEmision
            .Add(New SqlParameter("@idcliente", SqlDbType.Int)).Value = entidad.IdComprobanteCliente
            .Add(New SqlParameter("@IdPuntoVenta", SqlDbType.Int)).Value = IdPuntoVenta
        End With

        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_ConsultaComprobanteIndividual", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            ' Callers get a plain Exception carrying only the original message; the full exception
            ' and its stack are kept in the log entry above.
            Throw New Exception(ex.Message)
        End Try
    End Function

    Public Function validar_tope(ByVal idempresa As Integer) As DataTable
        Dim cmd As New SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlParameter("@Idempresa", SqlDbType.Int)).Value = idempresa
        End With

        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_validarTopeWSRptaComp", cmd)
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Throw New Exception(ex.Message)
        End Try
    End Function

End Class
