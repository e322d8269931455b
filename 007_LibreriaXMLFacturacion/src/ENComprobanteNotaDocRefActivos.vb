''' <summary>
''' Groups three strings, TipoComprobante, numero and serie, with no formatting or validation
''' applied.
''' </summary>
Public Class ENComprobanteNotaDocRefActivos
    Public Property TipoComprobante As String
    Public Property numero As String
    Public Property serie As String

End Class
