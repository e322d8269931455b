' Loads per-company configuration from the database. It returns the master data active for a RUC
' as a DataSet, and the formats set up for a company id as a DataTable. Both methods log failures
' and return Nothing instead of throwing.
Imports System.Data.SqlClient
Imports System.Data
Imports log4net

Public Class AdMaestrosActivos

    Dim log As ILog = log4net.LogManager.GetLogger(GetType(AdMaestrosActivos))
    Public Sub New()

    End Sub

    Public Function MaestrosActivados(ByVal Ruc As String) As DataSet

        Dim cmd As New SqlClient.SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters

        With prm
            .Add(New SqlClient.SqlParameter("@Ruc", SqlDbType.VarChar, 20)).Value = Ruc
        End With

        Try
            Dim dts As DataSet = ADMetodosADO.FillDataSet("Facturacion.usp_Comprobante_lst_MaestrosActivos_xEmpresa", cmd)
            Return dts

        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            ' Callers must check for Nothing before reading tables from the result, since a failed
            ' query gives no DataSet.
            Return Nothing
        End Try
    End Function

    Public Function FormatoEmpresa(ByVal IdEmpresa As Integer) As DataTable

        Dim cmd As New SqlClient.SqlCommand
        Dim prm As SqlParameterCollection = cmd.Parameters
        With prm
            .Add(New SqlClient.SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
        End With
        Try
            Dim dt As DataTable = ADMetodosADO.FillDataTable("Maestro.usp_FormatosEmpresa_lst", cmd)
            Return dt
        Catch ex As Exception
            log.Error("Catch: " & ex.Message, ex)
            Return Nothing
        End Try
    End Function


End Class
