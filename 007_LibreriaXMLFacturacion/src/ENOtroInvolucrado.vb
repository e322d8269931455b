''' <summary>
''' Holds TipoDocumento, NumeroDocumento and RazonSocial as Strings, with no format checks and no
''' defaults beyond Nothing.
''' </summary>
Public Class ENOtroInvolucrado
    Public Property TipoDocumento As String
    Public Property NumeroDocumento As String
    Public Property RazonSocial As String
End Class
