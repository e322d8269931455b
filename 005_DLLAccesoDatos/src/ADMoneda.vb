' Resolves currency codes. One lookup maps a company's equivalence value, scoped by RUC, to a
' currency code; the other passes a code of up to three characters to a general master procedure.
' Neither catches exceptions.
Imports System.Data.SqlClient
Public Class ADMoneda


#Region "Metodos"

    Public Function ListarCodxEq(ByVal Ruc As String, ByVal Equivalencia As String) As String

        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc
        End With

        Return ADMetodosADO.ExecuteScalar("Maestro.usp_Moneda_lst_Cod_xEq", cmd)

    End Function

    Public Function CodigoMoneda(ByVal Codigo As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Codigo", SqlDbType.VarChar, 3)).Value = Codigo
        End With

        Return ADMetodosADO.ExecuteScalar("MaestroGeneral.usp_Moneda_Codigo_lst", cmd)


    End Function


#End Region

End Class
