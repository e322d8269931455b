''' <summary>
''' One error of a receipt or voidance notice, returned to the caller in ListaError.
''' </summary>
Public Class ENErrorComunicacion

    Public Property DescripcionError As String
    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property Fecha As Date

End Class
