' Mail notification payload; JsonProperty maps From and Mails to lowercase JSON keys.
Imports Libreria.XML.Facturacion
Imports Newtonsoft.Json
Public Class ENNotificacionCorreo

    <JsonProperty("from")>
    Public Property From As String
    <JsonProperty("mails")>
    Public Property Mails As List(Of ENCorreoTerceros)

End Class
