''' <summary>
''' Ruc plus an optional FechaEmision; unlike the request classes beside it, it has no ENSeguridad
''' base.
''' </summary>
Public Class ENConsultaUltimoResumen

    Public Property Ruc As String
    Public Property FechaEmision As Date?

End Class
