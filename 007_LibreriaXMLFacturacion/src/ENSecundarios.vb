''' <summary>
''' Holds a vehicle plate, a document number and a document type code as plain strings.
''' </summary>
Public Class ENSecundarios

    Public Property VehiculoPlaca As String
    Public Property NumeroDocumento As String
    Public Property CodigoTipoDocumento As String

End Class
