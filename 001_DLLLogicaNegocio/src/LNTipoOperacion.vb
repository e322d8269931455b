''' <summary>
''' Business class over ADTipoOperacion; LPMetodos only creates it.
''' </summary>
Public Class LNTipoOperacion

End Class
