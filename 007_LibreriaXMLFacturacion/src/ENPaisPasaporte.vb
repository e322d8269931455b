''' <summary>
''' Pairs a string code with a string value; it has no logic and performs no validation.
''' </summary>
Public Class ENPaisPasaporte

    Public Property Codigo As String
    Public Property Valor As String

End Class
