''' <summary>
''' Request to grant a list of receipts for the company RucEmpresa, carrying the inherited
''' credentials.
''' </summary>
Public Class ENPeticionOtorgamiento
    Inherits ENSeguridad

    Public Property RucEmpresa As String
    Public Property ENComprobanteOtorgar As List(Of ENComprobanteOtorgar)

End Class
