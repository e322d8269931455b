''' <summary>
''' Request of ConsultarAdjunto. TipoPeticion 1 asks as the issuer, 2 as the receiver.
''' </summary>
Public Class ENPeticionAdjunto
    Inherits ENSeguridad

    Public Property RucEmisor As String
    Public Property RucReceptor As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As Integer
    Public Property Item As Integer
    Public Property TipoPeticion As Integer

End Class
