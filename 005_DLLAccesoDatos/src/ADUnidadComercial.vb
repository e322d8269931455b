' Looks up a commercial unit code from a RUC and equivalence value via
' Maestro.usp_UnidadComercial_lst_Cod_xEq. It returns "" for a NULL or missing result and Nothing
' when the call throws.
Imports System.Data
Imports System.Data.SqlClient
Imports Libreria.XML.Facturacion
Imports Libreria.XML.Base
Public Class ADUnidadComercial
    Public Function ListarxCodEq(Ruc As String, Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc

        End With
        Try
            ListarxCodEq = ADMetodosADO.ExecuteScalar("Maestro.usp_UnidadComercial_lst_Cod_xEq", cmd)
        Catch ex As Exception
            ListarxCodEq = Nothing
        End Try
    End Function

   
End Class
