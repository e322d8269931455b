' Translates a company's own equivalence value for a tax category into the stored category for
' that issuer's RUC. One method returns the numeric id and the other the code, each as a single
' scalar from a stored procedure.
Imports System.Data.SqlClient
Public Class ADCategoriaTributo

    Public Function ListarIdxEq(ByVal Ruc As String, ByVal Equivalencia As String) As Integer
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With

        Return ADMetodosADO.ExecuteScalar("Maestro.usp_CategoriaTributo_lst_Id_xEq", cmd)

    End Function

    ''' <summary>
    ''' Takes the same two inputs as ListarIdxEq but calls the procedure that returns the code.
    ''' Neither method catches exceptions, so database errors reach the caller.
    ''' </summary>
    Public Function ListarCodxEq(ByVal ruc As String, ByVal Equivalencia As String) As String


        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = ruc

        End With

        Return ADMetodosADO.ExecuteScalar("Maestro.usp_CategoriaTributo_lst_Cod_xEq", cmd)


    End Function


End Class
