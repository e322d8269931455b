''' <summary>
''' Supplier references: file, executing unit, contract and selection process numbers, all held as
''' text.
''' </summary>
Public Class ENProveedor

    Public Property NumeroExpediente As String
    Public Property CodigoUnidadEjecutora As String
    Public Property NumeroContrato As String
    Public Property NumeroProcesoSeleccion As String

End Class
