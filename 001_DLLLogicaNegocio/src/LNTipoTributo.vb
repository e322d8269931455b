Imports DLL_AccesoDatos

Public Class LNTipoTributo
    ''' <summary>
    ''' Returns the tax type code that the company with this RUC maps to Equivalencia.
    ''' </summary>
    Public Function Listar_Cod_xEq(Ruc As String, Equivalencia As String) As String
        Dim oADTipoTributo As New ADTipoTributo
        Return oADTipoTributo.Listar_Cod_xEq(Ruc, Equivalencia)
    End Function

End Class
