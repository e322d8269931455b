''' <summary>
''' Holds an Origen and a Destino pair of code and address strings plus DetalleViaje text, alongside
''' three independent Double reference values. None of the three is computed from the others, and
''' each defaults to zero.
''' </summary>
Public Class ENDetraccionCarga
    Public Property CodigoUbigeoOrigen As String
    Public Property DireccionOrigen As String
    Public Property CodigoUbigeoDestino As String
    Public Property DireccionDestino As String
    Public Property DetalleViaje As String
    Public Property ValorReferencialTrans As Double
    Public Property ValorReferencialEfectiva As Double
    Public Property ValorReferencialUtil As Double
End Class
