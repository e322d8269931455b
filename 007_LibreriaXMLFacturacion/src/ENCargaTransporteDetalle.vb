''' <summary>
''' Groups a transport load's origin and destination codes and addresses, its trip detail lines,
''' three reference amounts, and nested lists of route segment and vehicle entries.
''' </summary>
Public Class ENCargaTransporteDetalle

    Public Property CodigoUbigeoOrigen As String

    Public Property DireccionOrigen As String

    Public Property CodigoUbigeoDestino As String

    Public Property DireccionDestino As String

    Public Property DetalleViaje As List(Of String)

    Public Property ValorReferencialTrans As Double

    Public Property ValorReferencialEfectiva As Double

    Public Property ValorReferencialUtil As Double

    Public Property CargaTramoDetalle As List(Of ENCargaTramoDetalle)

    Public Property CargaVehiculoDetalle As List(Of ENCargaVehiculoDetalle)

End Class
