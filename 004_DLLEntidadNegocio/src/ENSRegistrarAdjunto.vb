''' <summary>
''' Request of RegistrarAdjunto: the receipt and the files to attach to it.
''' </summary>
Public Class ENSRegistrarAdjunto
    Inherits ENSeguridad

    Public Property Ruc As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property ListaAdjunto As List(Of ENAdjunto)

End Class
