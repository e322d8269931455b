''' <summary>
''' Identifies one document by type, series and number, all kept as text.
''' </summary>
Public Class ENComprobanteRecepcion

    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String

End Class
