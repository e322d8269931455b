''' <summary>
''' Pairs a Double total with an ENGratuitoImpuesto reference, which is Nothing until a caller
''' assigns it.
''' </summary>
Public Class ENGratuito
    Public Property Total As Double
    Public Property GratuitoImpuesto As ENGratuitoImpuesto
End Class
