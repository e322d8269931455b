''' <summary>
''' One receipt of a grant request (ENPeticionOtorgamiento).
''' </summary>
Public Class ENComprobanteOtorgar

    Public Property TipoComprobante As String
    Public Property Serie As String
    Public Property Numero As String
    Public Property FechaOtorgamiento As Date

End Class
