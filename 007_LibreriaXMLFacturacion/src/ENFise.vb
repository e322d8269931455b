''' <summary>
''' Holds a CodigoMotivo string and two Doubles, Monto and MontoBase, neither computed from the
''' other.
''' </summary>
Public Class ENFise
    Public Property CodigoMotivo As String
    Public Property Monto As Double
    Public Property MontoBase As Double
End Class
