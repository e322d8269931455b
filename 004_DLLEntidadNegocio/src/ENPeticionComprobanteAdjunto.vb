''' <summary>
''' Request of ConsultarComprobanteAdjunto. Codigo is 0 or 1 and TipoPeticion 1 or 2.
''' </summary>
Public Class ENPeticionComprobanteAdjunto
    Inherits ENSeguridad

    Public Property Ruc As String
    Public Property Codigo As Integer
    Public Property TipoPeticion As Integer
    Public Property FechaConsulta As Date

End Class
