' Two thin lookups delegate to the currency data-access class: one maps a RUC-specific equivalence
' to a code, the other resolves a given code.
Imports DLL_AccesoDatos

Public Class LNMoneda
    Public Function ListarCodxEq(Ruc As String, Equivalencia As String) As String
        Dim OADMoneda As New ADMoneda
        Return OADMoneda.ListarCodxEq(Ruc, Equivalencia)
    End Function
    Public Function CodigoMoneda(Codigo As String) As String
        Dim oADMoneda As New AdMoneda
        Return oADMoneda.CodigoMoneda(Codigo)
    End Function

End Class
