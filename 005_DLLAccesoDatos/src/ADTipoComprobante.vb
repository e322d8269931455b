' Translates a company's equivalence value for a comprobante type into its code or its
' description, keyed by RUC, and lists the equivalence rows by company id. All three methods
' return Nothing when the call throws, so for the string methods a failure looks like a missing
' mapping.
Imports System.Data.SqlClient
Public Class ADTipoComprobante

    Public Function ListarCodxEq(ByVal Ruc As String, ByVal Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            ' The parameter sizes cut Equivalencia to 20 characters and Ruc to 11. The same limits
            ' hold in every equivalence lookup here.
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With
        Try
            Return ADMetodosADO.ExecuteScalar("Maestro.usp_TipoComprobante_lst_Cod_xEq", cmd)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    Public Function Listar_Descripcion_xEq(ByVal Ruc As String, ByVal Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With
        Try
            Return ADMetodosADO.ExecuteScalar("Maestro.usp_TipoComprobante_lst_Descripcion_xEq", cmd)
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Keys on IdEmpresa instead of Ruc, so callers that hold only a RUC must obtain the company id
    ''' first.
    ''' </summary>
    Public Function Listar_Eq(ByVal IdEmpresa As Integer, ByVal Equivalencia As String) As DataTable
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@IdEmpresa", SqlDbType.Int)).Value = IdEmpresa
        End With
        Try
            Return ADMetodosADO.FillDataTable("Maestro.usp_EqTipoComprobante_lst", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function


End Class
