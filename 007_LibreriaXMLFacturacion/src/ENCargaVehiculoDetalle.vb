''' <summary>
''' Holds one vehicle entry: an MTC code, load figures, per-TM and preliminary values, and an
''' integer indicator.
''' </summary>
Public Class ENCargaVehiculoDetalle

    Public Property CodigoMTC As String

    Public Property CargaUtil As Double

    Public Property CargaTM As Double

    Public Property ValorTM As Double

    Public Property ValorPreliminar As Double


    Public Property Indicador As Integer

End Class
