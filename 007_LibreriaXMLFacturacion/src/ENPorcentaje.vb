''' <summary>
''' Pairs a string code with a Decimal value, which defaults to zero when unset.
''' </summary>
Public Class ENPorcentaje

    Public Property Codigo As String
    Public Property Valor As Decimal

End Class
