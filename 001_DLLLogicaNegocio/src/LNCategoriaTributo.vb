' Resolves a tax-category code for a RUC and equivalence by delegating to ADCategoriaTributo.
Imports DLL_AccesoDatos

Public Class LNCategoriaTributo
    Public Function ListarCodxEq(Ruc As String, Equivalencia As String) As String
        Dim OADCategoriaTributo As New ADCategoriaTributo
        Return OADCategoriaTributo.ListarCodxEq(Ruc, Equivalencia)
    End Function

End Class
