''' <summary>
''' Identifies a comprobante by TipoComprobante, Serie and Numero, all strings.
''' </summary>
Public Class ENRespuestaComprobante

    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String

End Class
