' Lists the valid comprobante types for a one-character document type code and returns Nothing if
' the query fails.
Imports System.Data.SqlClient
Imports DLL_EntidadNegocio
Public Class ADMaestroGeneral

    Public Function Listar_TipoDocumento(ByVal TipoDocumento As String) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            ' The parameter size of 1 keeps only the first character of TipoDocumento.
            .Add(New SqlParameter("@CODIGO", SqlDbType.VarChar, 1)).Value = TipoDocumento

        End With

        Try
            Return (ADMetodosADO.FillDataTable("MaestroGeneral.usp_ListValTipoComprobante_lst", cmd))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
