''' <summary>
''' Holds Base (bracketed only as an identifier) and ValorImpuesto as Doubles that default to zero,
''' with no link between them.
''' </summary>
Public Class ENGratuitoImpuesto
    Public Property [Base] As Double
    Public Property ValorImpuesto As Double
End Class
