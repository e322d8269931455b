''' <summary>
''' Two Double amounts; no code here computes one from the other.
''' </summary>
Public Class ENRedondeo
    Public Property MontoRedondeo As Double
    Public Property TotalAPagar As Double
End Class
