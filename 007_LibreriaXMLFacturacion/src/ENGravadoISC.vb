''' <summary>
''' Carries the same three Double fields as ENGravadoIGV, as a separate type that shares no logic
''' with it.
''' </summary>
Public Class ENGravadoISC
    Public Property Base As Double
    Public Property ValorImpuesto As Double
    Public Property Porcentaje As Double
End Class
