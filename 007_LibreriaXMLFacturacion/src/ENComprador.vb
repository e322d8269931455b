''' <summary>
''' Identifies a buyer by a document type code and a document number.
''' </summary>
Public Class ENComprador
    Public Property CodigoTipoDocumento As String
    Public Property NumeroDocumento As String
End Class
