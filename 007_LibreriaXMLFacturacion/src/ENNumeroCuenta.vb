''' <summary>
''' Pairs a string code with a string value, and adds a separate CodigoFormaPago string.
''' </summary>
Public Class ENNumeroCuenta

    Public Property Codigo As String
    Public Property Valor As String

    Public Property CodigoFormaPago As String

End Class
