''' <summary>
''' The daily summary that holds a receipt, as Facturacion.usp_ConsultarResumenDiario returns it.
''' </summary>
Public Class ENResumenConsultado

    Public Property Codigo As String
    Public Property FechaEmision As Date
    Public Property FechaGeneracion As Date
    Public Property Respuesta As Integer
    Public Property FechaRespuesta As Date

End Class
