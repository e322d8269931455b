''' <summary>
''' Pairs a String Codigo with a DateTime Valor, which defaults to DateTime.MinValue.
''' </summary>
Public Class ENFechaIngresoPais
    Public Property Codigo() As String
    Public Property Valor() As DateTime
End Class
