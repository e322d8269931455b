' Three lookups that each send a RUC and an equivalence value to a different Maestro stored
' procedure and return the scalar text through ADMetodosADO.ExecuteScalar. A NULL or empty result
' comes back as "", while any exception is swallowed without logging and returns Nothing, so
' callers can tell "" from Nothing.
Imports System.Data
Imports System.Data.SqlClient
Imports Libreria.XML.Facturacion
Imports Libreria.XML.Base
Public Class ADTipoTributo
    Public Function Listar_Cod_xEq(Ruc As String, Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            ' With Size 11 on the parameter, a longer RUC string is truncated to 11 characters
            ' when sent.
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc

        End With
        Try
            Listar_Cod_xEq = ADMetodosADO.ExecuteScalar("Maestro.usp_TipoTributo_lst_Cod_xEq", cmd)
        Catch ex As Exception
            ' The error is dropped without logging; Nothing is the only signal of failure.
            Listar_Cod_xEq = Nothing
        End Try
    End Function
    Public Function Listar_Descripcion_xEq(Ruc As String, Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc

        End With
        Try
            Listar_Descripcion_xEq = ADMetodosADO.ExecuteScalar("Maestro.usp_TipoTributo_lst_Descripcion_xEq", cmd)
        Catch ex As Exception
            Listar_Descripcion_xEq = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same lookup pattern as the two methods above, only against the CodUN procedure.
    ''' </summary>
    Public Function Listar_CodUN_xEq(Ruc As String, Equivalencia As String) As String
        Dim cmd As New SqlCommand
        With cmd.Parameters
            .Add(New SqlParameter("@Equivalencia", SqlDbType.VarChar, 20)).Value = Equivalencia
            .Add(New SqlParameter("@Ruc", SqlDbType.VarChar, 11)).Value = Ruc

        End With
        Try
            Listar_CodUN_xEq = ADMetodosADO.ExecuteScalar("Maestro.usp_TipoTributo_lst_CodUN_xEq", cmd)
        Catch ex As Exception
            Listar_CodUN_xEq = Nothing
        End Try
    End Function
End Class
