''' <summary>
''' Holds one Descripcion string and four separate string values, Valor1 to Valor4, with no logic
''' linking them.
''' </summary>
Public Class ENComprobanteGrillaCuenta
    Public Property Descripcion As String
    Public Property Valor1 As String
    Public Property Valor2 As String
    Public Property Valor3 As String
    Public Property Valor4 As String


End Class
