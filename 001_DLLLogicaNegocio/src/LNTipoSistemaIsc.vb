''' <summary>
''' Business class over ADTipoSistemaIsc; LPMetodos only creates it.
''' </summary>
Public Class LNTipoSistemaIsc

End Class
