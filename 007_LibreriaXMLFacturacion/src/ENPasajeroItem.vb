''' <summary>
''' Passenger data of an item: name and identity document, origin and destination as ubigeo code
''' plus address, seat, and scheduled date and hour, all as text.
''' </summary>
Public Class ENPasajeroItem

    Public Property RazonSocial As String
    Public Property NumeroDocumento As String
    Public Property CodigoTipoDocumento As String
    Public Property CodigoUbigeoOrigen As String
    Public Property DireccionOrigen As String
    Public Property CodigoUbigeoDestino As String
    Public Property DireccionDestino As String
    Public Property Asiento As String
    Public Property FechaProgramado As String
    Public Property HoraProgramado As String

End Class
