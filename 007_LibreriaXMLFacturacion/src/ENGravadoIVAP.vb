''' <summary>
''' Keeps Base, ValorImpuesto and Porcentaje as plain Doubles; no code here checks that they agree
''' with each other.
''' </summary>
Public Class ENGravadoIVAP
    Public Property Base As Double
    Public Property ValorImpuesto As Double
    Public Property Porcentaje As Double
End Class
