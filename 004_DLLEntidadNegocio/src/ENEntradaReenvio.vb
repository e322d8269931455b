''' <summary>
''' Groups ten writable string properties for a resend request (RucEmisor, RucReceptor, comprobante
''' identifiers, subject, mail lists, template type) on top of whatever ENSeguridad contributes.
''' </summary>
Public Class ENEntradaReenvio
    Inherits ENSeguridad

    Public Property RucEmisor As String
    Public Property RucReceptor As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property Asunto As String
    Public Property Correo As String
    Public Property CorreoCC As String
    Public Property CorreoCCO As String
    Public Property TipoPlantilla As String

End Class
