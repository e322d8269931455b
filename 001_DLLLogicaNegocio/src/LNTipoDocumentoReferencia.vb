''' <summary>
''' Business class over ADTipoDocumentoReferencia; LPMetodos only creates it.
''' </summary>
Public Class LNTipoDocumentoReferencia

End Class
