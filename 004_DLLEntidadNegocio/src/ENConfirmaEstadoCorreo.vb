''' <summary>
''' Request inheriting ENSeguridad; IdCorreo is nullable, so it may be absent.
''' </summary>
Public Class ENConfirmaEstadoCorreo
    Inherits ENSeguridad

    Public Property Ruc As String
    Public Property IdCorreo As Long?
End Class
