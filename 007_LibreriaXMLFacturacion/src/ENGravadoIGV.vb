''' <summary>
''' Stores Base, ValorImpuesto and Porcentaje as independent Doubles; nothing here derives one from
''' the others.
''' </summary>
Public Class ENGravadoIGV
    Public Property Base As Double
    Public Property ValorImpuesto As Double
    Public Property Porcentaje As Double
End Class
