''' <summary>
''' Holds one route segment: origin and destination ubigeo codes, a description and a reference
''' value.
''' </summary>
Public Class ENCargaTramoDetalle

    Public Property CodigoUbigeoOrigen As String

    Public Property CodigoUbigeoDestino As String

    Public Property Descripcion As String

    Public Property ValorReferencial As Double
End Class
