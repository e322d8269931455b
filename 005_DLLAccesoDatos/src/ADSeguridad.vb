' Reads configuration rows for a service name and company id through
' Seguridad.usp_Configuracion_lst. Any failure, including adding the parameters, is logged and
' yields Nothing instead of an exception.
Imports System.Data
Imports System.Data.SqlClient
Imports Libreria.XML.Facturacion
Imports Libreria.XML.Base
Imports log4net
Public Class ADSeguridad
    Private log As ILog = LogManager.GetLogger(GetType(ADSeguridad))

    Public Function ListarConfiguracion(Servicio As String, IdEmpresa As Integer) As DataTable
        Dim cmd As New SqlCommand

        Try
            With cmd.Parameters
                .Add(New SqlParameter("@Servicio", SqlDbType.VarChar, 50)).Value = Servicio
                .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
            End With

            ListarConfiguracion = ADMetodosADO.FillDataTable("Seguridad.usp_Configuracion_lst", cmd)

        Catch ex As Exception
            ' The exception is logged with its message and details, then Nothing is returned in
            ' place of the table.
            log.Error(ex.Message, ex)
            ListarConfiguracion = Nothing
        End Try
    End Function
End Class
