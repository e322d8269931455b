' Maps a company's operation type equivalence, scoped by RUC, to the stored code. There is no Try,
' so database errors reach the caller and do not become Nothing.
Imports System.Data.SqlClient
Public Class ADTipoOperacion

    Public Function ListarCodxEq(ByVal Ruc As String, ByVal Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With

        Return ADMetodosADO.ExecuteScalar("Maestro.usp_TipoOperacion_lst_Cod_xEq", cmd)
    End Function

End Class
