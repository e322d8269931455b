''' <summary>
''' Pairs a string code with a Decimal amount, which defaults to zero when unset.
''' </summary>
Public Class ENMonto

    Public Property Codigo As String
    Public Property Valor As Decimal

End Class
