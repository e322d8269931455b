''' <summary>
''' Holds one passenger's seat, identity document, name, origin and destination (ubigeo code plus
''' address), and scheduled date and hour, all as strings, so their formats depend on the caller.
''' </summary>
Public Class ENTransportePasajero

    Public Property NroAsiento As String
    Public Property InformacionManifiesto As String
    Public Property NumeroDocumento As String
    Public Property CodigoTipoDocumento As String
    Public Property Nombre As String
    Public Property CodigoUbigeoDestino As String
    Public Property DireccionDestino As String
    Public Property CodigoUbigeoOrigen As String
    Public Property DireccionOrigen As String
    Public Property FechaProgramado As String
    Public Property HoraProgramado As String

End Class
