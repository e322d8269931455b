''' <summary>
''' Pairs a text Concepto with a Double Monto, which is zero until set.
''' </summary>
Public Class ENConcepto
    Public Property Concepto As String
    Public Property Monto As Double

End Class
