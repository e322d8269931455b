''' <summary>
''' Pairs a String Codigo with a DateTime Valor, which defaults to DateTime.MinValue.
''' </summary>
Public Class ENFechaIngresoHospedaje
    Public Property Codigo() As String
    Public Property Valor() As DateTime
End Class
