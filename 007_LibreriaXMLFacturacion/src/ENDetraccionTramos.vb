''' <summary>
''' Holds Origen and Destino code strings, a Descripcion, and a Double ValorReferencial that
''' defaults to zero.
''' </summary>
Public Class ENDetraccionTramos
    Public Property CodigoUbigeoOrigen As String
    Public Property CodigoUbigeoDestino As String
    Public Property Descripcion As String
    Public Property ValorReferencial As Double
End Class
