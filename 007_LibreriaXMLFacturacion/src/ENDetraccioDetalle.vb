''' <summary>
''' Holds a list of transport load detail entries, each with its own routes and vehicles.
''' </summary>
Public Class ENDetraccioDetalle

    Public Property CargaTransporteDetalle As List(Of ENCargaTransporteDetalle)

End Class
