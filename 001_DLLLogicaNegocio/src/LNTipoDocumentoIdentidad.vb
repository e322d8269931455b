''' <summary>
''' Business class over ADTipoDocumentoIdentidad; LPMetodos only creates it.
''' </summary>
Public Class LNTipoDocumentoIdentidad

End Class
