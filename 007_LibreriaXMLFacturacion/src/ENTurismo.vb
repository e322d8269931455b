''' <summary>
''' Plain holder of four strings: a passport country code, a business name, a document type and a
''' document number.
''' </summary>
Public Class ENTurismo

    Public Property CodigoPaisPasaporte As String
    Public Property RazonSocial As String
    Public Property CodigoTipoDocumento As String
    Public Property NumeroDocumento As String

End Class
