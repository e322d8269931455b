' Reads the client list for one issuing company, filtered by RUC and company id, into a DataTable
' through the shared ADO helper. Failures are logged through log4net and turned into Nothing.
Imports System.Data.SqlClient
Imports Libreria.XML.Facturacion
Imports DLL_EntidadNegocio
Imports System.Xml.Serialization
Imports log4net

Public Class ADCliente

#Region "Campos"
    Public ParamConf As New ENxmlFACT
    Public oENxmlFACT As New ENxmlFACT
    ''' <summary>
    ''' The logger is keyed to this class type, so its entries can be filtered by logger name in the
    ''' log4net configuration.
    ''' </summary>
    Private log As ILog = LogManager.GetLogger(GetType(ADCliente))

#End Region

#Region "Funciones"
    Public Function Listar(ByVal oENComprobante As ENComprobante) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 15)).Value = oENComprobante.Ruc
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = oENComprobante.IdEmpresa
        End With

        Try
            Return ADMetodosADO.FillDataTable("Facturacion.usp_Cliente_lstWeb", cmd)
        Catch ex As Exception
            ' The exception goes to the log with its stack trace. Callers see only Nothing, so
            ' they must test for it before reading rows.
            log.Error("Catch: " + ex.Message(), ex)
            Return Nothing
        End Try

    End Function

#End Region

End Class
