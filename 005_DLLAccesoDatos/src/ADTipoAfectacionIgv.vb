' Maps a company's own IGV affectation equivalence to the stored code for the given RUC and
' returns one scalar. Any exception, including a failed connection, becomes Nothing.
Imports System.Data.SqlClient
Public Class ADTipoAfectacionIgv

    Public Function ListarCodxEq(ByVal Ruc As String, ByVal Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With
        Try
            Return ADMetodosADO.ExecuteScalar("Maestro.usp_TipoAfectacionIgv_lst_Cod_xEq", cmd)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
