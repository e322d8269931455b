''' <summary>
''' Business class over ADUnidadComercial; LPMetodos only creates it.
''' </summary>
Public Class LNUnidadComercial

End Class
