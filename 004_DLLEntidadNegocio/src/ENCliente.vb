''' <summary>
''' Pairs a client's integer id with an integer Contacto value.
''' </summary>
Public Class ENCliente

    Public Property IdCliente As Integer
    Public Property Contacto As Integer

End Class
