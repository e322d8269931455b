''' <summary>
''' Wraps a single Double monto, zero until set, and holds no other state.
''' </summary>
Public Class ENDescuento

    Public Property monto As Double

End Class
