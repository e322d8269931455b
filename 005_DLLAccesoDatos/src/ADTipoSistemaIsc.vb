' Maps a company's ISC system type equivalence to the stored code for the given RUC and returns
' the procedure's single scalar. Any exception during the call becomes Nothing.
Imports System.Data.SqlClient
Public Class ADTipoSistemaIsc

    Public Function ListarCodxEq(ByVal Ruc As String, ByVal Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With
        Try
            Return ADMetodosADO.ExecuteScalar("Maestro.usp_TipoSistemaISC_lst_Cod_xEq", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
