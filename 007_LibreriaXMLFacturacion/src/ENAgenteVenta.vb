''' <summary>
''' Plain data holder pairing a document number with its document type code string.
''' </summary>
Public Class ENAgenteVenta

    Public Property NumeroDocumento As String
    Public Property CodigoTipoDocumento As String

End Class
