''' <summary>
''' Request inheriting ENSeguridad; Cantidad is nullable and FechaEmision is kept as text.
''' </summary>
Public Class ENConsultaEstadoCorreo
    Inherits ENSeguridad

    Public Property Ruc As String
    Public Property Cantidad As Integer?
    Public Property FechaEmision As String

End Class
