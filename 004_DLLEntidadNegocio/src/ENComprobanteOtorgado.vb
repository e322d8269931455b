''' <summary>
''' Result of granting one receipt: Registro is True when it was granted, Mensaje holds the reason.
''' </summary>
Public Class ENComprobanteOtorgado

    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property Registro As Boolean
    Public Property Mensaje As String

End Class
