''' <summary>
''' Holds only Base and ValorImpuesto, with no Porcentaje field, unlike the other ENGravado
''' breakdown classes.
''' </summary>
Public Class ENGravadoOTROS
    Public Property Base As Double
    Public Property ValorImpuesto As Double
End Class
