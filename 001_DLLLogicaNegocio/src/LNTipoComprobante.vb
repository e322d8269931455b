Imports DLL_AccesoDatos

Public Class LNTipoComprobante
    ''' <summary>
    ''' Returns the voucher type code that the company with this RUC maps to Equivalencia.
    ''' </summary>
    Public Function ListarCodxEq(Ruc As String, Equivalencia As String) As String
        Dim oADTipoComprobante As New ADTipoComprobante
        Return oADTipoComprobante.ListarCodxEq(Ruc, Equivalencia)
    End Function
    ''' <summary>
    ''' Same mapping by IdEmpresa: the code is the first column of the first row, and "" when
    ''' there is no row or the query failed.
    ''' </summary>
    Public Function Listar_Eq(IdEmpresa As Integer, Equivalencia As String) As String
        Dim oADTipoComprobante As New ADTipoComprobante
        Dim dt As DataTable = oADTipoComprobante.Listar_Eq(IdEmpresa, Equivalencia)
        If dt Is Nothing OrElse dt.Rows.Count = 0 Then Return ""
        Return dt.Rows(0)(0).ToString()
    End Function

End Class
