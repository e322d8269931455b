''' <summary>
''' One advance detail line: an amount, its description text and an item number.
''' </summary>
Public Class ENAnticipoDetalle
    Public Property Monto As Double
    Public Property Descripcion As String
    Public Property Item As Integer
End Class
