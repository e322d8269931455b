''' <summary>
''' Business class over ADTipoAfectacionIgv; LPMetodos only creates it.
''' </summary>
Public Class LNTipoAfectacionIgv

End Class
